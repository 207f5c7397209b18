' Stand-in for SQL Server, not part of NorteVo: speaks enough TDS on 127.0.0.1 for System.Data.SqlClient and runs what it receives on SQLite.
' dotnet run --project stubs/SqlServer -- <database file> <port> [server machine name]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Module Program
    Dim FileDL As String, MayChu As String

    Sub Main(args As String())
        FileDL = args(0)
        MayChu = If(args.Length > 2, args(2), Environment.MachineName)
        Dim nghe As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        nghe.Start()
        Do
            Dim c = nghe.AcceptTcpClient()
            Call New Threading.Thread(Sub() PhucVu(c)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Sub PhucVu(c As TcpClient)
        Dim may = ""
        Using s = c.GetStream(), db As New SqliteConnection("Data Source=" & FileDL)
            db.Open()
            db.CreateFunction(Of String, Byte())("readfile", Function(p) File.ReadAllBytes(p.Replace("\", "/")))
            Try
                Do
                    Dim loai As Integer, d = DocGoi(s, loai), m As New MemoryStream, w As New BinaryWriter(m)
                    Select Case loai
                        Case 18 ' PRELOGIN: version 16.0, encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 16, 0, 0, 0, 0, 0, 2})
                        Case 16 ' LOGIN7: keeps the workstation name
                            ' Any user and password are accepted, unlike SQL Server, which checks
                            ' the login; only the workstation name is kept.
                            may = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 36), BitConverter.ToUInt16(d, 38) * 2)
                            Token(w, &HAD, Sub(b)
                                               b.Write(New Byte() {1, &H74, 0, 0, 4, 6})
                                               b.Write(Encoding.Unicode.GetBytes("SQLite"))
                                               b.Write(&H10000000)
                                           End Sub)
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' ENVCHANGE: the collation
                            Xong(w, 0, 0, 0)
                        Case 1 ' SQL batch
                            Dim p = BitConverter.ToInt32(d, 0)
                            Chay(db, Encoding.Unicode.GetString(d, p, d.Length - p), New Dictionary(Of String, Object), w)
                        Case 3 ' RPC: sp_executesql or a procedure by name
                            Dim p = BitConverter.ToInt32(d, 0), n = BitConverter.ToUInt16(d, p), ten = ""
                            If n = &HFFFF Then p += 4 Else ten = Encoding.Unicode.GetString(d, p + 2, n * 2) : p += 2 + n * 2
                            p += 2
                            Dim ts As New List(Of KeyValuePair(Of String, Object))
                            Do While p < d.Length
                                Dim tenTS = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
                                p += 1 + d(p) * 2 + 1
                                ts.Add(New KeyValuePair(Of String, Object)(tenTS, DocGiaTri(d, p)))
                            Loop
                            ' The stub answers sp_ismaychu itself from the workstation name, where
                            ' SQL Server would run the procedure stored in the database.
                            If ten.ToLower = "sp_ismaychu" Then
                                Chay(db, "Select 1 As MayChu Where " & If(String.Equals(may, MayChu, StringComparison.OrdinalIgnoreCase), "1", "0"), New Dictionary(Of String, Object), w)
                            ElseIf ten = "" Then
                                Chay(db, ts(0).Value, ts.Skip(2).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value), w)
                            Else
                                ' Other procedures run as bare SQL text and their parameters are
                                ' dropped; SQL Server passes the parameters to the procedure.
                                Chay(db, ten, New Dictionary(Of String, Object), w)
                            End If
                        Case 6 ' attention
                            Xong(w, &H20, 0, 0)
                    End Select
                    Gui(s, m.ToArray)
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Function DocGoi(s As Stream, ByRef loai As Integer) As Byte()
        Dim m As New MemoryStream, h(7) As Byte
        Do
            s.ReadExactly(h, 0, 8)
            loai = h(0)
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            s.ReadExactly(b, 0, b.Length)
            m.Write(b, 0, b.Length)
        Loop Until (h(1) And 1) = 1
        Return m.ToArray
    End Function

    Sub Gui(s As Stream, d As Byte())
        Dim i = 0
        Do
            Dim n = Math.Min(4088, d.Length - i)
            s.Write(New Byte() {4, If(i + n = d.Length, 1, 0), (n + 8) \ 256, (n + 8) Mod 256, 0, 0, 1, 0}, 0, 8)
            s.Write(d, i, n)
            i += n
        Loop While i < d.Length
    End Sub

    ' A parameter's TYPE_INFO and value, from p on.
    Function DocGiaTri(d As Byte(), ByRef p As Integer) As Object
        Dim kieu = d(p)
        If kieu = &H26 OrElse kieu = &H68 Then
            Dim n = d(p + 2), v(7) As Byte
            Array.Copy(d, p + 3, v, 0, n)
            If n > 0 AndAlso (v(n - 1) And &H80) <> 0 AndAlso kieu = &H26 Then For i = n To 7 : v(i) = 255 : Next
            p += 3 + n
            Return If(n = 0, Nothing, BitConverter.ToInt64(v, 0))
        End If
        Dim dai = BitConverter.ToUInt16(d, p + 1), giaTri As Byte()
        p += If(kieu = &HA5 OrElse kieu = &HAD, 3, 8)
        If dai = &HFFFF Then
            If BitConverter.ToInt64(d, p) = -1 Then p += 8 : Return Nothing
            Dim m As New MemoryStream
            p += 8
            Do
                Dim k = BitConverter.ToInt32(d, p)
                m.Write(d, p + 4, k)
                p += 4 + k
                If k = 0 Then Exit Do
            Loop
            giaTri = m.ToArray
        Else
            dai = BitConverter.ToUInt16(d, p)
            p += 2
            If dai = &HFFFF Then Return Nothing
            giaTri = d.Skip(p).Take(dai).ToArray
            p += dai
        End If
        Return If(kieu = &HA5 OrElse kieu = &HAD, giaTri, Encoding.Unicode.GetString(giaTri))
    End Function

    ' T-SQL forms that the project sends, in SQLite's form.
    Function DoiSQL(s As String) As String
        Dim o = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        ' SET options are removed here rather than applied, as SQL Server would apply them.
        s = Regex.Replace(s, "\bSet\s+\w+\s+(On|Off)\b\s*;?", "", o)
        s = Regex.Replace(s, "If\s+Object_ID\('(\w+)'\)\s+Is\s+Null\s+Begin\s+Create\s+Table\s+\w+(.*)\bEnd\s*$", "Create Table If Not Exists $1$2", o)
        s = Regex.Replace(s, "nVarchar\(Max\)", "Text", o)
        ' TOP is rewritten only when the whole batch is one Select that opens with it; SQL Server
        ' accepts TOP in other places too.
        s = Regex.Replace(s, "^(\s*Select\s+)Top\s+(\d+)\s+(.*?)[\s;]*$", "$1$3 Limit $2", o)
        Return Regex.Replace(s, "OpenRowset\(Bulk\s+N?'((?:[^']|'')*)',\s*Single_Blob\)", "(Select readfile('$1') As BulkColumn)", o)
    End Function

    Sub Chay(db As SqliteConnection, sql As String, ts As Dictionary(Of String, Object), w As BinaryWriter)
        Try
            sql = DoiSQL(sql)
            If sql.Trim = "" Then Xong(w, 0, 0, 0) : Return
            Using cmd = db.CreateCommand()
                cmd.CommandText = sql
                For Each kv In ts
                    cmd.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
                Next
                ' Only the first result set goes back, while SQL Server returns one for each
                ' statement of a batch.
                Using r = cmd.ExecuteReader()
                    If r.FieldCount = 0 Then Xong(w, &H10, 0, r.RecordsAffected) : Return
                    Dim sc = r.GetSchemaTable(), n = r.FieldCount, dong As New List(Of Object())
                    Do While r.Read()
                        Dim v(n - 1) As Object
                        r.GetValues(v)
                        dong.Add(v)
                    Loop
                    ' column kinds: I integer, B binary, S sized text (nVarchar, as nVarchar(Max) becomes Text), T text; from the values, else from the declared type
                    Dim loai(n - 1) As Char, bang As New List(Of String)
                    For i = 0 To n - 1
                        Dim v = dong.Select(Function(x) x(i)).FirstOrDefault(Function(x) Not IsDBNull(x))
                        Dim t = If(v Is Nothing, sc.Rows(i)("DataTypeName"), v.GetType.Name).ToString.ToUpper
                        loai(i) = If(t.Contains("INT"), "I"c, If(t.Contains("BLOB") OrElse t.Contains("BYTE"), "B"c, If(sc.Rows(i)("DataTypeName").ToString.ToUpper.Contains("CHAR"), "S"c, "T"c)))
                        Dim tb = sc.Rows(i)("BaseTableName").ToString
                        If tb <> "" AndAlso Not bang.Contains(tb) Then bang.Add(tb)
                    Next
                    w.Write(CByte(&H81))
                    w.Write(CShort(n))
                    For i = 0 To n - 1
                        w.Write(0)
                        w.Write(CShort(9))
                        w.Write(If(loai(i) = "I"c, New Byte() {&H26, 8}, If(loai(i) = "B"c, New Byte() {&HA5, 255, 255}, New Byte() {&HE7, If(loai(i) = "S"c, &H40, 255), If(loai(i) = "S"c, &H1F, 255), 9, 4, &HD0, 0, &H34})))
                        ChuoiB(w, r.GetName(i))
                    Next
                    ' table and column information, for SqlCommandBuilder
                    Token(w, &HA4, Sub(b)
                                       For Each tb In bang
                                           b.Write(CByte(1))
                                           b.Write(CShort(tb.Length))
                                           b.Write(Encoding.Unicode.GetBytes(tb))
                                       Next
                                   End Sub)
                    Token(w, &HA5, Sub(b)
                                       For i = 0 To n - 1
                                           Dim so = bang.IndexOf(sc.Rows(i)("BaseTableName").ToString) + 1
                                           b.Write(New Byte() {i + 1, so, If(so = 0, 4, 0) Or If(Equals(sc.Rows(i)("IsKey"), True), 8, 0)})
                                       Next
                                   End Sub)
                    For Each v In dong
                        w.Write(CByte(&HD1))
                        For i = 0 To n - 1
                            If loai(i) = "I"c Then
                                ' Integers are always sent as Long, whatever the column's declared
                                ' size, so SqlClient may see Int64 where SQL Server would give
                                ' Int32.
                                If IsDBNull(v(i)) Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(v(i)))
                            ElseIf IsDBNull(v(i)) Then
                                If loai(i) = "S"c Then w.Write(-1S) Else w.Write(-1L)
                            ElseIf loai(i) = "S"c Then
                                w.Write(CShort(v(i).ToString.Length * 2))
                                w.Write(Encoding.Unicode.GetBytes(v(i).ToString))
                            Else
                                Dim b = If(loai(i) = "B"c, CType(v(i), Byte()), Encoding.Unicode.GetBytes(v(i).ToString))
                                w.Write(CLng(b.Length))
                                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                                w.Write(0)
                            End If
                        Next
                    Next
                    Xong(w, &H10, &HC1, dong.Count)
                End Using
            End Using
        Catch ex As Exception
            Token(w, &HAA, Sub(b)
                               ' Every failure gets one fixed error number with SQLite's message,
                               ' not SQL Server's own number for that error.
                               b.Write(50000)
                               b.Write(New Byte() {1, 16})
                               b.Write(CShort(ex.Message.Length))
                               b.Write(Encoding.Unicode.GetBytes(ex.Message))
                               ChuoiB(b, "SQLite")
                               ChuoiB(b, "")
                               b.Write(0)
                           End Sub)
            Xong(w, 2, 0, 0)
        End Try
    End Sub

    Sub ChuoiB(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Token(w As BinaryWriter, ma As Byte, noiDung As Action(Of BinaryWriter))
        Dim m As New MemoryStream
        noiDung(New BinaryWriter(m))
        w.Write(ma)
        w.Write(CUShort(m.Length))
        w.Write(m.ToArray)
    End Sub

    Sub Xong(w As BinaryWriter, trangThai As Short, lenh As Short, soDong As Long)
        w.Write(CByte(&HFD))
        w.Write(trangThai)
        w.Write(lenh)
        w.Write(soDong)
    End Sub
End Module
