''' <summary>
''' Opens and closes the program's connections. The connection string is the "BD" entry of
''' connectionStrings in the host program's config file.
''' </summary>
Public Class ABD

    ''' <summary>
    ''' Opens the connection with the program's connection string. A connection that is already
    ''' open, such as one a returned reader used, is left as it is.
    ''' </summary>
    Public Sub Abrir(ByVal cn As SqlConnection)
        If cn.State = ConnectionState.Open Then Return
        cn.ConnectionString = ConfigurationManager.ConnectionStrings("BD").ConnectionString
        cn.Open()
    End Sub

    Public Sub Cerrar(ByVal cn As SqlConnection)
        cn.Close()
    End Sub
End Class
