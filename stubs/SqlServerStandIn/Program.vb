' Stands in for Microsoft SQL Server, which can't be had here: it speaks as much TDS 7.4 as
' System.Data.SqlClient sends for IngresoCheque's calls, on 127.0.0.1 only, and hands every
' statement on to an in-memory SQLite database with foreign keys on.
' Usage: SqlServerStandIn PORT [FILE.sql ...]   (the files run at start: schema, then rows)
Module SqlServerStandIn
    Const Cs = "Data Source=standin;Mode=Memory;Cache=Shared;Foreign Keys=True"
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ReadOnly Inv As IFormatProvider = Globalization.CultureInfo.InvariantCulture

    Sub Main(args As String())
        Dim keep As New SqliteConnection(Cs)
        keep.Open()
        For Each f In args.Skip(1)
            Exec(keep, File.ReadAllText(f))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Try
            Using s = client.GetStream(), db As New SqliteConnection(Cs)
                db.Open()
                Dim tx As Long
                Do
                    Dim q As New MemoryStream, h(7) As Byte
                    Do ' a message: packets up to the end-of-message bit; bit 8 resets a pooled connection
                        s.ReadExactly(h, 0, 8)
                        If (h(1) And 8) <> 0 Then Rollback(db)
                        Dim b(h(2) * 256 + h(3) - 9) As Byte
                        s.ReadExactly(b, 0, b.Length)
                        q.Write(b, 0, b.Length)
                    Loop Until (h(1) And 1) = 1
                    Dim m = q.ToArray(), o As New MemoryStream, w As New BinaryWriter(o)
                    Dim p = If(h(0) = 1 OrElse h(0) = 3 OrElse h(0) = 14, BitConverter.ToInt32(m, 0), 0) ' ALL_HEADERS
                    Select Case h(0)
                        Case &H12 ' PRELOGIN: version, encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: collation, LOGINACK for TDS 7.4
                            Env(w, 7, Collation, {})
                            w.Write(CByte(&HAD)) : w.Write(CShort(42)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
                            BVar(w, "SqlServerStandIn") : w.Write(New Byte() {16, 0, 0, 0})
                            Done(w, &HFD, 0, 0)
                        Case 1 ' SQL batch
                            Run(db, Encoding.Unicode.GetString(m, p, m.Length - p), New List(Of SqliteParameter), w, False)
                        Case 3 ' RPC sp_executesql by number: statement, declarations, then the parameters
                            p += 6
                            Dim pars As New List(Of SqliteParameter)
                            While p < m.Length
                                Dim name = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
                                p += m(p) * 2 + 1
                                pars.Add(New SqliteParameter(name, Value(m, p)))
                            End While
                            Run(db, pars(0).Value, pars.Skip(2).ToList(), w, True)
                        Case 14 ' transaction manager: begin 5, commit 7, rollback 8
                            Try
                                Select Case m(p)
                                    Case 5 : Exec(db, "BEGIN") : tx += 1 : Env(w, 8, BitConverter.GetBytes(tx), {})
                                    Case 7 : Exec(db, "COMMIT") : Env(w, 9, {}, BitConverter.GetBytes(tx))
                                    Case 8 : Rollback(db) : Env(w, 10, {}, BitConverter.GetBytes(tx))
                                End Select
                                Done(w, &HFD, 0, 0)
                            Catch ex As Exception
                                Fail(w, ex) : Done(w, &HFD, 2, 0)
                            End Try
                    End Select
                    Send(s, o.ToArray())
                Loop
            End Using
        Catch ex As Exception
            If TypeOf ex IsNot EndOfStreamException Then Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ' Reads one RPC parameter's status, type and value; p is left on the next parameter.
    Function Value(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p + 1)
        p += 2
        Select Case t
            Case &H26 ' INTN
                Dim l = m(p + 1)
                p += 2 + l
                Return If(l = 0, DBNull.Value, If(l = 8, BitConverter.ToInt64(m, p - 8), CLng(BitConverter.ToInt32(m, p - 4))))
            Case &H6C, &H6A ' NUMERICN, DECIMALN: precision, scale, sign, little-endian magnitude
                Dim l = m(p + 3), b(15) As Byte
                p += 4 + l
                If l = 0 Then Return DBNull.Value
                Array.Copy(m, p - l + 1, b, 0, l - 1)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), m(p - l) = 0, m(p - l - 2))
            Case &HE7 ' NVARCHAR: max length, collation, byte length
                Dim l = BitConverter.ToUInt16(m, p + 7)
                p += 9
                If l = &HFFFF Then Return DBNull.Value
                p += l
                Return Encoding.Unicode.GetString(m, p - l, l)
        End Select
        Throw New NotSupportedException("parameter type " & t)
    End Function

    Function Translate(sql As String) As String
        ' Only three T-SQL forms are rewritten for SQLite: a plus next to a string literal becomes
        ' ||, GETDATE() becomes local now, and CONVERT(VARCHAR(10), column, 103) becomes
        ' day/month/year through strftime, falling back to the value's first ten characters when
        ' strftime gives null; any other T-SQL reaches SQLite as it stands, where SQL Server would
        ' run it natively.
        sql = Regex.Replace(sql, "'\s*\+|\+\s*'", Function(x) x.Value.Replace("+", "||"))
        sql = Regex.Replace(sql, "GETDATE\(\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "CONVERT\(VARCHAR\(10\),\s*([\w.]+),\s*103\)", "COALESCE(strftime('%d/%m/%Y',$1),substr($1,1,10))", RegexOptions.IgnoreCase)
    End Function

    ' Runs a request and writes its result sets and row counts; an error goes back as an ERROR token.
    Sub Run(db As SqliteConnection, sql As String, pars As List(Of SqliteParameter), w As BinaryWriter, rpc As Boolean)
        Dim st As Short = 0, token As Byte = If(rpc, &HFF, &HFD)
        Try
            Using c = db.CreateCommand()
                c.CommandText = Translate(sql)
                c.Parameters.AddRange(pars)
                Using r = c.ExecuteReader()
                    Do While r.FieldCount > 0
                        Done(w, token, &H11, Rows(r, w), &HC1)
                        If Not r.NextResult() Then Exit Do
                    Loop
                    If r.RecordsAffected >= 0 Then Done(w, token, &H11, r.RecordsAffected)
                End Using
            End Using
        Catch ex As Exception
            Fail(w, ex) : st = 2
        End Try
        If rpc Then w.Write(CByte(&H79)) : w.Write(0) : Done(w, &HFE, st, 0) Else Done(w, &HFD, st, 0)
    End Sub

    ' COLMETADATA and a ROW per row, typed from the declared column type, else from the values.
    Function Rows(r As SqliteDataReader, w As BinaryWriter) As Integer
        Dim n = r.FieldCount, kinds(n - 1) As Char, scales(n - 1) As Byte, rs As New List(Of Object())
        For i = 0 To n - 1
            Dim dt = r.GetDataTypeName(i).ToUpperInvariant()
            kinds(i) = If(dt.Contains("INT"), "I"c, If(dt.Contains("DEC") OrElse dt.Contains("NUM"), "D"c, If(dt.Contains("CHAR") OrElse dt.Contains("TEXT"), "S"c, " "c)))
        Next
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            rs.Add(v)
        End While
        w.Write(CByte(&H81)) : w.Write(CShort(n))
        For i = 0 To n - 1
            Dim col = i, vs = rs.Select(Function(x) x(col)).Where(Function(x) Not IsDBNull(x)).ToList()
            If kinds(i) = " "c Then kinds(i) = If(vs.Count > 0 AndAlso TypeOf vs(0) Is Long, "I"c, If(vs.Count > 0 AndAlso TypeOf vs(0) Is Double, "F"c, "S"c))
            w.Write(0) : w.Write(CShort(1))
            Select Case kinds(i)
                Case "I"c : w.Write(New Byte() {&H26, 8})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "D"c
                    ' Decimal columns always go out as precision 38, with the scale set to the
                    ' largest scale found among the returned values; SQL Server sends the column's
                    ' declared precision and scale instead.
                    scales(i) = vs.Select(Function(x) CByte((Decimal.GetBits(Dec(x))(3) >> 16) And 255)).DefaultIfEmpty().Max()
                    w.Write(New Byte() {&H6C, 17, 38, scales(i)})
                ' Every string column is described as NVARCHAR with an 8000-byte maximum and the
                ' one fixed collation, whatever length was declared, unlike SQL Server, which
                ' reports the declared type and length.
                Case Else : w.Write(CByte(&HE7)) : w.Write(CShort(8000)) : w.Write(Collation)
            End Select
            BVar(w, r.GetName(i))
        Next
        For Each v In rs
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim x = v(i)
                If IsDBNull(x) Then
                    If kinds(i) = "S"c Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(i)
                    Case "I"c : w.Write(CByte(8)) : w.Write(Convert.ToInt64(x, Inv))
                    Case "F"c : w.Write(CByte(8)) : w.Write(Convert.ToDouble(x, Inv))
                    Case "D"c
                        Dim d = Dec(x), b = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ scales(i))))
                        w.Write(New Byte() {17, If(d < 0, 0, 1)}) : w.Write(b(0)) : w.Write(b(1)) : w.Write(b(2)) : w.Write(0)
                    Case Else
                        Dim t = Encoding.Unicode.GetBytes(Convert.ToString(x, Inv))
                        w.Write(CShort(t.Length)) : w.Write(t)
                End Select
            Next
        Next
        Return rs.Count
    End Function

    Function Dec(x As Object) As Decimal
        Return Convert.ToDecimal(x, Inv)
    End Function

    Sub Exec(db As SqliteConnection, sql As String)
        Using c = db.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    Sub Rollback(db As SqliteConnection)
        If SQLitePCL.raw.sqlite3_get_autocommit(db.Handle) = 0 Then Exec(db, "ROLLBACK")
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As Short, count As Long, Optional cmd As Short = 0)
        w.Write(token) : w.Write(status) : w.Write(cmd) : w.Write(count)
    End Sub

    Sub Env(w As BinaryWriter, type As Byte, nv As Byte(), ov As Byte())
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + nv.Length + ov.Length)) : w.Write(type)
        w.Write(CByte(nv.Length)) : w.Write(nv) : w.Write(CByte(ov.Length)) : w.Write(ov)
    End Sub

    Sub Fail(w As BinaryWriter, ex As Exception)
        Dim t = Encoding.Unicode.GetBytes(ex.Message)
        ' Every error goes back as number 50000, state 1, class 16, with the SQLite exception's
        ' text and empty server and procedure names; SQL Server sends the real error number and
        ' severity.
        w.Write(CByte(&HAA)) : w.Write(CShort(14 + t.Length)) : w.Write(50000) : w.Write(New Byte() {1, 16})
        w.Write(CShort(ex.Message.Length)) : w.Write(t) : w.Write(CShort(0)) : w.Write(0)
    End Sub

    Sub BVar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Send(s As Stream, data As Byte())
        Dim o = 0, id As Byte = 1
        Do
            Dim n = Math.Min(4088, data.Length - o)
            s.Write(New Byte() {4, If(o + n = data.Length, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0}, 0, 8)
            s.Write(data, o, n)
            o += n : id = CByte((id + 1) And 255)
        Loop While o < data.Length
    End Sub
End Module
