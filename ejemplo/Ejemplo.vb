' Tries the library on the SQL Server stand-in (see README.md):
'   Ejemplo.exe <company> <return>                  prints what each job gives for that return
'   Ejemplo.exe <company> <return> anular <user>    cancels the return and prints True or False
Module Ejemplo
    Sub Main(ByVal args() As String)
        ' Both arguments are required; a missing or non-numeric one throws before anything is
        ' read.
        Dim empresa = CLng(args(0)), codigo = CLng(args(1))
        Dim devolucion As New SentDevolucion.Devolucion()
        ' The detail reader is read to its end into a table, so the same lines serve both the
        ' cancel branch and the listing below.
        Dim lineas = Leer(devolucion.drDetalle(codigo))
        Dim cabecera = devolucion.DsRecorrerDescripcion(codigo).Copy()
        ' Cancelling needs all four arguments; "anular" without a user falls through to the
        ' listing.
        If args.Length > 3 AndAlso args(2) = "anular" Then
            If cabecera.Rows.Count = 0 Then Console.WriteLine("The return has no lines, so no header to cancel it with.") : Return
            Dim c = cabecera.Rows(0)
            ' Quantities are passed as text with dot grouping and comma decimals, so 1234.5
            ' becomes "1.234,5", the same form the tests give anular.
            Dim formato As New Globalization.NumberFormatInfo With {.NumberGroupSeparator = ".", .NumberDecimalSeparator = ","}
            Dim detalles As New DataTable()
            detalles.Columns.Add("Codproducto", GetType(Long))
            detalles.Columns.Add("cantidad")
            For Each l As DataRow In lineas.Rows
                detalles.Rows.Add(l("CODPRODUCTO"), CDec(l("CANTIDADDEVUELTA")).ToString("#,##0.##", formato))
            Next
            ' Every header value comes from the first header row, with the two rates and the total
            ' turned to text.
            Console.WriteLine(devolucion.anular(codigo, c("CODSUCURSAL"), detalles, c("CODCOMPROBANTE"), empresa, c("NUMDEVOLUCION"), _
                c("CODMONEDA"), c("COTIZACION1").ToString(), c("COTIZACION2").ToString(), c("FECHADEVOLUCION"), _
                c("TOTALDEVOLUCION").ToString(), CLng(args(3))))
            Return
        End If
        Mostrar("DsRecorrerCodigo(" & empresa & ")", devolucion.DsRecorrerCodigo(empresa))
        Mostrar("DsRecorrerDescripcion", cabecera)
        Mostrar("DsRecorrerDescripcionA", devolucion.DsRecorrerDescripcionA(codigo))
        Mostrar("drDetalle", lineas)
        Mostrar("CargarDsn", devolucion.CargarDsn(codigo))
        Mostrar("CargarSimCard", devolucion.CargarSimCard(codigo))
        Mostrar("CargarTpy", devolucion.CargarTpy(codigo))
        For Each l As DataRow In lineas.Rows
            Mostrar("Productos_Datos(" & l("CODPRODUCTO") & ")", devolucion.Productos_Datos(l("CODPRODUCTO"), empresa))
            ' The sale code comes from the header, so returned quantities are shown only when the
            ' header has a row.
            If cabecera.Rows.Count > 0 Then Mostrar("cantidad_devuelta(" & cabecera.Rows(0)("CODVENTA") & ", " & l("CODPRODUCTO") & ")", _
                Leer(devolucion.cantidad_devuelta(cabecera.Rows(0)("CODVENTA"), l("CODPRODUCTO"))))
        Next
        ' The balance date is today, written as dd/MM/yyyy text.
        If cabecera.Rows.Count > 0 Then Mostrar("SaldoCliente(" & cabecera.Rows(0)("CODCLIENTE") & ")", _
            Leer(devolucion.SaldoCliente(cabecera.Rows(0)("CODCLIENTE"), empresa, Today.ToString("dd/MM/yyyy"))))
    End Sub

    Function Leer(ByVal dr As SqlDataReader) As DataTable
        Dim tabla As New DataTable()
        tabla.Load(dr)
        Return tabla
    End Function

    ''' <summary>
    ''' Each row prints as name=value pairs in column order, joined by "; ".
    ''' </summary>
    Sub Mostrar(ByVal titulo As String, ByVal tabla As DataTable)
        Console.WriteLine("== " & titulo & ": " & tabla.Rows.Count & " row(s)")
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine("   " & String.Join("; ", tabla.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & fila(c).ToString())))
        Next
    End Sub
End Module
