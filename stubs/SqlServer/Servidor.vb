' SQL Server stand-in, not SQL Server: a small replacement for the tests and the example. It speaks
' the part of TDS that System.Data.SqlClient uses on 127.0.0.1 and hands each statement to SQLite,
' after translating the few T-SQL forms that the project's SQL uses.
Public Class Servidor
    Private Shared ReadOnly Colacion() As Byte = {9, 4, &HD0, 0, &H34}
    Private ReadOnly archivo As String = Path.GetTempFileName()
    Private ReadOnly escucha As TcpListener

    ''' <summary>Makes a new empty database, runs each file in it and listens on 127.0.0.1:puerto.</summary>
    Public Sub New(ByVal puerto As Integer, ByVal ParamArray archivos() As String)
        Using cn = Abrir()
            Call New SqliteCommand("PRAGMA journal_mode=WAL", cn).ExecuteNonQuery()
            For Each a In archivos
                Call New SqliteCommand(Traducir(File.ReadAllText(a)), cn).ExecuteNonQuery()
            Next
        End Using
        escucha = New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim cliente = escucha.AcceptTcpClient()
                                    Dim h As New Thread(Sub() Atender(cliente)) With {.IsBackground = True}
                                    h.Start()
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Function Abrir() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & archivo)
        cn.Open()
        Return cn
    End Function

    ''' <summary>Answers one TDS connection, with a SQLite connection of its own.</summary>
    Private Sub Atender(ByVal cliente As TcpClient)
        Using conexion = cliente, cn = Abrir()
            Dim red = cliente.GetStream(), tipo As Byte, d() As Byte = Nothing
            Try
                Do While Leer(red, tipo, d)
                    Dim m As New MemoryStream(), w As New BinaryWriter(m)
                    Dim p = If(tipo = 1 OrElse tipo = 3 OrElse tipo = &HE, BitConverter.ToInt32(d, 0), 0)
                    Select Case tipo
                        Case &H12 ' PRELOGIN: version, no encryption
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is accepted
                            EnvChange(w, 7, Colacion, {})
                            Dim nombre = Encoding.Unicode.GetBytes("SqlServer")
                            w.Write(CByte(&HAD)) : w.Write(CShort(10 + nombre.Length)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
                            w.Write(CByte(nombre.Length \ 2)) : w.Write(nombre) : w.Write(New Byte() {1, 0, 0, 0})
                            Done(w, 0, 0)
                        Case 1 ' SQL batch
                            Ejecutar(cn, Encoding.Unicode.GetString(d, p, d.Length - p), Nothing, w)
                        Case 3 ' RPC sp_executesql: @stmt, @params, then the named values
                            p += 6
                            Dim valores As New List(Of SqliteParameter)
                            Do While p < d.Length
                                Dim nombre = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
                                p += 1 + d(p) * 2
                                valores.Add(New SqliteParameter(nombre, Valor(d, p)))
                            Loop
                            valores.RemoveAt(1) ' the @params declaration
                            Ejecutar(cn, valores(0).Value, valores.Skip(1), w)
                        Case &HE ' transaction manager: 5 begin, 7 commit, 8 rollback
                            ' The transaction descriptor is always 1, whereas SQL Server hands
                            ' each transaction its own descriptor.
                            Dim pedido = d(p), descriptor = BitConverter.GetBytes(1L), e As New MemoryStream()
                            If Ejecutar(cn, If(pedido = 5, "BEGIN", If(pedido = 7, "COMMIT", "ROLLBACK")), Nothing, New BinaryWriter(e)) Then
                                If pedido = 5 Then EnvChange(w, 8, descriptor, {}) Else EnvChange(w, pedido + 2, {}, descriptor)
                                Done(w, 0, 0)
                            Else
                                w.Write(e.ToArray())
                            End If
                    End Select
                    Enviar(red, m.ToArray())
                Loop
            Catch ex As Exception ' the client went away, or sent what this stand-in does not read
            End Try
        End Using
    End Sub

    ''' <summary>Reads one message: its packets up to the one whose status has bit 0x01.</summary>
    Private Shared Function Leer(ByVal red As Stream, ByRef tipo As Byte, ByRef datos() As Byte) As Boolean
        Dim m As New MemoryStream(), h(7) As Byte
        Do
            If Not Llenar(red, h) Then Return False
            tipo = h(0)
            Dim cuerpo(h(2) * 256 + h(3) - 9) As Byte
            If Not Llenar(red, cuerpo) Then Return False
            m.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (h(1) And 1) = 1
        datos = m.ToArray()
        Return True
    End Function

    Private Shared Function Llenar(ByVal red As Stream, ByVal b() As Byte) As Boolean
        Dim n = 0
        Do While n < b.Length
            Dim k = red.Read(b, n, b.Length - n)
            If k <= 0 Then Return False
            n += k
        Loop
        Return True
    End Function

    ''' <summary>Sends a reply (packet type 4) in packets of at most 4096 bytes.</summary>
    Private Shared Sub Enviar(ByVal red As Stream, ByVal datos() As Byte)
        Dim p = 0, id = 1
        Do
            Dim n = Math.Min(4088, datos.Length - p)
            red.Write(New Byte() {4, CByte(If(p + n = datos.Length, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}, 0, 8)
            red.Write(datos, p, n)
            p += n : id += 1
        Loop Until p = datos.Length
    End Sub

    ''' <summary>Reads one RPC parameter: status byte, TYPE_INFO and value.</summary>
    Private Shared Function Valor(ByVal d() As Byte, ByRef p As Integer) As Object
        Dim tipo = d(p + 1), largo As Integer
        Select Case tipo
            Case &HE7 ' NVARCHAR
                largo = BitConverter.ToUInt16(d, p + 9)
                If largo = &HFFFF Then p += 11 : Return DBNull.Value
                p += 11 + largo
                Return Encoding.Unicode.GetString(d, p - largo, largo)
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                largo = d(p + 5)
                p += 6 + largo
                If largo = 0 Then Return DBNull.Value
                Dim v As Decimal = 0
                For i = p - 1 To p - largo + 1 Step -1
                    v = v * 256 + d(i)
                Next
                Return CDbl(If(d(p - largo) = 1, v, -v) / CDec(10 ^ d(p - largo - 2)))
            Case &H26, &H6F ' INTN, DATETIMN
                largo = d(p + 3)
                p += 4 + largo
                If largo = 0 Then Return DBNull.Value
                If tipo = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, p - 8)).AddMilliseconds(BitConverter.ToUInt32(d, p - 4) / 0.3)
                Return If(largo = 8, BitConverter.ToInt64(d, p - 8), BitConverter.ToInt32(d, p - 4))
        End Select
        ' An RPC parameter of any other TDS type, bit or float for instance, ends here, and the
        ' catch in Atender drops the connection where SQL Server would accept it.
        Throw New NotSupportedException("TDS type " & tipo)
    End Function

    ''' <summary>The T-SQL that the project's SQL uses and SQLite reads otherwise.</summary>
    Private Shared Function Traducir(ByVal sql As String) As String
        Dim declara = Regex.Match(sql, "^\s*DECLARE\s+(@\w+)\s+\w+(\([\d, ]*\))?\s+SET\s+@\w+\s*=\s*(\S+)", RegexOptions.IgnoreCase)
        If declara.Success Then sql = Regex.Replace(sql.Substring(declara.Length), declara.Groups(1).Value & "\b", declara.Groups(3).Value)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        ' Only CONVERT with style 103 is rewritten; other styles reach SQLite unchanged and fail
        ' there, since SQLite has no CONVERT, unlike SQL Server.
        sql = Regex.Replace(sql, "CONVERT\s*\(\s*VARCHAR\s*\(\s*10\s*\)\s*,\s*([^,()]+?)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "CONVERT\s*\(\s*DATETIME\s*,\s*([^,()]+?)\s*,\s*103\s*\)", "(substr($1, 7, 4) || '-' || substr($1, 4, 2) || '-' || substr($1, 1, 2))", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "'\s*\+|\+\s*'", Function(m) m.Value.Replace("+", "||"))
    End Function

    ''' <summary>Runs a batch: each result set, then DONE with the rows changed, or an ERROR token.</summary>
    Private Shared Function Ejecutar(ByVal cn As SqliteConnection, ByVal sql As String, ByVal valores As IEnumerable(Of SqliteParameter), ByVal w As BinaryWriter) As Boolean
        Try
            Using cmd As New SqliteCommand(Traducir(sql), cn)
                If valores IsNot Nothing Then cmd.Parameters.AddRange(valores)
                Using r = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Resultado(r, w)
                    Loop While r.NextResult()
                    Done(w, &H10, Math.Max(0, r.RecordsAffected))
                End Using
            End Using
            Return True
        Catch ex As Exception
            Dim texto = Encoding.Unicode.GetBytes(ex.Message)
            ' Every failure is reported as error 50000, state 1, class 16, with SQLite's message,
            ' not the number and text SQL Server would give for the same fault.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + texto.Length)) : w.Write(50000) : w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length)) : w.Write(texto) : w.Write(New Byte() {0, 0}) : w.Write(0)
            Done(w, 2, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one result set. SQLite values carry no column type, so each column takes one from
    ''' its declared type and its values: DATETIME, text, decimal or integer.
    ''' </summary>
    Private Shared Sub Resultado(ByVal r As SqliteDataReader, ByVal w As BinaryWriter)
        Dim n = r.FieldCount, filas As New List(Of Object())
        Dim declarado = Enumerable.Range(0, n).Select(Function(i) r.GetDataTypeName(i).ToUpper()).ToArray()
        Do While r.Read()
            Dim fila(n - 1) As Object
            r.GetValues(fila)
            filas.Add(fila)
        Loop
        w.Write(CByte(&H81)) : w.Write(CShort(n))
        Dim clase(n - 1) As Char, escala(n - 1) As Byte
        For i = 0 To n - 1
            Dim c = i, t = declarado(i)
            ' Every column is described as nullable, whatever its declared NOT NULL.
            w.Write(0) : w.Write(CShort(9)) ' user type, nullable flags
            If t.Contains("DATE") Then
                clase(i) = "D"c : w.Write(New Byte() {&H6F, 8})
            ElseIf t.Contains("CHAR") OrElse t.Contains("TEXT") OrElse filas.Any(Function(f) TypeOf f(c) Is String) Then
                clase(i) = "S"c : w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Colacion)
            ElseIf t.Contains("NUM") OrElse t.Contains("DEC") OrElse filas.Any(Function(f) TypeOf f(c) Is Double) Then
                escala(i) = filas.Where(Function(f) Not IsDBNull(f(c))).Select(Function(f) CByte((Decimal.GetBits(CDec(f(c)))(3) >> 16) And 255)).DefaultIfEmpty().Max()
                ' Numbers always go out as DECIMAL(38) with the largest scale seen among the
                ' column's values, not the column's declared precision and scale.
                clase(i) = "N"c : w.Write(New Byte() {&H6C, 17, 38, escala(i)})
            Else
                ' Integer columns always go out as 8-byte values, so SqlClient reads them as
                ' bigint even where SQL Server would send int for the same column.
                clase(i) = "I"c : w.Write(New Byte() {&H26, 8})
            End If
            w.Write(CByte(r.GetName(i).Length)) : w.Write(Encoding.Unicode.GetBytes(r.GetName(i)))
        Next
        For Each fila In filas
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = fila(i)
                If IsDBNull(v) Then
                    If clase(i) = "S"c Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
                ElseIf clase(i) = "S"c Then
                    Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    w.Write(CUShort(b.Length)) : w.Write(b)
                ElseIf clase(i) = "D"c Then
                    Dim f = DateTime.Parse(v, Globalization.CultureInfo.InvariantCulture)
                    w.Write(CByte(8)) : w.Write(CInt((f.Date - New DateTime(1900, 1, 1)).TotalDays)) : w.Write(CUInt(f.TimeOfDay.TotalMilliseconds * 0.3))
                ElseIf clase(i) = "N"c Then
                    Dim x = Decimal.Truncate(Decimal.Round(CDec(v), escala(i)) * CDec(10 ^ escala(i)))
                    Dim b = Decimal.GetBits(Math.Abs(x))
                    w.Write(CByte(17)) : w.Write(CByte(If(x < 0, 0, 1))) : w.Write(b(0)) : w.Write(b(1)) : w.Write(b(2)) : w.Write(0)
                Else
                    w.Write(CByte(8)) : w.Write(CLng(v))
                End If
            Next
        Next
        Done(w, &H11, filas.Count)
    End Sub

    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal estado As Short, ByVal cuenta As Long)
        w.Write(CByte(&HFD)) : w.Write(estado) : w.Write(0S) : w.Write(cuenta)
    End Sub

    Private Shared Sub EnvChange(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal nuevo() As Byte, ByVal viejo() As Byte)
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + nuevo.Length + viejo.Length)) : w.Write(tipo)
        w.Write(CByte(nuevo.Length)) : w.Write(nuevo) : w.Write(CByte(viejo.Length)) : w.Write(viejo)
    End Sub
End Class

Module Programa
    ''' <summary>SqlServer.exe puerto archivo.sql...: loads the files, then serves until stopped.</summary>
    Sub Main(ByVal args() As String)
        Dim servidor As New Servidor(CInt(args(0)), args.Skip(1).ToArray())
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
