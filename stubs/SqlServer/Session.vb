' One client connection of the SQL Server stand-in: reads TDS messages, runs them and writes the
' token stream back (MS-TDS 7.4).
Public Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private database As String = "master"
    Private trnConnection As SqliteConnection
    Private trn As SqliteTransaction
    Private Const PacketSize As Integer = 4096
    ' Server collation: Latin1_General, case-insensitive (LCID 0x0409, code page 1252).
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ''' <summary>A column of a result set: its name and SQL Server type.</summary>
    Private Class Column
        Public Name As String
        Public Type As String   ' int, bigint, decimal, char, varchar, nvarchar, datetime, float
        Public Length As Integer
        Public Precision As Integer
        Public Scale As Integer
    End Class

    ''' <summary>What one statement gives back: a result set, or a count of rows.</summary>
    Private Class Result
        Public Columns As List(Of Column)
        Public Rows As New List(Of Object())
        Public Count As Integer = -1
    End Class

    Public Sub New(client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim status As Byte
                Dim type As Byte
                Dim message = ReadMessage(type, status)
                If message Is Nothing Then Exit Do
                ' A pooled connection that is handed out again is reset: its transaction ends.
                If (status And &H8) <> 0 Then EndTransaction(False)
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : If Not Login(message) Then Exit Do
                    Case &H1 : Batch(message)
                    Case &H3 : Rpc(message)
                    Case &HE : TransactionRequest(message)
                    Case &H6 : Send(Done(&HFD, &H20, 0))
                End Select
            Loop
        Catch ex As Exception
            ' A broken or unreadable request ends this connection only.
        Finally
            EndTransaction(False)
            client.Close()
        End Try
    End Sub

    ' ---- Packets ---------------------------------------------------------------------------

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadExact(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            status = status Or header(1)
            Dim body = ReadExact(header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExact(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a tabular response, split into packets.</summary>
    Private Sub Send(data As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim header As Byte() = {&H4, If(last, CByte(1), CByte(0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    ' ---- Pre-login and login ---------------------------------------------------------------

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT (instance matches), MARS (off), terminator.
        Dim options As Byte()() = {New Byte() {16, 0, &HF, &HA0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim w As New MemoryStream
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            w.Write({tokens(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        w.WriteByte(&HFF)
        For Each o In options
            w.Write(o, 0, o.Length)
        Next
        Send(w.ToArray())
    End Sub

    ''' <summary>
    ''' Only the database name is read from LOGIN7, and any user name and password are accepted in
    ''' this stub, unlike SQL Server, which authenticates the login before it answers.
    ''' </summary>
    Private Function Login(message As Byte()) As Boolean
        ' LOGIN7: the database name is at ibDatabase/cchDatabase (offset 68).
        Dim ib = BitConverter.ToUInt16(message, 68)
        Dim cch = BitConverter.ToUInt16(message, 70)
        Dim name = Encoding.Unicode.GetString(message, ib, cch * 2)
        If name <> "" Then database = name
        If DatabaseFile(database) Is Nothing Then
            Dim w = New BinaryWriter(New MemoryStream)
            ErrorToken(w, 4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            ' The failure always names the user 'sa', whatever login was sent, while SQL Server
            ' names the login that actually failed.
            ErrorToken(w, 18456, 14, "Login failed for user 'sa'.")
            w.Write(Done(&HFD, &H2, 0))
            Send(Bytes(w))
            Return False
        End If

        Dim r = New BinaryWriter(New MemoryStream)
        EnvChange(r, 1, BVarchar(database), BVarchar("master"))
        EnvChange(r, 7, BVarbyte(Collation), BVarbyte({}))
        ' LOGINACK: interface T-SQL, TDS 7.4, program name and version 16.0.
        Dim ack = New BinaryWriter(New MemoryStream)
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, &H4})
        ack.Write(BVarchar("Microsoft SQL Server"))
        ack.Write(New Byte() {16, 0, &HF, &HA0})
        Dim ackBytes = Bytes(ack)
        r.Write(CByte(&HAD))
        r.Write(CUShort(ackBytes.Length))
        r.Write(ackBytes)
        EnvChange(r, 4, BVarchar(PacketSize.ToString()), BVarchar(PacketSize.ToString()))
        r.Write(Done(&HFD, 0, 0))
        Send(Bytes(r))
        Return True
    End Function

    ' ---- Requests --------------------------------------------------------------------------

    ''' <summary>Where a request starts after its ALL_HEADERS.</summary>
    Private Shared Function SkipHeaders(message As Byte()) As Integer
        Return CInt(BitConverter.ToUInt32(message, 0))
    End Function

    Private Sub Batch(message As Byte())
        Dim start = SkipHeaders(message)
        Dim sql = Encoding.Unicode.GetString(message, start, message.Length - start)
        Respond(sql, New Dictionary(Of String, Object), False)
    End Sub

    ''' <summary>
    ''' Every RPC is run as sp_executesql, whatever procedure name or id it carries. The first
    ''' parameter is taken as the statement and the second is skipped, whereas SQL Server runs the
    ''' procedure that was named.
    ''' </summary>
    Private Sub Rpc(message As Byte())
        Dim pos = SkipHeaders(message)
        Dim nameLength = BitConverter.ToUInt16(message, pos) : pos += 2
        If nameLength = &HFFFF Then
            pos += 2    ' procedure id: 10 is sp_executesql
        Else
            pos += nameLength * 2
        End If
        pos += 2    ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While pos < message.Length
            Dim paramName = Encoding.Unicode.GetString(message, pos + 1, message(pos) * 2)
            pos += 1 + message(pos) * 2 + 1     ' name, status flags
            values.Add(New KeyValuePair(Of String, Object)(paramName, ReadValue(message, pos)))
        End While
        ' sp_executesql: the statement, the parameter declarations, then the parameters.
        Dim parameters As New Dictionary(Of String, Object)
        For Each v In values.Skip(2)
            parameters(v.Key) = v.Value
        Next
        Respond(CStr(values(0).Value), parameters, True)
    End Sub

    ''' <summary>Reads an RPC parameter's TYPE_INFO and value (the types SqlClient sends for
    ''' strings, integers and chars).</summary>
    Private Shared Function ReadValue(m As Byte(), ByRef pos As Integer) As Object
        Dim type = m(pos) : pos += 1
        Select Case type
            Case &H26   ' INTN
                pos += 1
                Dim length = m(pos) : pos += 1
                pos += length
                Select Case length
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(m(pos - 1))
                    Case 2 : Return CLng(BitConverter.ToInt16(m, pos - 2))
                    Case 4 : Return CLng(BitConverter.ToInt32(m, pos - 4))
                    Case Else : Return BitConverter.ToInt64(m, pos - 8)
                End Select
            Case &HE7, &HEF, &HA7, &HAF   ' NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                pos += 2 + 5    ' max length, collation
                Dim length = BitConverter.ToUInt16(m, pos) : pos += 2
                If length = &HFFFF Then Return DBNull.Value
                pos += length
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(m, pos - length, length)
                Return Encoding.Latin1.GetString(m, pos - length, length)
            Case Else
                ' Any other parameter type ends the request with error 8016 here, whereas SQL
                ' Server accepts all of its data types as RPC parameters.
                Throw New SqlError(8016, "The incoming RPC parameter type 0x" & Hex(type) & " is not supported.")
        End Select
    End Function

    Private Sub TransactionRequest(message As Byte())
        Dim pos = SkipHeaders(message)
        Dim request = BitConverter.ToUInt16(message, pos)
        Dim w = New BinaryWriter(New MemoryStream)
        Dim descriptor = BitConverter.GetBytes(CLng(client.GetHashCode()))
        ' Only begin, commit and rollback have an effect here. Begin ignores the isolation level
        ' and transaction name that follow the request type. Other transaction manager requests,
        ' such as savepoints, get a bare DONE, unlike SQL Server, which carries them out.
        Select Case request
            Case 5  ' TM_BEGIN_XACT
                trnConnection = Open(database)
                trn = trnConnection.BeginTransaction()
                EnvChange(w, 8, BVarbyte(descriptor), BVarbyte({}))
            Case 7, 8   ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                EndTransaction(request = 7)
                EnvChange(w, CByte(If(request = 7, 9, 10)), BVarbyte({}), BVarbyte(descriptor))
        End Select
        w.Write(Done(&HFD, 0, 0))
        Send(Bytes(w))
    End Sub

    Private Sub EndTransaction(commit As Boolean)
        If trn Is Nothing Then Exit Sub
        If commit Then trn.Commit() Else trn.Rollback()
        trnConnection.Dispose()
        trn = Nothing
        trnConnection = Nothing
    End Sub

    ' ---- Statements ------------------------------------------------------------------------

    ''' <summary>Runs a request and sends its results, or its error.</summary>
    Private Sub Respond(sql As String, parameters As Dictionary(Of String, Object), isRpc As Boolean)
        Dim w = New BinaryWriter(New MemoryStream)
        Try
            Dim result = Execute(sql, parameters)
            If result IsNot Nothing Then
                WriteResult(w, result)
                ' Within an RPC the statement ends with DONEINPROC, and more follows.
                Dim count = If(result.Columns IsNot Nothing, result.Rows.Count, result.Count)
                w.Write(Done(If(isRpc, CByte(&HFF), CByte(&HFD)), CUShort(If(isRpc, 1, 0) Or If(count >= 0, &H10, 0)), Math.Max(count, 0)))
            End If
            If isRpc Then
                w.Write(CByte(&H79)) : w.Write(0)  ' RETURNSTATUS 0
                w.Write(Done(&HFE, 0, 0))
            ElseIf result Is Nothing Then
                w.Write(Done(&HFD, 0, 0))
            End If
        Catch ex As Exception
            w = New BinaryWriter(New MemoryStream)
            ' Every failure goes out with severity 16, and any exception other than SqlError gets
            ' number 50000. SQL Server sends each error with its own number and severity.
            ErrorToken(w, If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000), 16, ex.Message)
            w.Write(Done(If(isRpc, CByte(&HFE), CByte(&HFD)), &H2, 0))
        End Try
        Send(Bytes(w))
    End Sub

    Private Shared Function Bracketed(sql As String, pattern As String) As String
        Return Regex.Match(sql, pattern & "\s*\[((?:[^\]]|\]\])+)\]", RegexOptions.IgnoreCase).Groups(1).Value.Replace("]]", "]")
    End Function

    ''' <summary>Runs one request; Nothing when it gives nothing back.</summary>
    Private Function Execute(sql As String, parameters As Dictionary(Of String, Object)) As Result
        ' CREATE DATABASE … FOR ATTACH: the files stay where they are.
        If Regex.IsMatch(sql, "\bFOR\s+ATTACH\b", RegexOptions.IgnoreCase) Then
            Dim files = Regex.Matches(sql, "FILENAME\s*=\s*'((?:[^']|'')*)'", RegexOptions.IgnoreCase).Select(Function(f) f.Groups(1).Value.Replace("''", "'").Replace("\", "/")).ToList()
            ' Only the first two FILENAME entries are used, taken as the data file and the log
            ' file, while SQL Server attaches every file listed.
            Attach(Bracketed(sql, "CREATE\s+DATABASE"), files(0), files(1))
            Return Nothing
        End If
        ' IF EXISTS (… sys.databases …) BEGIN … sp_detach_db / DROP DATABASE … SELECT 1 END ELSE SELECT 0
        Dim detach = Regex.IsMatch(sql, "\bsp_detach_db\b", RegexOptions.IgnoreCase)
        ' The batch's IF and ELSE are not evaluated. Any batch naming sp_detach_db or DROP
        ' DATABASE yields one int column holding 1 or 0, while SQL Server would run the whole
        ' batch as written.
        If detach OrElse Regex.IsMatch(sql, "\bDROP\s+DATABASE\b", RegexOptions.IgnoreCase) Then
            Dim name = If(parameters.Count > 0, CStr(parameters.Values.First()), Bracketed(sql, "DROP\s+DATABASE"))
            Dim done As New Result With {.Columns = New List(Of Column) From {New Column With {.Name = "", .Type = "int", .Length = 4}}}
            done.Rows.Add({If(Remove(name, Not detach), 1, 0)})
            Return done
        End If

        ' Everything else runs on the database's SQLite file: the catalog for master.dbo.…,
        ' else the session's database. FillSchema's SET FMTONLY ON asks for the columns alone.
        Dim target = If(Regex.IsMatch(sql, "\bmaster\.dbo\.", RegexOptions.IgnoreCase), "master", database)
        Dim fmtOnly = Regex.IsMatch(sql, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\b(master\.)?dbo\.", "", RegexOptions.IgnoreCase)
        If sql.Trim() = "" Then Return Nothing

        ' Apart from the removals above, the text reaches SQLite unchanged, so T-SQL that SQLite
        ' does not accept fails with error 50000 instead of running as it would on SQL Server.
        Dim con = If(trn IsNot Nothing, trnConnection, Open(target))
        Try
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                cmd.Transaction = trn
                For Each p In parameters
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using reader = cmd.ExecuteReader()
                    Dim result As New Result
                    If reader.FieldCount = 0 Then
                        result.Count = reader.RecordsAffected
                        Return result
                    End If
                    Dim hasRow = reader.Read()
                    Dim schema = reader.GetSchemaTable()
                    result.Columns = Enumerable.Range(0, reader.FieldCount).Select(Function(i) ColumnOf(cmd, reader, schema.Rows(i), i)).ToList()
                    While hasRow AndAlso Not fmtOnly
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        result.Rows.Add(values)
                        hasRow = reader.Read()
                    End While
                    Return result
                End Using
            End Using
        Catch ex As SqliteException
            Throw New SqlError(50000, ex.Message)
        Finally
            If trn Is Nothing Then con.Dispose()
        End Try
    End Function

    Private Function Open(name As String) As SqliteConnection
        Dim file = DatabaseFile(name)
        If file Is Nothing Then Throw New SqlError(911, "Database '" & name & "' does not exist.")
        Dim con As New SqliteConnection("Data Source=" & file & ";Pooling=False")
        con.Open()
        Return con
    End Function

    ''' <summary>The SQL Server type of a column from its declared type in its table (with its
    ''' size, which the reader leaves off), or for an expression from the value SQLite gives.</summary>
    Private Shared Function ColumnOf(cmd As SqliteCommand, reader As SqliteDataReader, schema As Data.DataRow, i As Integer) As Column
        ' A declared type that is not matched below, such as bit or money, is reported as int,
        ' while SQL Server reports the column's real type.
        Dim c As New Column With {.Name = reader.GetName(i), .Type = "int", .Length = 4}
        Dim declared = ""
        Try
            declared = reader.GetDataTypeName(i)
        Catch ex As InvalidOperationException
        End Try
        If Not IsDBNull(schema("BaseTableName")) Then
            Using info = cmd.Connection.CreateCommand()
                info.Transaction = cmd.Transaction
                info.CommandText = "SELECT type FROM pragma_table_info(@t) WHERE name = @c"
                info.Parameters.AddWithValue("@t", schema("BaseTableName"))
                info.Parameters.AddWithValue("@c", schema("BaseColumnName"))
                declared = If(CStr(info.ExecuteScalar()), declared)
            End Using
        End If
        declared = declared.ToLowerInvariant()
        Dim m = Regex.Match(declared, "^(\w+)\s*(?:\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim size = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
        Select Case m.Groups(1).Value
            Case "bigint" : c.Length = 8 : c.Type = "bigint"
            Case "decimal", "numeric"
                c.Type = "decimal" : c.Precision = If(size > 0, size, 18) : c.Scale = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
            Case "char", "varchar" : c.Type = m.Groups(1).Value : c.Length = Math.Max(size, 1)
            ' These columns all come out as nvarchar(4000) whatever their declared size, unlike
            ' SQL Server, which reports the declared length.
            Case "nvarchar", "nchar", "text" : c.Type = "nvarchar" : c.Length = 4000
            Case "datetime", "date" : c.Type = "datetime"
            Case "real", "float" : c.Type = "float"
        End Select
        Return c
    End Function

    ' ---- Tokens ----------------------------------------------------------------------------

    Private Sub WriteResult(w As BinaryWriter, r As Result)
        If r.Columns Is Nothing Then Exit Sub
        w.Write(CByte(&H81))    ' COLMETADATA
        w.Write(CUShort(r.Columns.Count))
        For Each c In r.Columns
            w.Write(0)                  ' user type
            ' Every column is flagged nullable here, even one declared NOT NULL, unlike SQL
            ' Server.
            w.Write(CUShort(&H9))       ' nullable, updatability unknown
            Select Case c.Type
                Case "int", "bigint" : w.Write(CByte(&H26)) : w.Write(CByte(c.Length))
                Case "decimal" : w.Write(CByte(&H6A)) : w.Write(CByte(17)) : w.Write(CByte(c.Precision)) : w.Write(CByte(c.Scale))
                Case "char", "varchar", "nvarchar"
                    w.Write(CByte(If(c.Type = "char", &HAF, If(c.Type = "varchar", &HA7, &HE7))))
                    w.Write(CUShort(If(c.Type = "nvarchar", c.Length * 2, c.Length)))
                    w.Write(Collation)
                Case "datetime" : w.Write(CByte(&H6F)) : w.Write(CByte(8))
                Case "float" : w.Write(CByte(&H6D)) : w.Write(CByte(8))
            End Select
            w.Write(BVarchar(c.Name))
        Next
        For Each row In r.Rows
            w.Write(CByte(&HD1))    ' ROW
            For i = 0 To r.Columns.Count - 1
                WriteValue(w, r.Columns(i), row(i))
            Next
        Next
    End Sub

    Private Shared Sub WriteValue(w As BinaryWriter, c As Column, v As Object)
        Dim isNull = v Is Nothing OrElse IsDBNull(v)
        Select Case c.Type
            Case "char", "varchar", "nvarchar"
                If isNull Then w.Write(CUShort(&HFFFF)) : Exit Sub
                Dim s = CStr(v)
                If c.Type = "char" Then s = s.PadRight(c.Length)
                Dim data = If(c.Type = "nvarchar", Encoding.Unicode.GetBytes(s), Encoding.Latin1.GetBytes(s))
                w.Write(CUShort(data.Length)) : w.Write(data)
                Exit Sub
        End Select
        If isNull Then w.Write(CByte(0)) : Exit Sub
        Select Case c.Type
            Case "int" : w.Write(CByte(4)) : w.Write(CInt(v))
            Case "bigint" : w.Write(CByte(8)) : w.Write(CLng(v))
            Case "float" : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case "decimal"
                Dim d = Decimal.Round(Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture), c.Scale)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale))))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case "datetime"
                Dim t = If(TypeOf v Is String, Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture), Convert.ToDateTime(v))
                w.Write(CByte(8))
                w.Write(CInt((t.Date - New Date(1900, 1, 1)).TotalDays))
                w.Write(CUInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub

    Private Shared Function Done(token As Byte, status As UShort, count As Long) As Byte()
        Dim w = New BinaryWriter(New MemoryStream)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
        Return Bytes(w)
    End Function

    Private Shared Sub ErrorToken(w As BinaryWriter, number As Integer, severity As Byte, message As String)
        Dim e = New BinaryWriter(New MemoryStream)
        e.Write(number) : e.Write(CByte(1)) : e.Write(severity)
        e.Write(CUShort(message.Length)) : e.Write(Encoding.Unicode.GetBytes(message))
        e.Write(BVarchar("SQLEXPRESS")) : e.Write(BVarchar("")) : e.Write(1)
        Dim data = Bytes(e)
        w.Write(CByte(&HAA)) : w.Write(CUShort(data.Length)) : w.Write(data)
    End Sub

    ''' <summary>ENVCHANGE with its new and old values already encoded (B_VARCHAR or B_VARBYTE).</summary>
    Private Shared Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type) : w.Write(newValue) : w.Write(oldValue)
    End Sub

    Private Shared Function BVarbyte(data As Byte()) As Byte()
        Return New Byte() {CByte(data.Length)}.Concat(data).ToArray()
    End Function

    ''' <summary>A B_VARCHAR: length in characters, then UCS-2.</summary>
    Private Shared Function BVarchar(s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Shared Function Bytes(w As BinaryWriter) As Byte()
        w.Flush()
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function
End Class
