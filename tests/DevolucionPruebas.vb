''' <summary>
''' Every job of Devolucion through the SQL Server stand-in, started here with the schema, the
''' example's rows and tests/datos.sql on the port of tests/App.config.
''' </summary>
Public Class DevolucionPruebas
    ''' <summary>
    ''' Started once for the class in the shared constructor; its listener threads are background
    ''' threads, so it stops with the test process.
    ''' </summary>
    Private Shared ReadOnly servidor As SqlServer.Servidor
    ''' <summary>
    ''' One row holding the branch 1 stock of products 1 and 2 side by side, read before and after
    ''' anular to compare.
    ''' </summary>
    Private Const Existencias = "SELECT P1.CANTIDAD, P2.CANTIDAD FROM PRODUCTOSUCURSAL P1, PRODUCTOSUCURSAL P2 " & _
        "WHERE P1.CODSUCURSAL = 1 AND P1.CODPRODUCTO = 1 AND P2.CODSUCURSAL = 1 AND P2.CODPRODUCTO = 2"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own Devolucion.
    ''' </summary>
    Private ReadOnly devolucion As New SentDevolucion.Devolucion()

    Shared Sub New()
        Dim carpeta = AppDomain.CurrentDomain.BaseDirectory
        ' The files run in this order, schema first; a failure in any of them throws out of the
        ' shared constructor, and every test in the class then fails.
        servidor = New SqlServer.Servidor(14331, {"esquema.sql", "ejemplo.sql", "datos.sql"}.Select(Function(a) IO.Path.Combine(carpeta, a)).ToArray())
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_da_solo_las_devoluciones_de_la_empresa()
        Dim codigos = Columna(devolucion.DsRecorrerCodigo(1), "CODDEVOLUCION")
        Assert.Contains("1", codigos)
        Assert.DoesNotContain("5", codigos)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_da_la_cabecera_una_vez_por_linea()
        Dim cabecera = devolucion.DsRecorrerDescripcion(1)
        Assert.Equal(2, cabecera.Rows.Count)
        ' Return 1 has two lines, so the header comes back twice with identical values.
        Assert.Equal(cabecera.Rows(0).ItemArray, cabecera.Rows(1).ItemArray)
        Assert.Equal({"Pérez, Juan", "Guaraníes", "Casa central", "Nota de crédito", "Ana Gómez", "01/12/2026", "001-001-0000123", "FC"}, _
            {"NOMBRECLIENTE", "DESMONEDA", "DESSUCURSAL", "DESCOMPROBANTE", "DESVENDEDOR", "FECHADEVOLUCION", "NUMVENTA", "NUMCOMPROBANTEVENTA"}.Select(Function(c) cabecera.Rows(0)(c)))
        Dim conLineas = devolucion.DsRecorrerDescripcionA(1)
        ' Sorting the "product quantity" pairs keeps the test from depending on row order.
        Assert.Equal({"1 2", "2 1"}, conLineas.Rows.Cast(Of DataRow).Select(Function(f) f("CODPRODUCTO") & " " & f("CANTIDAD")).OrderBy(Function(s) s))
        Assert.Equal("Pérez, Juan", conLineas.Rows(0)("NOMBRECLIENTE"))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_sin_venta_deja_la_venta_vacia_y_sin_lineas_no_da_filas()
        Dim cabecera = devolucion.DsRecorrerDescripcion(2).Rows(0)
        ' Return 2 has no sale, so CODVENTA reads as 0 and the sale's text fields as empty; return
        ' 3 has no lines and so no header rows.
        Assert.Equal({"0", "", ""}, {cabecera("CODVENTA").ToString(), cabecera("NUMVENTA"), cabecera("DESCOMPROBANTEVENTA")})
        Assert.Equal(0, devolucion.DsRecorrerDescripcion(3).Rows.Count)
    End Sub

    <Fact>
    Public Sub drDetalle_da_las_lineas_en_orden_con_costo_0_y_lote_vacio()
        Dim lineas = Leer(devolucion.drDetalle(1))
        Assert.Equal({"1", "2"}, Columna(lineas, "CODPRODUCTO"))
        Assert.Equal({"30/06/2027", "LT-7", "925000"}, {lineas.Rows(0)("FECHAVCTO"), lineas.Rows(0)("LOTE"), lineas.Rows(0)("COSTOPROMEDIO").ToString()})
        Assert.Equal({"", "", "0"}, {lineas.Rows(1)("FECHAVCTO"), lineas.Rows(1)("LOTE"), lineas.Rows(1)("COSTOPROMEDIO").ToString()})
    End Sub

    <Fact>
    Public Sub Productos_Datos_da_los_nombres_de_la_empresa()
        Dim producto = devolucion.Productos_Datos(1, 1).Rows(0)
        Assert.Equal({"Teléfono X1", "Telefonía", "Celulares", "IVA 10%", "Unidad", "Mercaderías", "Costo de ventas", "5"}, _
            {"DESPRODUCTO", "DESFAMILIA", "DESLINEA", "DESIVA", "DESMEDIDA", "DESCTAMER", "DESCTACOSTO", "PORCENTAJEDESCUENTO"}.Select(Function(c) producto(c).ToString()))
    End Sub

    <Fact>
    Public Sub Productos_Datos_da_vacio_o_0_donde_falta_y_ninguna_fila_fuera_de_la_empresa()
        Dim producto = devolucion.Productos_Datos(2, 1).Rows(0)
        Assert.Equal({"", "", "0", "0", "0"}, {"DESFAMILIA", "CODIGOORIGINAL", "CODCUENTAMERCADERIA", "COSTOPROMEDIO", "PORCENTAJEDESCUENTO"}.Select(Function(c) producto(c).ToString()))
        Assert.Equal(0, devolucion.Productos_Datos(1, 2).Rows.Count)
        Assert.Equal(0, devolucion.Productos_Datos(99, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub cantidad_devuelta_deja_fuera_las_anuladas_y_no_da_fila_sin_devoluciones()
        ' Sale 1, product 1 counts 2 once cancelled returns are left out; a product never returned
        ' gives no row at all rather than a 0.
        Assert.Equal({"2"}, Columna(Leer(devolucion.cantidad_devuelta(1, 1)), "CANTIDADDEVUELTA"))
        Assert.Empty(Leer(devolucion.cantidad_devuelta(1, 99)).Rows)
    End Sub

    <Fact>
    Public Sub SaldoCliente_convierte_cada_documento_con_su_cotizacion()
        Dim saldo = Leer(devolucion.SaldoCliente(1, 1, "15/12/2026")).Rows(0)
        ' 100 at a rate of 7000 plus 50000 at rate 1 gives 750000.
        Assert.Equal(100 * 7000 + 50000 * 1, CDec(saldo("SALDOCLIENTE")))
        ' This name has a space before the comma, unlike the header's "Pérez, Juan".
        Assert.Equal("Pérez , Juan", saldo("CLIENTE"))
    End Sub

    <Fact>
    Public Sub CargarDsn_SimCard_y_Tpy_dan_un_item_por_fila_con_cantidad_1()
        Assert.Equal({"ESN-0001 1", "ESN-0002 1"}, devolucion.CargarDsn(1).Rows.Cast(Of DataRow).Select(Function(f) f(0) & " " & f(1)))
        Assert.Equal({"8959501000001 1"}, devolucion.CargarSimCard(1).Rows.Cast(Of DataRow).Select(Function(f) f(0) & " " & f(1)))
        Assert.Equal({"TPY-0001 1"}, devolucion.CargarTpy(1).Rows.Cast(Of DataRow).Select(Function(f) f(0) & " " & f(1)))
    End Sub

    <Fact>
    Public Sub anular_baja_el_stock_controlado_libera_los_items_y_audita()
        Dim antes = Fila(Existencias)
        ' "1.234,5" reads as 1234.5 and the last argument, 7, is the user; product 1's stock falls
        ' by exactly that, while product 2's stays as it was despite its line of 3.
        Assert.True(devolucion.anular(6, 1, Detalles({1L, "1.234,5"}, {2L, "3"}), 1, 1, "X6", 1, "1", "1", "01/12/2026", "500", 7))
        Assert.Equal({antes(0) - 1234.5D, antes(1)}, Fila(Existencias))
        ' Return 6 carries state 1, and equipment 4, SIM card 2 and TPY 2 carry state 1 with no
        ' return code, while equipment 5 still points at return 7.
        Assert.Equal({1D, 1D, 1D, 1D, 7D}, Fila("SELECT D.ESTADO, E.ESTADO, S.ESTADO, T.ESTADO, O.CODDEVOLUCION " & _
            "FROM DEVOLUCION D, EQUIPOSSTOCK E, SIMCCARDSTOCK S, TPYSTOCK T, EQUIPOSSTOCK O WHERE D.CODDEVOLUCION = 6 AND E.CODEQUIPO = 4 " & _
            "AND E.CODDEVOLUCION IS NULL AND S.CODSIMCARD = 2 AND S.CODDEVOLUCION IS NULL AND T.CODTPY = 2 AND T.CODDEVOLUCION IS NULL AND O.CODEQUIPO = 5"))
        ' CANTIDADITEMS 2 matches the two detail lines, and the audit row has BAJA set to 1 and
        ' user 7.
        Assert.Equal({"Casa central", "Nota de crédito ANULACIÓN DE DEVOLUCIÓN. ", "Guaraníes", "500", 2L, 1L, 7D}, _
            Fila("SELECT SUCURSAL, COMPROBANTE, MONEDA, IMPORTE, CANTIDADITEMS, BAJA, CODUSUARIO FROM AUDITORIA WHERE NUMERO = 'X6'"))
    End Sub

    <Fact>
    Public Sub anular_con_una_cantidad_que_no_es_numero_devuelve_False_y_no_cambia_nada()
        Dim antes = Fila(Existencias)
        ' The first line is valid, so this shows the whole cancellation is undone when a later
        ' line fails: stock, return 7's state, its item link and the audit row all stay as before.
        Assert.False(devolucion.anular(7, 1, Detalles({1L, "2"}, {1L, "dos"}), 1, 1, "X7", 1, "1", "1", "01/12/2026", "0", 7))
        Assert.Equal(antes, Fila(Existencias))
        Assert.Equal({0D, 7D}, Fila("SELECT D.ESTADO, E.CODDEVOLUCION FROM DEVOLUCION D, EQUIPOSSTOCK E WHERE D.CODDEVOLUCION = 7 AND E.CODEQUIPO = 5"))
        Assert.Null(Fila("SELECT NUMERO FROM AUDITORIA WHERE NUMERO = 'X7'"))
    End Sub

    ''' <summary>
    ''' Each line is {product code, quantity text}, the same two-column shape the example builds.
    ''' </summary>
    Private Shared Function Detalles(ByVal ParamArray lineas()() As Object) As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("Codproducto", GetType(Long))
        tabla.Columns.Add("cantidad")
        For Each linea In lineas
            tabla.Rows.Add(linea)
        Next
        Return tabla
    End Function

    Private Shared Function Leer(ByVal dr As SqlDataReader) As DataTable
        Dim tabla As New DataTable()
        tabla.Load(dr)
        Return tabla
    End Function

    Private Shared Function Columna(ByVal tabla As DataTable, ByVal nombre As String) As String()
        Return tabla.Rows.Cast(Of DataRow).Select(Function(f) f(nombre).ToString()).ToArray()
    End Function

    ''' <summary>The first row of a query on a connection of its own, or Nothing.</summary>
    Private Shared Function Fila(ByVal sql As String) As Object()
        ' Goes through BD.ABD, so it reads the database named in the config on a connection closed
        ' in Finally; returning Nothing for no rows is what lets Assert.Null check a missing audit
        ' row.
        Dim ser As New BD.ABD()
        Dim cn As New SqlConnection()
        ser.Abrir(cn)
        Try
            Dim tabla = Leer(New SqlCommand(sql, cn).ExecuteReader())
            Return If(tabla.Rows.Count = 0, Nothing, tabla.Rows(0).ItemArray)
        Finally
            ser.Cerrar(cn)
        End Try
    End Function
End Class
