''' <summary>
''' Records one audit row per call by pairing a list of AUDITORIA column names with the caller's
''' values by position, then running a parameterized INSERT on the caller's command.
''' </summary>
Public Class Auditoria

    ''' <summary>
    ''' Writes one row into AUDITORIA through cmd, so that it commits or rolls back with the
    ''' caller's open transaction. The command's parameter set is left empty.
    ''' </summary>
    Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal comprobante As String, _
                                  ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, _
                                  ByVal cotizacion2 As String, ByVal fecha_documento As String, ByVal fecha_movimiento As String, _
                                  ByVal descripcion As String, ByVal importe As String, ByVal cantidad_items As Long, _
                                  ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, _
                                  ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal cmd As SqlCommand)
        ' Each name is used twice, as the column and, with @ before it, as the parameter name, so
        ' valores must list its 17 values in exactly this order.
        Dim columnas() As String = {"MODULO", "SUCURSAL", "COMPROBANTE", "NUMERO", "MONEDA", "COTIZACION1", "COTIZACION2", _
                                    "FECHADOCUMENTO", "FECHAMOVIMIENTO", "DESCRIPCION", "IMPORTE", "CANTIDADITEMS", _
                                    "ALTA", "MODIFICACION", "BAJA", "CODUSUARIO", "CODEMPRESA"}
        Dim valores() As Object = {modulo, sucursal, comprobante, numero, moneda, cotizacion1, cotizacion2, _
                                   fecha_documento, fecha_movimiento, descripcion, importe, cantidad_items, _
                                   alta, modificacion, baja, codigo_usuario, codigo_empresa}
        ' The separator ", @" gives every name after the first its @, so the text reads (MODULO,
        ' SUCURSAL, ...) VALUES (@MODULO, @SUCURSAL, ...).
        cmd.CommandText = "INSERT INTO AUDITORIA (" & String.Join(", ", columnas) & ") VALUES (@" & String.Join(", @", columnas) & ")"
        Try
            For i As Integer = 0 To columnas.Length - 1
                cmd.Parameters.AddWithValue("@" & columnas(i), valores(i))
            Next
            cmd.ExecuteNonQuery()
        Finally
            ' This runs even when ExecuteNonQuery throws, and it also removes any parameters the
            ' caller had left on cmd before the call.
            cmd.Parameters.Clear()
        End Try
    End Sub
End Class
