' Reads and annuls customer product returns stored in the DEVOLUCION tables of a SQL Server
' database. Every method writes its SQL into the shared sql field and runs it through the one
' SqlCommand and SqlConnection created in the constructor, opening the connection through
' ser.Abrir and releasing it through ser.Cerrar. Lookup methods either fill DataTables and return
' them, or hand back an open SqlDataReader, in which case the connection stays busy until the
' caller closes that reader. anular runs several updates in one transaction: it takes stock out
' for each detail line, frees the stock units tied to the return, sets the return's ESTADO to 1
' and records an audit entry. Because the command and connection are shared, calls on one instance
' must not overlap.
Imports System.Data.SqlClient

Public Class Devolucion
    ''' <summary>
    ''' Used only by anular, to fetch the branch, voucher type and currency descriptions that go
    ''' into the audit record.
    ''' </summary>
    Private funcion As New Funcion.Funcion
    Private SentRangoComprobanteDetalle As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
    Private ser As BD.ABD
    ''' <summary>
    ''' Records the annulment audit entry inside anular, where it receives the command that carries
    ''' the open transaction.
    ''' </summary>
    Private auditoria As SentAuditoria.Auditoria = New SentAuditoria.Auditoria
    ''' <summary>
    ''' Connection and command shared by every method. Each call overwrites Connection and
    ''' CommandText, so a reader returned by one method has to be closed before another method on
    ''' this instance runs.
    ''' </summary>
    Dim sqlc As SqlClient.SqlConnection
    Dim cmd As SqlClient.SqlCommand
    Dim myTrans As SqlClient.SqlTransaction
    ''' <summary>
    ''' Holds the text of the statement being built and is reset before each query.
    ''' </summary>
    Dim sql As String

    ''' <summary>
    ''' Lives as long as the instance. DsRecorrerCodigo refills and returns this same object on
    ''' every call, so a table returned earlier changes when the method is called again.
    ''' </summary>
    Dim dtCodigo As DataTable = New DataTable("CODIGO")
    ''' <summary>
    ''' Shared by DsRecorrerDescripcion and DsRecorrerDescripcionA. Clearing rows keeps the columns,
    ''' and filling adds any columns that are missing, so after both have run the table carries the
    ''' union of their columns, with nulls wherever a query lacks one.
    ''' </summary>
    Dim dtDescripcion As DataTable = New DataTable("DESCRIPCION")

    Dim dt As DataTable = New DataTable()
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim costo_promedio As String

    ''' <summary>
    ''' Creates the helper, the single command and an empty connection that all methods reuse.
    ''' Nothing is opened here.
    ''' </summary>
    Public Sub New()
        ser = New BD.ABD()
        cmd = New SqlCommand()
        sqlc = New SqlConnection()
    End Sub

    'MODIFICAR
    Public Function Modificar(ByVal cod_Devolucion As Long, _
                                ByVal codigo_moneda As Long, _
                                ByVal codigo_usuario As Long, _
                                ByVal codigo_empresa As Long, _
                                ByVal codigo_sucursal As Integer, _
                                ByVal codigo_cliente As Long, _
                                ByVal codigo_comprobante As Integer, _
                                ByVal numero_Devolucion As String, _
                                ByVal fecha_Devolucion As Date, _
                                ByVal cotizacion1 As String, _
                                ByVal cotizacion2 As String, _
                                ByVal total_exenta As String, _
                                ByVal total_gravada As String, _
                                ByVal total_iva As String, _
                                ByVal total_Devolucion As String, _
                                ByVal total_descuento As String, _
                                ByVal codventas As String, _
                                ByVal porcendescuento As String, _
                                ByVal detalles As DataTable, _
                                ByVal codvendedor As Long) As Boolean
    End Function

    ''' <summary>
    ''' Lists the return codes of one company into the shared dtCodigo table. Rows are cleared first
    ''' so results don't pile up across calls. A failing query is caught with no action, so the
    ''' caller gets whatever rows were loaded, often none, and sees no exception.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable

        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""
            ' The company code is a Long, so it is concatenated into the WHERE clause as plain
            ' digits.
            sql = "SELECT CODDEVOLUCION AS CODDEVOLUCION FROM DEVOLUCION WHERE CODEMPRESA = " & codigo_empresa & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)

        Catch ex As Exception

        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function

    ''' <summary>
    ''' Loads the header of one return together with its client, currency, branch, voucher type and
    ''' seller, and the sale it refers to. The join to DEVOLUCIONDETALLE selects none of its
    ''' columns, so the same header row repeats once per detail line: three lines give three equal
    ''' rows. A return with no lines, or one missing any joined master row, gives no rows.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataTable

        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""

            ' Dates come back as dd/mm/yyyy text (style 103). When the return has no sale,
            ' CODVENTA is 0 and the four sale fields are empty strings, because each correlated
            ' subquery finds no row and ISNULL steps in.
            sql = "SELECT D.CODDEVOLUCION, D.CODCLIENTE, " & _
            "D.CODMONEDA, D.CODCOMPROBANTE, D.CODSUCURSAL, " & _
            "CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, " & _
            "D.TOTALEXENTA, D.TOTALGRAVADA, D.TOTALIVA, D.TOTALDESCUENTO, " & _
            "D.TOTALDEVOLUCION, D.COTIZACION1, D.COTIZACION2, " & _
            "D.NUMDEVOLUCION, CONVERT(VARCHAR(10), D.FECGRA, 103) AS FECGRA, D.TIMBRADO, " & _
            "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(CL.APELLIDO)+', ' + RTRIM(CL.NOMBRE)) AS NOMBRECLIENTE, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
            "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
            "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
            "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE)AS DESCOMPROBANTE, " & _
            "ISNULL(D.CODVENTA,0) AS CODVENTA, D.ESTADO, " & _
            "D.CODVENDEDOR, " & _
            "RTRIM(VN.NUMVENDEDOR) AS NUMVENDEDOR, " & _
            "RTRIM(VN.DESVENDEDOR) AS DESVENDEDOR, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(V.NUMVENTA) AS NUMVENTA FROM VENTAS V WHERE V.CODVENTA = D.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(T.CODCOMPROBANTE) AS CODCOMPROBANTEVENTA FROM TIPOCOMPROBANTE T, VENTAS V WHERE " & _
            "V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS CODCOMPROBANTEVENTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMCOMPROBANTEVENTA FROM TIPOCOMPROBANTE " & _
            "T, VENTAS V WHERE " & _
            "V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS NUMCOMPROBANTEVENTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTEVENTA FROM TIPOCOMPROBANTE T, VENTAS V WHERE " & _
            "V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS DESCOMPROBANTEVENTA " & _
            "FROM DEVOLUCION D, CLIENTES CL, MONEDA M, SUCURSAL S, TIPOCOMPROBANTE TC, VENDEDOR VN, DEVOLUCIONDETALLE DD WHERE " & _
            "D.CODDEVOLUCION = " & codigo_de_busqueda & " AND D.CODCLIENTE = CL.CODCLIENTE  " & _
            "AND D.CODMONEDA = M.CODMONEDA AND D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            "AND D.CODSUCURSAL = S.CODSUCURSAL AND D.CODVENDEDOR = VN.CODVENDEDOR " & _
            "AND D.CODDEVOLUCION = DD.CODDEVOLUCION "

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' Errors are caught below with no action, so a failed query returns the cleared table.
            da.Fill(dtDescripcion)
        Catch ex As Exception

        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Returns an open reader over the detail lines of one return, ordered by LINEANUMERO, with
    ''' product data, the VAT coefficient and the client's exempt flag. Inner joins drop any line
    ''' whose product, VAT code, header or client row is missing. A missing average cost becomes 0,
    ''' a missing lot or expiry becomes an empty string, and the expiry date is dd/mm/yyyy text.
    ''' </summary>
    Public Function drDetalle(ByVal codigo_Devolucion As Long) As SqlDataReader

        ser.Abrir(sqlc)
        sql = ""

        sql = "SELECT D.CODDEVOLUCION, D.CODPRODUCTO, D.CANTIDADDEVUELTA, " & _
        "ISNULL(D.COSTOPROMEDIO,0) AS COSTOPROMEDIO, D.PRECIOBRUTO, " & _
        "D.PRECIONETO, D.IVA, D.[DESC], D.COSTOULTIMO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA," & _
        "P.CODLINEA AS CODLINEA, " & _
        "I.COHEFICIENTE AS COHEFICIENTE,  " & _
        "ISNULL(CL.CLIENTEEXENTO,0) AS CLIENTEEXENTO, " & _
        "ISNULL(CONVERT(VARCHAR(10),D.FECHAVCTO,103),'') AS FECHAVCTO, " & _
        "ISNULL(D.LOTE,'') AS LOTE " & _
        "FROM DEVOLUCIONDETALLE D INNER JOIN PRODUCTOS P ON D.CODPRODUCTO = P.CODPRODUCTO " & _
        "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
        "INNER JOIN DEVOLUCION DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION " & _
        "INNER JOIN CLIENTES CL ON DD.CODCLIENTE = CL.CODCLIENTE " & _
        "WHERE D.CODDEVOLUCION = " & codigo_Devolucion & " ORDER BY D.LINEANUMERO "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The reader keeps sqlc in use and the caller is responsible for closing it. On error,
            ' a message box shows the exception, the connection goes to ser.Cerrar, and the
            ' function returns Nothing.
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(sqlc)
        Finally

        End Try
    End Function

    Public Function drfacpag(ByVal codigo_Devolucion As Long) As SqlDataReader


    End Function

    ''' <summary>
    ''' Returns one product of one company with its codes, costs and stock limits, plus the number
    ''' and description of its family, line, category, VAT, currency, unit, state, discount and
    ''' three ledger accounts. A new table is created on each call, shadowing the field of the same
    ''' name, so tables from earlier calls are left untouched. No matching product gives an empty
    ''' table.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long) As DataTable

        Dim dt As New DataTable()
        ser.Abrir(sqlc)
        Try
            sql = ""
            ' @EMPRE is declared inside the batch so the company-filtered subqueries reuse one
            ' value. Each lookup falls back to an empty string or to 0 when its row is missing.
            sql = "DECLARE @EMPRE NUMERIC(9) SET @EMPRE = " & codigo_empresa & " " & _
            "SELECT P.CODPRODUCTO" & _
            ", RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, " & _
            "P.CODIVA, P.CODMEDIDA, P.CODMONEDA, P.CODESTADOPRODUCTO, " & _
            "ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, " & _
            "ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, P.COSTOANTERIOR, " & _
            "ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO " & _
            ", P.FECHAINGRESO, ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, " & _
            "ISNULL(P.PORCENCOMI,0) AS PORCENCOMI,P.ULTIMOCOSTO, ISNULL(P.COSTOPP,0) AS COSTOPROMEDIO,  P.PRODUCTOACTIVO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " & _
            "ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I WHERE I.CODIVA = P.CODIVA),0) AS PORCENTAJEIVA, " & _
            "ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I WHERE I.CODIVA = P.CODIVA),0) AS COHEFICIENTEIVA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " & _
            "ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO " & _
            "FROM PRODUCTOS AS P WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            ' Unlike the other table loaders, this one passes errors to the caller, after Finally
            ' has closed the connection.
            Throw
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns an open reader with the total quantity of one product already returned from one
    ''' sale. Only returns whose ESTADO is not 1, the value anular sets, are counted. GROUP BY gives
    ''' at most one row: active returns of 2 and 3 units give 5, and with none the reader has no
    ''' rows at all, not a 0. On error the connection goes to ser.Cerrar and Nothing is returned,
    ''' with no message.
    ''' </summary>
    Public Function cantidad_devuelta(ByVal conventa As Long, ByVal codproducto As Long) As SqlDataReader

        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT SUM(DD.CANTIDADDEVUELTA) AS CANTIDADDEVUELTA FROM DEVOLUCION D, DEVOLUCIONDETALLE DD WHERE D.CODDEVOLUCION = DD.CODDEVOLUCION AND D.CODVENTA = " & conventa & " AND DD.CODPRODUCTO = " & codproducto & " AND ESTADO <> 1 GROUP BY DD.CODPRODUCTO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            ser.Cerrar(sqlc)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader with one client's identity, address, credit limit, zone and converted
    ''' balance, filtered by both company and client code.
    ''' </summary>
    Public Function SaldoCliente(ByVal codcliente As Long, _
                                    ByVal EmpCodigo As Long, _
                                    ByVal hastafecha As String) As SqlDataReader

        ser.Abrir(sqlc)
        sql = ""
        ' Each document's balance is converted with its own exchange rate. Promissory notes use
        ' their own COTIZACION1; invoice installments use the sale's COTIZACION1. For example, 100
        ' at 7000 plus 50 at 1 gives 700050. Missing parts count as 0. A client without a matching
        ' ZONA row returns no row. Only promissory notes and sales dated up to hastafecha
        ' (dd/mm/yyyy) count.
        sql = "SELECT CL.CODCLIENTE AS CODCLIENTE , RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE" & _
        ", RTRIM(CL.APELLIDO) + ' , ' + RTRIM(CL.NOMBRE) AS CLIENTE" & _
        ", RTRIM(CL.DIRECCION) AS DIRECCION" & _
        ", CL.LIMCREDITO AS LIMITECREDITO" & _
        ", (ISNULL((SELECT SUM(P.SALDOPAGARE * P.COTIZACION1) AS SALDOPAGARE FROM PAGARE P WHERE P.CODCLIENTE = CL.CODCLIENTE AND P.FECHAPAGARE <= CONVERT(DATETIME, @HASTAFECHA, 103)), 0) " & _
         "+ ISNULL((SELECT SUM(FC.SALDOCUOTA * V.COTIZACION1) AS SALDOFACTURA FROM FACTURACOBRAR FC, VENTAS V WHERE FC.CODVENTA = V.CODVENTA AND V.CODCLIENTE = CL.CODCLIENTE AND V.FECHAVENTA <= CONVERT(DATETIME, @HASTAFECHA, 103)), 0)) AS SALDOCLIENTE" & _
        ", RTRIM(Z.NUMZONA) AS NUMZONA" & _
        ", RTRIM(Z.DESZONA) AS DESZONA " & _
        "FROM CLIENTES CL INNER JOIN ZONA Z ON CL.CODZONA = Z.CODZONA " & _
        "WHERE CL.CODEMPRESA = " & EmpCodigo & " AND CL.CODCLIENTE = " & codcliente & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' hastafecha is sent as a string parameter and the server turns it into a date. Text
            ' that isn't a valid day-month-year date makes the query fail, and the exception is
            ' rethrown after the connection is handed to ser.Cerrar.
            cmd.Parameters.AddWithValue("@HASTAFECHA", hastafecha)
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            ser.Cerrar(sqlc)
            Throw
        Finally
            ' Runs after the reader is returned as well as on error, so the shared command is left
            ' without parameters. ExecuteReader has already sent the value, so the open reader is
            ' not affected.
            cmd.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Lists the ESN values from EQUIPOSSTOCK linked to one return through DEVOLUCIONSUBDETALLE,
    ''' one row per unit with a constant CANTIDAD of 1. Each call returns a new table named detEsn.
    ''' </summary>
    Public Function CargarDsn(ByVal coddevolucion As Long) As DataTable

        Dim dt As DataTable = New DataTable("detEsn")
        dt.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try

            sql = ""
            ' Sub-detail rows match their detail line on both the return and the product code. If
            ' a product appears on two detail lines of the same return, each of its units matches
            ' both lines and is listed twice: 3 units on 2 lines give 6 rows.
            sql = "SELECT E.ESN AS ESN, 1 AS CANTIDAD " & _
            "FROM DEVOLUCIONDETALLE DD,DEVOLUCIONSUBDETALLE DSD ,EQUIPOSSTOCK E " & _
            "WHERE DD.CODDEVOLUCION = DSD.CODDEVOLUCION AND DD.CODPRODUCTO = DSD.CODPRODUCTO " & _
            "AND DSD.CODEQUIPO = E.CODEQUIPO " & _
            "AND DD.CODDEVOLUCION = " & coddevolucion & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            ' Errors are shown in a message box, and the table is still returned, empty or partly
            ' filled.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Works like CargarDsn, but reads NUMSINCARD from SIMCCARDSTOCK through DSD.CODSIMCARD,
    ''' aliased NUMSIMCARD, into a new table named SimCard, with the same one-row-per-unit join and
    ''' message-box error handling.
    ''' </summary>
    Public Function CargarSimCard(ByVal coddevolucion As Long) As DataTable

        Dim dt As DataTable = New DataTable("SimCard")
        dt.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try

            sql = ""
            sql = "SELECT S.NUMSINCARD AS NUMSIMCARD, 1 AS CANTIDAD " & _
            "FROM DEVOLUCIONDETALLE DD,DEVOLUCIONSUBDETALLE DSD ,SIMCCARDSTOCK S " & _
            "WHERE DD.CODDEVOLUCION = DSD.CODDEVOLUCION AND DD.CODPRODUCTO = DSD.CODPRODUCTO " & _
            "AND DSD.CODSIMCARD = S.CODSIMCARD " & _
            "AND DD.CODDEVOLUCION = " & coddevolucion & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt


    End Function

    ''' <summary>
    ''' Works like CargarDsn, but reads NUMPTY from TPYSTOCK through DSD.CODTPY, aliased NUMTPY,
    ''' into a new table named Tarjetas.
    ''' </summary>
    Public Function CargarTpy(ByVal coddevolucion As Long) As DataTable

        Dim dt As DataTable = New DataTable("Tarjetas")
        dt.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try

            sql = ""
            sql = "SELECT T.NUMPTY AS NUMTPY, 1 AS CANTIDAD " & _
            "FROM DEVOLUCIONDETALLE DD,DEVOLUCIONSUBDETALLE DSD ,TPYSTOCK T " & _
            "WHERE DD.CODDEVOLUCION = DSD.CODDEVOLUCION AND DD.CODPRODUCTO = DSD.CODPRODUCTO " & _
            "AND DSD.CODTPY = T.CODTPY " & _
            "AND DD.CODDEVOLUCION = " & coddevolucion & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function
    'ANULAR
    Public Function anular(ByVal cod_Devolucion As Long, _
                            ByVal codigo_sucursal As Long, _
                            ByVal detalles As DataTable, _
                            ByVal codcomprobante As Long, _
                            ByVal codempresa As Long, _
                            ByVal numero As String, _
                            ByVal codmoneda As Long, _
                            ByVal cotizacion1 As String, _
                            ByVal cotizacion2 As String, _
                            ByVal fecha As String, _
                            ByVal importes As String, _
                             ByVal codusuario As Long) As Boolean

        ' anular undoes one return inside a single transaction. It returns True only after Commit
        ' succeeds; when an exception is caught, it rolls back and returns False.
        ser.Abrir(sqlc)
        ' This local transaction shadows the field of the same name. Its name is used again for
        ' the rollback below, and every statement runs on cmd with this transaction attached.
        Dim myTrans As SqlClient.SqlTransaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "AnularTransferencia")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try


            sql = ""
            Dim cantidad_producto As String
            ' Each detail row needs a 'cantidad' text and a 'Codproducto' value. The quantity uses
            ' dots for thousands and a comma for decimals: '1.234,5' becomes '1234,5', then
            ' '1234.5', and parses invariantly to 1234.5. A null cell or text that doesn't parse
            ' throws, which leads to rollback.
            For i As Integer = 0 To detalles.Rows.Count - 1
                cantidad_producto = detalles.Rows(i)("cantidad")
                cantidad_producto = cantidad_producto.Replace(".", "")
                cantidad_producto = cantidad_producto.Replace(",", ".")

                sql = ""
                ' Subtracts the quantity from the branch stock only for products whose
                ' CONTROLASTOCK is 1; a null flag counts as 0 and the stock is left unchanged. A
                ' product with no PRODUCTOSUCURSAL row for the branch updates nothing and raises
                ' no error.
                sql = "UPDATE PRODUCTOSUCURSAL " & _
                        "SET CANTIDAD = CANTIDAD - @cantidad " & _
                        "WHERE CODSUCURSAL = " & codigo_sucursal & _
                        " AND CODPRODUCTO = @codproducto " & _
                        "AND isnull((SELECT CONTROLASTOCK FROM PRODUCTOS WHERE CODPRODUCTO = @codproducto ),0) = 1 " & vbCrLf
                cmd.CommandText = sql
                ' Parameters are cleared on each pass so the command holds exactly one @cantidad
                ' and one @codproducto. Adding them again without clearing would declare the same
                ' variables twice in the batch.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@cantidad", Decimal.Parse(cantidad_producto, Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@codproducto", detalles.Rows(i)("Codproducto"))
                cmd.ExecuteNonQuery()
            Next
            ' Cleared once more so no values from the last row stay on the shared command for the
            ' statements that follow.
            cmd.Parameters.Clear()


            sql = ""
            ' Every TPYSTOCK, EQUIPOSSTOCK and SIMCCARDSTOCK unit tied to this return is unlinked
            ' and set to ESTADO 1. When the return has none, these updates affect no rows.
            sql = "UPDATE TPYSTOCK SET CODDEVOLUCION = NULL, ESTADO = 1 WHERE CODDEVOLUCION = " & cod_Devolucion & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "UPDATE EQUIPOSSTOCK SET CODDEVOLUCION = NULL, ESTADO = 1 WHERE CODDEVOLUCION = " & cod_Devolucion & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "UPDATE SIMCCARDSTOCK SET CODDEVOLUCION = NULL, ESTADO = 1 WHERE CODDEVOLUCION = " & cod_Devolucion & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' ESTADO 1 is the value that cantidad_devuelta excludes when it sums returned
            ' quantities, so an annulled return no longer counts against its sale.
            sql = "UPDATE DEVOLUCION SET ESTADO = 1 WHERE CODDEVOLUCION = " & cod_Devolucion & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit call receives cmd, which carries the open transaction, along with
            ' descriptions fetched through funcion.Descripcion_Tabla. It also gets the detail row
            ' count, the caller's amounts and today's date as short text.
            auditoria.InsertarMovimiento("Devolución", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) + " ANULACIÓN DE DEVOLUCIÓN. ", numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "ANULACIÓN DE DEVOLUCIÓN DEL NÚMERO : " + numero, importes, detalles.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)

            ' The work is committed and True is set only after every update and the audit call
            ' have succeeded.
            myTrans.Commit()
            anular = True
        Catch ex As Exception
            Try
                ' Rolls back by the transaction's name. A SqlException from the rollback itself is
                ' caught here, and the method then returns False.
                myTrans.Rollback("AnularTransferencia")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    anular = False
                End If
            End Try
            anular = False

        Finally
            ' Runs after both success and failure, so the connection is handed back to ser.Cerrar
            ' either way.
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' A variant of DsRecorrerDescripcion that also returns each detail line's CODPRODUCTO and
    ''' CANTIDADDEVUELTA (as CANTIDAD), so its rows differ per line; it leaves out TIMBRADO and
    ''' DESVENDEDOR. It fills and returns the same shared dtDescripcion after clearing its rows, and
    ''' a failing query is caught with no action.
    ''' </summary>
    Function DsRecorrerDescripcionA(ByVal codigo_de_busqueda As Long) As DataTable

        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""

            sql = "SELECT D.CODDEVOLUCION, D.CODCLIENTE, " & _
            "D.CODMONEDA, D.CODCOMPROBANTE, D.CODSUCURSAL, " & _
            "CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, DD.CODPRODUCTO AS CODPRODUCTO, " & _
            "D.TOTALEXENTA, D.TOTALGRAVADA, D.TOTALIVA, D.TOTALDESCUENTO, " & _
            "D.TOTALDEVOLUCION, D.COTIZACION1, D.COTIZACION2, " & _
            "D.NUMDEVOLUCION, CONVERT(VARCHAR(10), D.FECGRA, 103) AS FECGRA, " & _
            "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(CL.APELLIDO)+', ' + RTRIM(CL.NOMBRE)) AS NOMBRECLIENTE, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
            "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
            "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
            "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE)AS DESCOMPROBANTE, " & _
            "ISNULL(D.CODVENTA,0) AS CODVENTA, D.ESTADO, " & _
            "D.CODVENDEDOR, " & _
            "RTRIM(VN.NUMVENDEDOR) AS NUMVENDEDOR, DD.CANTIDADDEVUELTA AS CANTIDAD, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(V.NUMVENTA) AS NUMVENTA FROM VENTAS V WHERE V.CODVENTA = D.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(T.CODCOMPROBANTE) AS CODCOMPROBANTEVENTA FROM TIPOCOMPROBANTE T, VENTAS V WHERE " & _
            "V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS CODCOMPROBANTEVENTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMCOMPROBANTEVENTA FROM TIPOCOMPROBANTE " & _
            "T, VENTAS V WHERE " & _
            "V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS NUMCOMPROBANTEVENTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTEVENTA FROM TIPOCOMPROBANTE T, VENTAS V WHERE " & _
            "V.CODVENTA = D.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE) AS VARCHAR(40))),'') AS DESCOMPROBANTEVENTA " & _
            "FROM DEVOLUCION D, CLIENTES CL, MONEDA M, SUCURSAL S, TIPOCOMPROBANTE TC, VENDEDOR VN, DEVOLUCIONDETALLE DD WHERE " & _
            "D.CODDEVOLUCION = " & codigo_de_busqueda & " AND D.CODCLIENTE = CL.CODCLIENTE  " & _
            "AND D.CODMONEDA = M.CODMONEDA AND D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
            "AND D.CODSUCURSAL = S.CODSUCURSAL AND D.CODVENDEDOR = VN.CODVENDEDOR " & _
            "AND D.CODDEVOLUCION = DD.CODDEVOLUCION "

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception

        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

        Return dtDescripcion
    End Function
End Class
