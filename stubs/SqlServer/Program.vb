' A stand-in for SQL Server, for running the Comunes library here, where no SQL Server exists.
' It answers the part of TDS that System.Data.SqlClient (Mono) uses and hands all SQL to one
' in-memory SQLite database (Microsoft.Data.Sqlite), loaded from schema.sql; each stored
' procedure is a file procedures/NAME.sql of plain SQLite SQL.
' Start: dotnet run --project stubs/SqlServer -- PORT   (prints a line with "listening" when ready)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports SQLitePCL

''' <summary>
''' Accepts TDS clients on a loopback TCP port, one background thread per connection, where a
''' Session reassembles each request, answers PRELOGIN and LOGIN itself, and turns SQL batches and
''' RPC calls into SQLite work. Execute decodes parameters through ReadTypeInfo and ReadValue, Run
''' turns table-valued ones into temporary tables, and RunSql collects result sets. WriteResult then
''' encodes those sets back as TDS tokens whose column types KindOf picks. All connections share the
''' single SQLite connection Db, guarded by DbLock.
''' </summary>
Module Program
    ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ' LCID 0x0409, sort id 0x34: SQL_Latin1_General_CP1_CI_AS, code page 1252.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ReadOnly DbLock As New Object()
    ReadOnly DateFormats As String() = {"yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
                                        "yyyy-MM-ddTHH:mm", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"}
    Dim Db As SqliteConnection
    Dim ProcDir As String
    Dim Ansi As Encoding

    Function Main(args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Ansi = Encoding.GetEncoding(1252)
        Dim port = If(args.Length > 0, Integer.Parse(args(0), Inv), 1433)
        ProcDir = Path.Combine(AppContext.BaseDirectory, "procedures")
        Db = New SqliteConnection("Data Source=:memory:")
        Db.Open()
        Dim schema = Path.Combine(AppContext.BaseDirectory, "schema.sql")
        If File.Exists(schema) Then
            Try
                RunSql(Clean(File.ReadAllText(schema)), NewParams(), Nothing)
            Catch ex As Exception
                Console.Error.WriteLine("schema.sql: " & ex.Message)
                Return 1
            End Try
        End If
        ' Listens on the loopback address only, so unlike a SQL Server instance with TCP enabled
        ' it cannot be reached from another machine.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
            t.Start(client)
        Loop
    End Function

    Sub Serve(o As Object)
        Dim client = DirectCast(o, TcpClient)
        Try
            client.NoDelay = True
            Call New Session(client.GetStream()).Run()
        Catch ex As Exception ' the client went away, or a message could not be read: only this connection ends
            If Not TypeOf ex Is IOException AndAlso Not TypeOf ex Is SocketException Then Console.Error.WriteLine(ex.ToString())
        Finally
            client.Close()
        End Try
    End Sub

    Function NewParams() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    ' dbo.Table and dbo.Table.column resolve as in SQL Server: the schema qualifier goes.
    Function Clean(sql As String) As String
        Return Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
    End Function

    ' The text of procedures/NAME.sql (name matched case-insensitively, dbo. and brackets removed), or Nothing.
    Function ProcText(name As String) As String
        Dim n = Regex.Replace(name.Replace("[", "").Replace("]", ""), "^dbo\.", "", RegexOptions.IgnoreCase)
        If Not Directory.Exists(ProcDir) Then Return Nothing
        For Each f In Directory.GetFiles(ProcDir, "*.sql")
            If String.Equals(Path.GetFileNameWithoutExtension(f), n, StringComparison.OrdinalIgnoreCase) Then Return File.ReadAllText(f)
        Next
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- SQL work (SQLite)

    Class ResultSet
        Public Names As String()
        Public Decl As String()
        Public Rows As New List(Of Object())
    End Class

    ' A table-valued parameter: column names (valor1, valor2, ... when sent empty), declared types, rows.
    Class Tvp
        Public Names As New List(Of String)
        Public Decl As New List(Of String)
        Public Rows As New List(Of Object())
    End Class

    ' Runs one call: the table-valued parameters become TEMP tables named after them for its length.
    Sub Run(sql As String, pars As Dictionary(Of String, Object), results As List(Of ResultSet))
        ' One lock serializes every call from every connection, and all connections share one
        ' SQLite connection. Tables created by one client are therefore visible to the others,
        ' unlike SQL Server, where batches run concurrently and #temp tables belong to their
        ' session.
        SyncLock DbLock
            Dim tvps = pars.Where(Function(p) TypeOf p.Value Is Tvp).ToList()
            Try
                For Each p In tvps
                    Dim t = DirectCast(p.Value, Tvp)
                    Dim table = "temp.""" & p.Key & """"
                    RunSql("DROP TABLE IF EXISTS " & table & ";CREATE TEMP TABLE """ & p.Key & """ (" &
                           String.Join(", ", t.Names.Select(Function(n, i) """" & n & """ " & t.Decl(i))) & ")", NewParams(), Nothing)
                    Dim insert = "INSERT INTO " & table & " VALUES (" & String.Join(", ", t.Names.Select(Function(n, i) "@c" & i)) & ")"
                    For Each row In t.Rows
                        Dim rp = NewParams()
                        For i = 0 To row.Length - 1
                            rp("c" & i) = row(i)
                        Next
                        RunSql(insert, rp, Nothing)
                    Next
                Next
                ' The text reaches SQLite unchanged apart from the dbo qualifier. T-SQL that
                ' SQLite lacks, such as TOP, DECLARE or GETDATE(), fails here although SQL Server
                ' runs it.
                RunSql(Clean(sql), pars, results)
            Finally
                For Each p In tvps
                    RunSql("DROP TABLE IF EXISTS temp.""" & p.Key & """", NewParams(), Nothing)
                Next
            End Try
        End SyncLock
    End Sub

    ' Runs every statement of the text in order; each one that returns columns gives a result set.
    ' It steps through the connection's SQLite handle (SQLitePCLRaw, which Microsoft.Data.Sqlite brings)
    ' to read each column's declared type. Parameters bind by name, case-insensitively; unused ones are left out.
    Sub RunSql(sql As String, pars As Dictionary(Of String, Object), results As List(Of ResultSet))
        Dim h = Db.Handle
        Dim rest = sql
        Do While rest IsNot Nothing AndAlso rest.Trim().Length > 0
            Dim stmt As sqlite3_stmt = Nothing
            Dim tail As String = Nothing
            If raw.sqlite3_prepare_v2(h, rest, stmt, tail) <> raw.SQLITE_OK Then Throw New Exception(raw.sqlite3_errmsg(h).utf8_to_string())
            rest = tail
            If stmt Is Nothing OrElse stmt.IsInvalid Then Continue Do
            Using stmt
                For i = 1 To raw.sqlite3_bind_parameter_count(stmt)
                    Dim pn = raw.sqlite3_bind_parameter_name(stmt, i).utf8_to_string()
                    Dim v As Object = Nothing
                    If pn Is Nothing OrElse Not pars.TryGetValue(pn.Substring(1), v) Then Throw New Exception("Must declare the scalar variable """ & pn & """.")
                    If TypeOf v Is Long Then
                        raw.sqlite3_bind_int64(stmt, i, CLng(v))
                    ElseIf TypeOf v Is Double Then
                        raw.sqlite3_bind_double(stmt, i, CDbl(v))
                    ElseIf TypeOf v Is String Then
                        raw.sqlite3_bind_text(stmt, i, CStr(v))
                    ElseIf v Is DBNull.Value Then
                        raw.sqlite3_bind_null(stmt, i)
                    Else
                        Throw New Exception("The table-valued parameter " & pn & " is read as the table " & pn.Substring(1) & ".")
                    End If
                Next
                Dim n = raw.sqlite3_column_count(stmt)
                Dim rs As ResultSet = Nothing
                If n > 0 Then
                    rs = New ResultSet With {.Names = New String(n - 1) {}, .Decl = New String(n - 1) {}}
                    For c = 0 To n - 1
                        rs.Names(c) = raw.sqlite3_column_name(stmt, c).utf8_to_string()
                        rs.Decl(c) = raw.sqlite3_column_decltype(stmt, c).utf8_to_string()
                    Next
                End If
                Do
                    Dim rc = raw.sqlite3_step(stmt)
                    If rc = raw.SQLITE_DONE Then Exit Do
                    If rc <> raw.SQLITE_ROW Then Throw New Exception(raw.sqlite3_errmsg(h).utf8_to_string())
                    If rs Is Nothing Then Continue Do
                    Dim row(n - 1) As Object
                    For c = 0 To n - 1
                        Select Case raw.sqlite3_column_type(stmt, c)
                            Case raw.SQLITE_INTEGER : row(c) = raw.sqlite3_column_int64(stmt, c)
                            Case raw.SQLITE_FLOAT : row(c) = raw.sqlite3_column_double(stmt, c)
                            Case raw.SQLITE_NULL : row(c) = DBNull.Value
                            Case Else : row(c) = raw.sqlite3_column_text(stmt, c).utf8_to_string()
                        End Select
                    Next
                    rs.Rows.Add(row)
                Loop
                If rs IsNot Nothing AndAlso results IsNot Nothing Then results.Add(rs)
            End Using
        Loop
    End Sub

    ' ---------------------------------------------------------------- result column types

    Enum Kind
        None
        Int
        Big
        Flt
        Dt
        Str
        StrMax
    End Enum

    Function ParseDate(s As String, ByRef d As DateTime) As Boolean
        Return DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.None, d)
    End Function

    Function Fits(k As Kind, v As Object) As Boolean
        Dim d As DateTime
        If v Is DBNull.Value Then Return True
        Select Case k
            Case Kind.Int : Return TypeOf v Is Long
            Case Kind.Flt : Return TypeOf v Is Long OrElse TypeOf v Is Double
            Case Kind.Dt : Return TypeOf v Is String AndAlso ParseDate(CStr(v), d)
            Case Else : Return True
        End Select
    End Function

    ' From the declared type (plain column references); else, or when a value doesn't fit it, from the values.
    Function KindOf(decl As String, vals As List(Of Object)) As Kind
        Dim d = If(decl, "").ToUpperInvariant()
        Dim k = Kind.None
        If d.Contains("INT") OrElse d.Contains("BIT") OrElse d.Contains("BOOL") Then
            k = Kind.Int
        ElseIf d.Contains("CHAR") OrElse d.Contains("TEXT") OrElse d.Contains("CLOB") Then
            k = Kind.Str
        ElseIf d.Contains("DATE") OrElse d.Contains("TIME") Then
            k = Kind.Dt
        ElseIf {"REAL", "FLOA", "DOUB", "DEC", "NUM", "MONEY"}.Any(Function(x) d.Contains(x)) Then
            k = Kind.Flt
        End If
        If k = Kind.None OrElse Not vals.All(Function(v) Fits(k, v)) Then
            k = Kind.Str
            If vals.Any(Function(v) v IsNot DBNull.Value) Then
                For Each t In {Kind.Int, Kind.Flt, Kind.Dt}
                    If vals.All(Function(v) Fits(t, v)) Then k = t : Exit For
                Next
            End If
        End If
        If k = Kind.Int AndAlso vals.Any(Function(v) TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue)) Then k = Kind.Big
        If k = Kind.Str AndAlso vals.Any(Function(v) v IsNot DBNull.Value AndAlso Convert.ToString(v, Inv).Length > 4000) Then k = Kind.StrMax
        Return k
    End Function

    ' ---------------------------------------------------------------- TDS reading

    Class Rd
        Public Data As Byte()
        Public Pos As Integer
        Sub New(d As Byte())
            Data = d
        End Sub
        Function Bytes(n As Integer) As Byte()
            Dim b(n - 1) As Byte
            Array.Copy(Data, Pos, b, 0, n)
            Pos += n
            Return b
        End Function
        Function U8() As Byte
            Pos += 1
            Return Data(Pos - 1)
        End Function
        Function U16() As Integer
            Pos += 2
            Return BitConverter.ToUInt16(Data, Pos - 2)
        End Function
        Function I16() As Short
            Pos += 2
            Return BitConverter.ToInt16(Data, Pos - 2)
        End Function
        Function I32() As Integer
            Pos += 4
            Return BitConverter.ToInt32(Data, Pos - 4)
        End Function
        Function U32() As UInteger
            Pos += 4
            Return BitConverter.ToUInt32(Data, Pos - 4)
        End Function
        Function I64() As Long
            Pos += 8
            Return BitConverter.ToInt64(Data, Pos - 8)
        End Function
        Function Str(chars As Integer) As String
            Return Encoding.Unicode.GetString(Bytes(chars * 2))
        End Function
        Function BStr() As String
            Return Str(U8())
        End Function
    End Class

    ' TYPE_INFO of a parameter or TVP column.
    Class TypeInfo
        Public T As Byte
        Public Len As Integer
        Public Scale As Integer
    End Class

    Function ReadTypeInfo(r As Rd) As TypeInfo
        Dim ti As New TypeInfo With {.T = r.U8()}
        Select Case ti.T
            Case &H1F, &H30, &H32, &H34, &H38, &H7F, &H3B, &H3E, &H3D, &H3A, &H3C, &H7A, &H28 ' fixed length, DATEN
            Case &H26, &H68, &H6D, &H6F, &H6E : ti.Len = r.U8()
            Case &H6A, &H6C : ti.Len = r.U8() : r.U8() : ti.Scale = r.U8()
            Case &H29, &H2A, &H2B : ti.Scale = r.U8()
            Case &HA7, &HAF, &HE7, &HEF : ti.Len = r.U16() : r.Bytes(5)
            Case &HF3 : r.BStr() : r.BStr() : r.BStr()
            Case Else : Throw New NotSupportedException("TDS type 0x" & ti.T.ToString("X2") & " is not handled by the stand-in.")
        End Select
        Return ti
    End Function

    Function FmtDate(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
    End Function

    ' A value as bound in SQLite: Long, Double, String (dates 'yyyy-MM-dd HH:mm:ss'), DBNull, or a Tvp.
    Function ReadValue(r As Rd, ti As TypeInfo) As Object
        Dim n As Integer
        Select Case ti.T
            Case &H1F : Return DBNull.Value
            Case &H30, &H32 : Return Fixed(r, ti.T, 1)
            Case &H34 : Return Fixed(r, ti.T, 2)
            Case &H38, &H3B, &H3A, &H7A : Return Fixed(r, ti.T, 4)
            Case &H7F, &H3E, &H3D, &H3C : Return Fixed(r, ti.T, 8)
            Case &H26, &H68, &H6D, &H6F, &H6E
                n = r.U8()
                Return If(n = 0, DBNull.Value, Fixed(r, ti.T, n))
            Case &H6A, &H6C
                n = r.U8()
                If n = 0 Then Return DBNull.Value
                Dim sign = r.U8()
                ' Decimal and numeric parameters become Double, so digits beyond what a Double
                ' holds are lost, while SQL Server keeps the exact value.
                Dim v = CDbl(New BigInteger(r.Bytes(n - 1), isUnsigned:=True)) / Math.Pow(10, ti.Scale)
                Return If(sign = 1, v, -v)
            Case &H28, &H29, &H2A, &H2B
                n = r.U8()
                If n = 0 Then Return DBNull.Value
                Dim d = DateTime.MinValue
                If ti.T <> &H28 Then
                    Dim tb = If(ti.Scale <= 2, 3, If(ti.Scale <= 4, 4, 5))
                    Dim units As Long = 0
                    For i = 0 To tb - 1
                        units = units Or (CLng(r.U8()) << (8 * i))
                    Next
                    d = d.AddTicks(units * CLng(Math.Pow(10, 7 - ti.Scale)))
                End If
                If ti.T <> &H29 Then d = d.AddDays(CInt(r.U8()) Or (CInt(r.U8()) << 8) Or (CInt(r.U8()) << 16))
                If ti.T = &H2B Then d = d.AddMinutes(r.I16())
                Return If(ti.T = &H29, d.ToString("HH:mm:ss", Inv), FmtDate(d))
            Case &HA7, &HAF, &HE7, &HEF
                Dim b As Byte() = Nothing
                If ti.Len = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    n = r.U16()
                    If n <> &HFFFF Then b = r.Bytes(n)
                End If
                If b Is Nothing Then Return DBNull.Value
                Return If(ti.T >= &HE7, Encoding.Unicode.GetString(b), Ansi.GetString(b))
            Case &HF3 : Return ReadTvp(r)
        End Select
        Throw New NotSupportedException("TDS type 0x" & ti.T.ToString("X2"))
    End Function

    Function Fixed(r As Rd, t As Byte, n As Integer) As Object
        Select Case t
            Case &H3B, &H3E, &H6D ' float
                Return If(n = 4, CDbl(BitConverter.ToSingle(r.Bytes(4), 0)), BitConverter.ToDouble(r.Bytes(8), 0))
            Case &H3D, &H3A, &H6F ' datetime, smalldatetime
                If n = 4 Then Return FmtDate(New DateTime(1900, 1, 1).AddDays(r.U16()).AddMinutes(r.U16()))
                Dim days = r.I32()
                Return FmtDate(New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(r.U32() * 10.0 / 3)))
            Case &H3C, &H7A, &H6E ' money
                If n = 4 Then Return r.I32() / 10000.0
                Dim hi = CLng(r.I32())
                Return ((hi << 32) Or r.U32()) / 10000.0
            Case Else ' integers and bit
                Select Case n
                    Case 1 : Return CLng(r.U8())
                    Case 2 : Return CLng(r.I16())
                    Case 4 : Return CLng(r.I32())
                    Case Else : Return r.I64()
                End Select
        End Select
    End Function

    Function ReadPlp(r As Rd) As Byte()
        If r.I64() = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim c = CInt(r.U32())
            If c = 0 Then Exit Do
            ms.Write(r.Bytes(c), 0, c)
        Loop
        Return ms.ToArray()
    End Function

    Function ReadTvp(r As Rd) As Tvp
        Dim tv As New Tvp()
        Dim cols As New List(Of TypeInfo)
        Dim dflt As New List(Of Boolean)
        Dim count = r.U16()
        If count = &HFFFF Then ' no metadata: a one-column table
            tv.Names.Add("valor1") : tv.Decl.Add("VARCHAR")
            count = 0
        End If
        For i = 1 To count
            r.U32()
            Dim flags = r.U16()
            Dim ti = ReadTypeInfo(r)
            Dim name = r.BStr()
            cols.Add(ti)
            dflt.Add((flags And &H200) <> 0)
            tv.Names.Add(If(name = "", "valor" & i, name))
            Select Case ti.T
                Case &H30, &H32, &H34, &H38, &H7F, &H26, &H68 : tv.Decl.Add("INTEGER")
                Case &H3B, &H3E, &H6D, &H3C, &H7A, &H6E, &H6A, &H6C : tv.Decl.Add("REAL")
                Case &H3D, &H3A, &H6F, &H28, &H2A, &H2B : tv.Decl.Add("DATETIME")
                Case Else : tv.Decl.Add("VARCHAR")
            End Select
        Next
        Do ' optional metadata tokens, ended by TVP_END
            Select Case r.U8()
                Case &H0 : Exit Do
                Case &H10 : r.Bytes(r.U16() * 3) ' TVP_ORDER_UNIQUE
                Case &H11 : r.Bytes(r.U16() * 2) ' TVP_COLUMN_ORDERING
            End Select
        Loop
        While r.U8() = &H1 ' TVP_ROW ... TVP_END
            Dim row(cols.Count - 1) As Object
            For i = 0 To cols.Count - 1
                row(i) = If(dflt(i), DBNull.Value, ReadValue(r, cols(i)))
            Next
            tv.Rows.Add(row)
        End While
        Return tv
    End Function

    ' ---------------------------------------------------------------- TDS writing

    Class Wr
        ReadOnly Ms As New MemoryStream()
        ReadOnly W As New BinaryWriter(Ms, Encoding.Unicode)
        Sub U8(v As Integer)
            W.Write(CByte(v))
        End Sub
        Sub U16(v As Integer)
            W.Write(CUShort(v))
        End Sub
        Sub I32(v As Integer)
            W.Write(v)
        End Sub
        Sub U32(v As UInteger)
            W.Write(v)
        End Sub
        Sub I64(v As Long)
            W.Write(v)
        End Sub
        Sub F64(v As Double)
            W.Write(v)
        End Sub
        Sub Bytes(b As Byte())
            W.Write(b)
        End Sub
        Sub BStr(s As String)
            U8(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
        End Sub
        Sub UsStr(s As String)
            U16(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
        End Sub
        ' A token with a USHORT length before its body.
        Sub Token(tok As Integer, body As Wr)
            Dim b = body.ToArray()
            U8(tok) : U16(b.Length) : Bytes(b)
        End Sub
        Sub Done(tok As Integer, status As Integer, cmd As Integer, count As Long)
            U8(tok) : U16(status) : U16(cmd) : I64(count)
        End Sub
        Function ToArray() As Byte()
            W.Flush()
            Return Ms.ToArray()
        End Function
    End Class

    Sub WriteError(w As Wr, msg As String)
        Dim b As New Wr()
        ' Every error goes out with number 50000, state 1 and severity 16, whatever went wrong.
        ' SQL Server sends the specific number instead, so code that tests SqlException.Number
        ' only ever sees 50000 here.
        b.I32(50000) : b.U8(1) : b.U8(16)
        b.UsStr(If(msg.Length > 4000, msg.Substring(0, 4000), msg))
        b.BStr("") : b.BStr("") : b.I32(1)
        w.Token(&HAA, b)
    End Sub

    Sub WriteResult(w As Wr, rs As ResultSet)
        Dim n = rs.Names.Length
        Dim kinds(n - 1) As Kind
        For c = 0 To n - 1
            Dim col = c
            kinds(c) = KindOf(rs.Decl(c), rs.Rows.Select(Function(row) row(col)).ToList())
        Next
        w.U8(&H81) : w.U16(n)
        For c = 0 To n - 1
            w.U32(0) : w.U16(1) ' user type, flags: nullable
            ' Result columns are narrowed to int, bigint, float, datetime and nvarchar(4000) or
            ' nvarchar(max). A bit column therefore reads as Int32 and a decimal or money column
            ' as Double, where SQL Server would give Boolean and Decimal.
            Select Case kinds(c)
                Case Kind.Int : w.U8(&H26) : w.U8(4)
                Case Kind.Big : w.U8(&H26) : w.U8(8)
                Case Kind.Flt : w.U8(&H6D) : w.U8(8)
                Case Kind.Dt : w.U8(&H6F) : w.U8(8)
                Case Kind.Str : w.U8(&HE7) : w.U16(8000) : w.Bytes(Collation)
                Case Else : w.U8(&HE7) : w.U16(&HFFFF) : w.Bytes(Collation)
            End Select
            w.BStr(If(rs.Names(c), ""))
        Next
        For Each row In rs.Rows
            w.U8(&HD1)
            For c = 0 To n - 1
                Dim v = row(c)
                Dim isNull = v Is DBNull.Value
                Select Case kinds(c)
                    Case Kind.Int, Kind.Big, Kind.Flt, Kind.Dt
                        If isNull Then w.U8(0) : Continue For
                        Select Case kinds(c)
                            Case Kind.Int : w.U8(4) : w.I32(CInt(v))
                            Case Kind.Big : w.U8(8) : w.I64(CLng(v))
                            Case Kind.Flt : w.U8(8) : w.F64(Convert.ToDouble(v, Inv))
                            Case Else
                                Dim d As DateTime
                                ParseDate(CStr(v), d)
                                Dim ticks = CUInt(Math.Min(25919999, Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                                w.U8(8) : w.I32((d.Date - New DateTime(1900, 1, 1)).Days) : w.U32(ticks)
                        End Select
                    Case Kind.Str
                        If isNull Then w.U16(&HFFFF) : Continue For
                        Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Inv))
                        w.U16(b.Length) : w.Bytes(b)
                    Case Else
                        If isNull Then w.I64(-1) : Continue For
                        Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Inv))
                        w.I64(b.Length)
                        If b.Length > 0 Then w.U32(CUInt(b.Length)) : w.Bytes(b)
                        w.U32(0)
                End Select
            Next
        Next
    End Sub

    ' ---------------------------------------------------------------- a client connection

    Class Session
        ReadOnly S As Stream
        Dim PacketSize As Integer = 4096
        Dim PacketId As Integer = 1

        Sub New(s As Stream)
            Me.S = s
        End Sub

        Sub Run()
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Dim w As New Wr()
                Select Case type
                    Case &H12 : Prelogin(w)
                    Case &H10 : Login(msg, w)
                    Case &H1, &H3 : Execute(type = &H3, msg, w)
                    Case &H6 : w.Done(&HFD, &H20, 0, 0) ' ATTENTION
                    Case Else : WriteError(w, "TDS message type " & type & " is not handled by the stand-in.") : w.Done(&HFD, 2, 0, 0)
                End Select
                Send(w.ToArray())
                If type = &H10 Then PacketSize = NewPacketSize
            Loop
        End Sub

        Dim NewPacketSize As Integer = 4096

        ' A whole message (packets reassembled; the RESETCONNECTION status bit is ignored); Nothing at the end.
        Function ReadMessage(ByRef type As Byte) As Byte()
            Dim ms As New MemoryStream()
            Dim h(7) As Byte
            Dim first = True
            Do
                If Not ReadFull(h) Then Return Nothing
                If first Then type = h(0) : first = False
                Dim body(((CInt(h(2)) << 8) Or h(3)) - 9) As Byte
                If Not ReadFull(body) Then Return Nothing
                ms.Write(body, 0, body.Length)
            Loop Until (h(1) And 1) = 1
            Return ms.ToArray()
        End Function

        Function ReadFull(b As Byte()) As Boolean
            Dim got = 0
            While got < b.Length
                Dim n = S.Read(b, got, b.Length - got)
                If n <= 0 Then Return False
                got += n
            End While
            Return True
        End Function

        ' The answer as tabular-result packets (type 0x04) of the negotiated size.
        Sub Send(p As Byte())
            Dim off = 0
            Do
                Dim n = Math.Min(PacketSize - 8, p.Length - off)
                Dim last = off + n >= p.Length
                Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(PacketId), 0}
                PacketId = (PacketId + 1) And &HFF
                S.Write(h, 0, 8)
                S.Write(p, off, n)
                off += n
                If last Then Exit Do
            Loop
            S.Flush()
        End Sub

        ' PRELOGIN answer: VERSION, ENCRYPTION = not supported, INSTOPT, THREADID, MARS off.
        Sub Prelogin(w As Wr)
            Dim data As Byte()() = {New Byte() {11, 0, &HC, &H38, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
            Dim off = data.Length * 5 + 1
            For i = 0 To data.Length - 1
                w.U8(i) : w.U8(off >> 8) : w.U8(off And &HFF) : w.U8(0) : w.U8(data(i).Length)
                off += data(i).Length
            Next
            w.U8(&HFF)
            For Each d In data
                w.Bytes(d)
            Next
        End Sub

        ''' <summary>
        ''' Any login name and password are accepted without a check. The requested database is only
        ''' echoed back, and every connection uses the same SQLite database, while SQL Server
        ''' authenticates the login and refuses a database that does not exist.
        ''' </summary>
        Sub Login(m As Byte(), w As Wr)
            Dim ps = CInt(BitConverter.ToUInt32(m, 8))
            NewPacketSize = If(ps >= 512 AndAlso ps <= 32767, ps, 4096)
            Dim database = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
            Dim b As New Wr()
            b.U8(1) : b.BStr(If(database = "", "master", database)) : b.BStr("master")
            w.Token(&HE3, b)
            b = New Wr()
            b.U8(7) : b.U8(5) : b.Bytes(Collation) : b.U8(0)
            w.Token(&HE3, b)
            b = New Wr()
            b.U8(4) : b.BStr(NewPacketSize.ToString(Inv)) : b.BStr("4096")
            w.Token(&HE3, b)
            b = New Wr()
            b.U8(1) : b.Bytes({&H74, 0, 0, 4}) : b.BStr("Microsoft SQL Server") : b.Bytes({11, 0, &HC, &H38})
            w.Token(&HAD, b)
            w.Done(&HFD, 0, 0, 0)
        End Sub

        ' SQL batch (a bare procedure name runs that procedure) or RPC (a procedure, or sp_executesql).
        Sub Execute(rpc As Boolean, m As Byte(), w As Wr)
            Dim results As New List(Of ResultSet)
            Dim err As String = Nothing
            Try
                Dim r As New Rd(m)
                r.Pos = BitConverter.ToInt32(m, 0) ' ALL_HEADERS
                Dim sql As String
                Dim pars = NewParams()
                If rpc Then
                    Dim nameLen = r.U16()
                    Dim proc = If(nameLen = &HFFFF, If(r.U16() = 10, "sp_executesql", "?"), r.Str(nameLen))
                    r.U16() ' option flags
                    Dim list As New List(Of KeyValuePair(Of String, Object))
                    While r.Pos < m.Length
                        Dim name = r.BStr()
                        r.U8() ' status
                        list.Add(New KeyValuePair(Of String, Object)(name.TrimStart("@"c), ReadValue(r, ReadTypeInfo(r))))
                    End While
                    Dim first = 0
                    If proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                        sql = CStr(list(0).Value)
                        first = 2
                    Else
                        sql = ProcText(proc)
                        If sql Is Nothing Then Throw New Exception("Could not find stored procedure '" & proc & "'.")
                    End If
                    For i = first To list.Count - 1
                        pars(list(i).Key) = list(i).Value
                    Next
                Else
                    sql = r.Str((m.Length - r.Pos) \ 2).Trim()
                    If Regex.IsMatch(sql, "^(\[?\w+\]?\.)?\[?\w+\]?$") Then
                        Dim text = ProcText(sql)
                        If text Is Nothing Then Throw New Exception("Could not find stored procedure '" & sql & "'.")
                        sql = text
                    End If
                End If
                Program.Run(sql, pars, results)
            Catch ex As Exception
                err = ex.Message
            End Try
            For i = 0 To results.Count - 1
                WriteResult(w, results(i))
                Dim more = rpc OrElse err IsNot Nothing OrElse i < results.Count - 1
                w.Done(If(rpc, &HFF, &HFD), &H10 Or If(more, 1, 0), &HC1, results(i).Rows.Count)
            Next
            If err IsNot Nothing Then WriteError(w, err)
            If rpc Then
                ' The return status is only ever 0 or -6, and no RETURNVALUE tokens are written.
                ' Output parameters therefore get no values back, whereas SQL Server returns them
                ' after the procedure runs.
                w.U8(&H79) : w.I32(If(err Is Nothing, 0, -6)) ' RETURNSTATUS
                w.Done(&HFE, If(err Is Nothing, 0, 2), 0, 0)
            ElseIf err IsNot Nothing OrElse results.Count = 0 Then
                w.Done(&HFD, If(err Is Nothing, 0, 2), 0, 0)
            End If
        End Sub
    End Class
End Module
