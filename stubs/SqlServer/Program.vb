' Stand-in for SQL Server, for development and tests only (not the real server).
' A small TDS front end on 127.0.0.1:<port> (no TLS) that hands every statement to one SQLite
' database file, enough for the client in Mono's System.Data.SqlClient.
' Usage: mono SqlServer.exe <port> <db file> [file.sql ...]   (the .sql files run once at start)
' It rewrites only the T-SQL the project uses: INT IDENTITY(1,1) PRIMARY KEY, NVARCHAR(MAX),
' IDENT_CURRENT('T'); text columns get NOCASE collation, as the server's default collation ignores case.

''' <summary>
''' Starts the stand-in: opens the SQLite file, runs the start scripts, accepts client connections.
''' </summary>
Module Program

    ''' <summary>The one SQLite connection every client session shares.</summary>
    Friend Db As SqliteConnection

    ''' <summary>Guards Db; a session holds it for the whole of an open transaction.</summary>
    Friend ReadOnly Gate As New Object

    Sub Main(ByVal args As String())
        Db = New SqliteConnection("Data Source=" & args(1))
        Db.Open()
        ' Turning off SQLite's sync to disk means a commit can be lost on a power or system
        ' failure, unlike SQL Server, whose committed transactions are durable.
        Using cmd As New SqliteCommand("PRAGMA synchronous = OFF", Db)
            cmd.ExecuteNonQuery()
        End Using
        For i As Integer = 2 To args.Length - 1
            If File.ReadAllText(args(i)).Trim() = "" Then Continue For
            Using cmd As New SqliteCommand(Rewrite(File.ReadAllText(args(i))), Db)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Rewrites the T-SQL forms the project uses into SQLite's.
    ''' </summary>
    Friend Function Rewrite(ByVal sql As String) As String
        Dim opts As RegexOptions = RegexOptions.IgnoreCase
        ' A table name with no sqlite_sequence row gives 1 here, while SQL Server's IDENT_CURRENT
        ' gives NULL for a table that does not exist.
        sql = Regex.Replace(sql, "\bIDENT_CURRENT\s*\(\s*('[^']*'|@\w+)\s*\)",
                            "COALESCE((SELECT seq FROM sqlite_sequence WHERE name = $1 COLLATE NOCASE), 1)", opts)
        sql = Regex.Replace(sql, "\bINT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY\b",
                            "INTEGER PRIMARY KEY AUTOINCREMENT", opts)
        ' SQLite's NOCASE folds only ASCII letters, so accented letters such as É and é still
        ' compare unequal, unlike SQL Server's case-insensitive collations.
        Dim noCase As String = If(Regex.IsMatch(sql, "\b(CREATE|ALTER)\s+TABLE\b", opts), " COLLATE NOCASE", "")
        sql = Regex.Replace(sql, "\bNVARCHAR\s*\(\s*MAX\s*\)", "NTEXT" & noCase, opts)
        ' SQLite keeps a value of any length in these columns, so a string longer than n is stored
        ' whole, where SQL Server raises a truncation error.
        If noCase <> "" Then sql = Regex.Replace(sql, "\bNVARCHAR\s*\(\s*\d+\s*\)", "$0" & noCase, opts)
        Return sql
    End Function

End Module

