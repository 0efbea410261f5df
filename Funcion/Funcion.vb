Public Class Funcion

    ''' <summary>
    ''' Returns the text of column campo in the row of tabla whose campo_codigo is codigo, in that
    ''' company, or empty text when there is no such row. It uses a connection of its own.
    ''' </summary>
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campo_codigo As String, _
                                      ByVal codigo As Long, ByVal codigo_empresa As Long) As String
        Dim ser As New BD.ABD()
        Dim cn As New SqlConnection()
        ser.Abrir(cn)
        Try
            Dim cmd As New SqlCommand("SELECT RTRIM(" & campo & ") FROM " & tabla & " WHERE " & campo_codigo & " = @codigo AND CODEMPRESA = @empresa", cn)
            cmd.Parameters.AddWithValue("@codigo", codigo)
            cmd.Parameters.AddWithValue("@empresa", codigo_empresa)
            Return Convert.ToString(cmd.ExecuteScalar())
        Finally
            ser.Cerrar(cn)
        End Try
    End Function
End Class