''' <summary>
''' One client connection: reads TDS messages and answers each.
''' </summary>
Class Session

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private inTransaction As Boolean

    Sub New(ByVal client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    ''' <summary>
    ''' Answers messages until the client goes away; rolls back a transaction left open.
    ''' </summary>
    Sub Run()
        Try
            Dim header(7) As Byte
            Do
                Dim message As New MemoryStream()
                If Not ReadFull(header) Then Exit Do
                Dim type As Byte = header(0)
                Dim status As Byte = header(1)
                Do
                    Dim body(header(2) * 256 + header(3) - 9) As Byte
                    If Not ReadFull(body) Then Exit Do
                    message.Write(body, 0, body.Length)
                    If (header(1) And 1) = 1 OrElse Not ReadFull(header) Then Exit Do
                Loop
                ' A reset here only rolls back an open transaction, while SQL Server also resets
                ' the rest of the session state, such as temporary tables and SET options.
                If (status And 8) = 8 Then EndTransaction("ROLLBACK")
                Send(Answer(type, message.ToArray()))
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex.ToString())
        Finally
            EndTransaction("ROLLBACK")
            client.Close()
        End Try
    End Sub

    Private Function ReadFull(ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply message (type 4) in packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send(ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim total As Integer = size + 8
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte(total >> 8), CByte(total And 255), 0, 0, CByte(packetId And 255), 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Builds the reply to one client message.
    ''' </summary>
    Private Function Answer(ByVal type As Byte, ByVal data As Byte()) As Byte()
        Select Case type
            Case &H12 ' PRELOGIN: VERSION, ENCRYPTION = not supported, MARS = off
                Return New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0}
            Case &H10 ' LOGIN7
                Return LoginReply()
            Case 6 ' attention
                ' An attention is acknowledged without cancelling anything, because each request
                ' has already run to its end before the next message is read; SQL Server stops the
                ' running request.
                Return Done(&HFD, &H20, 0)
        End Select
        Dim doneToken As Byte = If(type = 3, CByte(&HFE), CByte(&HFD))
        Try
            Dim r As New BinaryReader(New MemoryStream(data), Encoding.Unicode)
            r.BaseStream.Position = r.ReadInt32() ' skip ALL_HEADERS
            Select Case type
                Case 1 ' SQL batch
                    Dim start As Integer = CInt(r.BaseStream.Position)
                    Return RunSql(Encoding.Unicode.GetString(data, start, data.Length - start), New List(Of Object()), doneToken)
                Case 3 ' RPC
                    Return RunRpc(r)
                Case &HE ' transaction manager request
                    Select Case r.ReadUInt16()
                        Case 5
                            If Not inTransaction Then
                                ' Holding Gate for the whole transaction blocks every other
                                ' session's statements until it ends, unlike SQL Server, which
                                ' locks only what the transaction touches.
                                Monitor.Enter(Gate)
                                inTransaction = True
                                Exec("BEGIN")
                            End If
                        Case 7
                            EndTransaction("COMMIT")
                        Case 8
                            EndTransaction("ROLLBACK")
                    End Select
                    Return Done(&HFD, 0, 0)
            End Select
            Throw New NotSupportedException("message type " & type & " is not supported")
        Catch ex As Exception
            Dim message As String = ex.Message.Replace(vbLf, ": ")
            Console.Error.WriteLine(message)
            Dim ms As New MemoryStream()
            Dim w As New BinaryWriter(ms, Encoding.Unicode)
            Dim body As New MemoryStream()
            Dim b As New BinaryWriter(body, Encoding.Unicode)
            ' Every error goes out as number 50000, state 1, class 16, whatever its cause, unlike
            ' SQL Server, which sends the error's own number, so a client checking
            ' SqlException.Number cannot tell errors apart.
            b.Write(50000)
            b.Write(CByte(1))
            b.Write(CByte(16))
            b.Write(CUShort(message.Length))
            b.Write(Encoding.Unicode.GetBytes(message))
            b.Write(CByte(0))
            b.Write(CByte(0))
            b.Write(1)
            w.Write(CByte(&HAA))
            w.Write(CUShort(body.Length))
            w.Write(body.ToArray())
            w.Write(Done(doneToken, 2, 0))
            Return ms.ToArray()
        End Try
    End Function

    Private Function LoginReply() As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms, Encoding.Unicode)
        w.Write(New Byte() {&HE3, 8, 0, 7, 5})
        w.Write(Collation)
        w.Write(CByte(0))
        Dim name As Byte() = Encoding.Unicode.GetBytes("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
        w.Write(name)
        w.Write(New Byte() {15, 0, 7, &HD0})
        w.Write(Done(&HFD, 0, 0))
        Return ms.ToArray()
    End Function

    Private Shared Function Done(ByVal token As Byte, ByVal status As Integer, ByVal count As Long) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(If(status = &H11, &HC1, 0)))
        w.Write(count)
        Return ms.ToArray()
    End Function

    Private Sub Exec(ByVal sql As String)
        SyncLock Gate
            Using cmd As New SqliteCommand(sql, Db)
                cmd.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    Private Sub EndTransaction(ByVal verb As String)
        If Not inTransaction Then Return
        inTransaction = False
        Try
            Exec(verb)
        Finally
            Monitor.Exit(Gate)
        End Try
    End Sub

    ''' <summary>
    ''' Reads an sp_executesql request: statement, declarations, then the named parameters.
    ''' </summary>
    Private Function RunRpc(ByVal r As BinaryReader) As Byte()
        ' Only sp_executesql is accepted, while SQL Server runs any stored procedure.
        If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then Throw New NotSupportedException("only sp_executesql is supported")
        r.ReadUInt16() ' option flags
        Dim params As New List(Of Object())
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As New String(r.ReadChars(r.ReadByte()))
            r.ReadByte() ' status flags
            params.Add(New Object() {name, ReadValue(r)})
        End While
        Dim sql As String = CStr(params(0)(1))
        params.RemoveRange(0, Math.Min(2, params.Count))
        Return RunSql(sql, params, &HFE)
    End Function

    ''' <summary>
    ''' Reads one parameter's type info and value, as SQLite should get it.
    ''' </summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HEF ' NVARCHAR, NCHAR
                Dim maxLen As UShort = r.ReadUInt16()
                r.ReadBytes(5) ' collation
                Dim data As New MemoryStream()
                If maxLen = &HFFFF Then
                    If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        data.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                Else
                    Dim n As UShort = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    data.Write(r.ReadBytes(n), 0, n)
                End If
                Return Encoding.Unicode.GetString(data.ToArray())
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim n As Byte = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                If type = &H68 Then Return CLng(r.ReadByte())
                If type = &H6D Then Return If(n = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                If type = &H6F Then
                    Dim d As DateTime
                    If n = 4 Then
                        d = New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                    Else
                        d = New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
                    End If
                    Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                End If
                Select Case n
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte()
                r.ReadByte() ' precision
                Dim scale As Byte = r.ReadByte()
                Dim n As Byte = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude(15) As Byte
                r.Read(magnitude, 0, n - 1)
                Dim value As New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4),
                                         BitConverter.ToInt32(magnitude, 8), Not positive, scale)
                ' Decimal parameters reach SQLite as Double, so digits beyond about 15 significant
                ' places are lost, unlike SQL Server's exact decimal.
                Return CDbl(value)
        End Select
        Throw New NotSupportedException("parameter type 0x" & type.ToString("X2") & " is not supported")
    End Function

    ''' <summary>
    ''' Runs statements on the SQLite file; answers each result set, then the rows changed.
    ''' </summary>
    Private Function RunSql(ByVal sql As String, ByVal params As List(Of Object()), ByVal doneToken As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms, Encoding.Unicode)
        Dim sets As Integer = 0
        Dim affected As Integer
        SyncLock Gate
            Using cmd As New SqliteCommand(Rewrite(sql), Db)
                For Each p As Object() In params
                    cmd.Parameters.AddWithValue(CStr(p(0)), p(1))
                Next
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then
                            Dim rows As Integer = WriteResultSet(w, rd)
                            w.Write(Done(If(doneToken = &HFE, CByte(&HFF), doneToken), &H11, rows))
                            sets += 1
                        End If
                    Loop While rd.NextResult()
                    affected = rd.RecordsAffected
                End Using
            End Using
        End SyncLock
        If sets = 0 OrElse affected > 0 Then
            w.Write(Done(doneToken, &H10, Math.Max(affected, 0)))
        Else
            w.Write(Done(doneToken, 0, 0))
        End If
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Writes COLMETADATA and the ROW tokens of the reader's current result set; returns the row count.
    ''' </summary>
    Private Function WriteResultSet(ByVal w As BinaryWriter, ByVal rd As SqliteDataReader) As Integer
        Dim count As Integer = rd.FieldCount
        Dim declared(count - 1) As String
        For i As Integer = 0 To count - 1
            declared(i) = rd.GetDataTypeName(i)
        Next
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim values(count - 1) As Object
            For i As Integer = 0 To count - 1
                Try
                    values(i) = rd.GetValue(i)
                Catch ex As OverflowException ' a big number in an INT column
                    values(i) = rd.GetInt64(i)
                End Try
            Next
            rows.Add(values)
        End While
        Dim kinds(count - 1) As String
        w.Write(CByte(&H81))
        w.Write(CUShort(count))
        For i As Integer = 0 To count - 1
            kinds(i) = ColumnKind(declared(i), rows, i)
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            Select Case kinds(i)
                Case "INT" : w.Write(New Byte() {&H26, 4})
                Case "BIGINT" : w.Write(New Byte() {&H26, 8})
                Case "FLOAT" : w.Write(New Byte() {&H6D, 8})
                Case "DATETIME" : w.Write(New Byte() {&H6F, 8})
                Case "BIT" : w.Write(New Byte() {&H68, 1})
                Case "NVARCHAR" : w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Collation)
                Case "NVARCHAR(MAX)" : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
                Case Else ' DECIMAL(p,s)
                    Dim m As Match = Regex.Match(kinds(i), "(\d+),(\d+)")
                    w.Write(New Byte() {&H6A, 17, CByte(m.Groups(1).Value), CByte(m.Groups(2).Value)})
            End Select
            w.Write(CByte(rd.GetName(i).Length))
            w.Write(Encoding.Unicode.GetBytes(rd.GetName(i)))
        Next
        For Each values As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To count - 1
                WriteValue(w, kinds(i), values(i))
            Next
        Next
        Return rows.Count
    End Function

    ''' <summary>
    ''' The SQL Server type of a column: from its declared type, else (an expression) from its values.
    ''' </summary>
    Private Function ColumnKind(ByVal declared As String, ByVal rows As List(Of Object()), ByVal i As Integer) As String
        Dim t As String = declared.ToUpperInvariant()
        Dim kind As String = "INT"
        If t.Contains("INT") Then
            kind = "INT"
        ElseIf t.Contains("CHAR") OrElse t.Contains("TEXT") Then
            kind = If(t.Contains("TEXT"), "NVARCHAR(MAX)", "NVARCHAR")
        ElseIf t.Contains("DATE") OrElse t.Contains("TIME") Then
            kind = "DATETIME"
        ElseIf t.StartsWith("BIT") OrElse t.StartsWith("BOOL") Then
            kind = "BIT"
        ElseIf t.StartsWith("DEC") OrElse t.StartsWith("NUM") OrElse t.Contains("MONEY") Then
            Dim m As Match = Regex.Match(t, "\((\d+)\s*,\s*(\d+)\)")
            kind = If(m.Success, "DECIMAL(" & m.Groups(1).Value & "," & m.Groups(2).Value & ")", "DECIMAL(18,2)")
        ElseIf t <> "" Then
            kind = "FLOAT"
        Else
            For Each values As Object() In rows
                If TypeOf values(i) Is String Then kind = "NVARCHAR" : Exit For
                If TypeOf values(i) Is Double Then kind = "FLOAT"
            Next
        End If
        For Each values As Object() In rows
            Dim v As Object = values(i)
            If kind = "INT" AndAlso Not IsDBNull(v) AndAlso Math.Abs(Convert.ToInt64(v)) > Integer.MaxValue Then kind = "BIGINT"
            If kind = "NVARCHAR" AndAlso TypeOf v Is String AndAlso CStr(v).Length > 4000 Then kind = "NVARCHAR(MAX)"
        Next
        Return kind
    End Function

    Private Sub WriteValue(ByVal w As BinaryWriter, ByVal kind As String, ByVal v As Object)
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        If v Is Nothing OrElse IsDBNull(v) Then
            If kind = "NVARCHAR" Then
                w.Write(UShort.MaxValue)
            ElseIf kind = "NVARCHAR(MAX)" Then
                w.Write(ULong.MaxValue)
            Else
                w.Write(CByte(0))
            End If
            Return
        End If
        Select Case kind
            Case "INT"
                w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
            Case "BIGINT"
                w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
            Case "FLOAT"
                w.Write(CByte(8)) : w.Write(Convert.ToDouble(v, inv))
            Case "BIT"
                w.Write(CByte(1)) : w.Write(CByte(If(Convert.ToBoolean(v), 1, 0)))
            Case "DATETIME"
                Dim d As DateTime = If(TypeOf v Is DateTime, CType(v, DateTime), DateTime.Parse(CStr(v), inv))
                Dim days As Integer = (d.Date - New DateTime(1900, 1, 1)).Days
                Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
            Case "NVARCHAR", "NVARCHAR(MAX)"
                Dim data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, inv))
                If kind = "NVARCHAR" Then
                    w.Write(CUShort(data.Length))
                Else
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then w.Write(data.Length)
                End If
                w.Write(data)
                If kind <> "NVARCHAR" Then w.Write(0)
            Case Else ' DECIMAL(p,s): sign, then the value times 10^scale as a 16-byte integer
                Dim scale As Integer = CInt(Regex.Match(kind, ",(\d+)").Groups(1).Value)
                Dim d As Decimal = Decimal.Round(Convert.ToDecimal(v, inv), scale)
                Dim magnitude As Decimal = Math.Abs(d)
                For k As Integer = 1 To scale
                    magnitude *= 10D
                Next
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(magnitude))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
        End Select
    End Sub

End Class
