' Stand-in for SQL Server. It listens on localhost, port 1433 (or the port of its first argument),
' and speaks the part of TDS that SqlClient uses: PRELOGIN without encryption, LOGIN7 for any
' login, SQL batches and sp_executesql calls with nvarchar parameters. Each database is a DataSet,
' read from and written to <database>.xml in this program's base directory. It runs the statements
' that OVSDSync sends, recognised by their shape; anything else is answered with an error.
Module SqlServer
    Private ReadOnly Databases As New Dictionary(Of String, DataSet)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Shape As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Sub Main(args As String())
        Dim nPort As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Dim listener As New TcpListener(IPAddress.Loopback, nPort)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on localhost, port " & nPort)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thread As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    ' Answers one connection's messages until the client closes it.
    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim strDatabase As String = "master"
            Dim nType As Byte
            Dim payload As Byte() = ReadMessage(stream, nType)
            Do While payload IsNot Nothing
                Dim answer As New BinaryWriter(New MemoryStream())
                Select Case nType
                    Case &H12 ' PRELOGIN: version 11.0, encryption not supported, no instance, no MARS
                        answer.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 12, 56, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7: any login; the database is the initial catalog
                        Dim nLength As Integer = BitConverter.ToUInt16(payload, 70)
                        ' Any initial catalog is accepted and later opened as an empty DataSet
                        ' when no file exists for it, whereas real SQL Server refuses a login to a
                        ' database that does not exist.
                        If nLength > 0 Then strDatabase = Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, 68), nLength * 2)
                        Dim strPacketSize As String = BitConverter.ToUInt32(payload, 8).ToString()
                        EnvChange(answer, 1, Text(strDatabase), Text("master"))
                        EnvChange(answer, 7, New Byte() {5, &H9, &H4, &HD0, 0, &H34}, New Byte() {0}) ' SQL_Latin1_General_CP1_CI_AS
                        EnvChange(answer, 4, Text(strPacketSize), Text(strPacketSize))
                        Dim name As Byte() = Text("SQL Server stand-in")
                        answer.Write(CByte(&HAD))
                        answer.Write(CUShort(9 + name.Length))
                        answer.Write(New Byte() {1, &H74, 0, 0, 4}) ' SQL_TSQL, TDS 7.4
                        answer.Write(name)
                        answer.Write(New Byte() {11, 0, 12, 56})
                        Done(answer, 0, 0)
                    Case &H1, &H3 ' SQL batch, RPC
                        Try
                            Dim strOld As String = strDatabase
                            Dim nCount As Integer = Execute(strDatabase, payload, nType = &H3)
                            If strDatabase <> strOld Then EnvChange(answer, 1, Text(strDatabase), Text(strOld))
                            Done(answer, If(nCount < 0, 0, &H10), nCount)
                        Catch ex As Exception
                            Dim message As Byte() = Encoding.Unicode.GetBytes(ex.Message)
                            Dim server As Byte() = Text(Environment.MachineName)
                            answer.Write(CByte(&HAA))
                            answer.Write(CUShort(13 + message.Length + server.Length))
                            answer.Write(50000)
                            answer.Write(New Byte() {1, 16}) ' state, class
                            answer.Write(CUShort(ex.Message.Length))
                            answer.Write(message)
                            answer.Write(server)
                            answer.Write(CByte(0)) ' procedure
                            answer.Write(1) ' line
                            Done(answer, 2, 0)
                        End Try
                    Case Else
                        Exit Do
                End Select
                Dim bytes As Byte() = CType(answer.BaseStream, MemoryStream).ToArray()
                Dim nSent As Integer = 0
                Do ' tabular result packets of at most 4096 bytes; the last has the end-of-message bit
                    Dim nSize As Integer = Math.Min(4088, bytes.Length - nSent)
                    Dim bLast As Boolean = nSent + nSize = bytes.Length
                    stream.Write(New Byte() {4, If(bLast, CByte(1), CByte(0)), CByte((nSize + 8) >> 8), CByte((nSize + 8) And &HFF), 0, 0, 1, 0}, 0, 8)
                    stream.Write(bytes, nSent, nSize)
                    nSent += nSize
                Loop Until nSent = bytes.Length
                payload = ReadMessage(stream, nType)
            Loop
        End Using
    End Sub

    ' Reads the packets of one message; Nothing when the client has closed the connection.
    Private Function ReadMessage(stream As Stream, ByRef nType As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header As Byte()
        Do
            header = ReadBytes(stream, 8)
            If header Is Nothing Then Return Nothing
            nType = header(0)
            Dim body As Byte() = ReadBytes(stream, header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadBytes(stream As Stream, nCount As Integer) As Byte()
        Dim bytes(nCount - 1) As Byte
        Dim nRead As Integer = 0
        Do While nRead < nCount
            Dim n As Integer = stream.Read(bytes, nRead, nCount - nRead)
            If n = 0 Then Return Nothing
            nRead += n
        Loop
        Return bytes
    End Function

    ' A B_VARCHAR: its length in characters, then UTF-16.
    Private Function Text(value As String) As Byte()
        Return New Byte() {CByte(value.Length)}.Concat(Encoding.Unicode.GetBytes(value)).ToArray()
    End Function

    Private Sub EnvChange(answer As BinaryWriter, nType As Byte, newValue As Byte(), oldValue As Byte())
        answer.Write(CByte(&HE3))
        answer.Write(CUShort(1 + newValue.Length + oldValue.Length))
        answer.Write(nType)
        answer.Write(newValue)
        answer.Write(oldValue)
    End Sub

    Private Sub Done(answer As BinaryWriter, nStatus As Integer, nCount As Integer)
        answer.Write(CByte(&HFD))
        answer.Write(CUShort(nStatus))
        answer.Write(CUShort(0))
        answer.Write(CLng(Math.Max(nCount, 0)))
    End Sub

    ' Runs a SQL batch, or an sp_executesql call whose first parameter is the statement, its second
    ' the declarations and the rest the values. Returns the rows affected, or -1.
    Private Function Execute(ByRef strDatabase As String, payload As Byte(), bRpc As Boolean) As Integer
        Dim reader As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        reader.BaseStream.Position = reader.ReadUInt32() ' ALL_HEADERS
        ' The whole batch text is matched as one statement, so a batch of several statements fails
        ' here, while SQL Server would run each in turn.
        If Not bRpc Then Return Run(strDatabase, Encoding.Unicode.GetString(reader.ReadBytes(payload.Length)), Nothing)
        Dim nNameLength As Integer = reader.ReadUInt16()
        Dim bExecuteSql As Boolean = If(nNameLength = &HFFFF, reader.ReadUInt16() = 10, New String(reader.ReadChars(nNameLength)).ToLower() = "sp_executesql")
        If Not bExecuteSql Then Throw New InvalidOperationException("Only sp_executesql can be called.")
        reader.ReadUInt16() ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Do While reader.BaseStream.Position < payload.Length
            Dim strName As New String(reader.ReadChars(reader.ReadByte()))
            reader.ReadByte() ' status
            If reader.ReadByte() <> &HE7 Then Throw New InvalidOperationException("Only nvarchar parameters are supported.")
            Dim nMaxLength As Integer = reader.ReadUInt16()
            reader.ReadBytes(5) ' collation
            Dim value As Object = DBNull.Value
            If nMaxLength = &HFFFF Then ' nvarchar(max): a total length, then chunks that end with an empty one
                If reader.ReadUInt64() <> ULong.MaxValue Then
                    Dim bytes As New MemoryStream()
                    Dim nChunk As Integer = reader.ReadInt32()
                    Do While nChunk > 0
                        bytes.Write(reader.ReadBytes(nChunk), 0, nChunk)
                        nChunk = reader.ReadInt32()
                    Loop
                    value = Encoding.Unicode.GetString(bytes.ToArray())
                End If
            Else
                Dim nLength As Integer = reader.ReadUInt16()
                If nLength <> &HFFFF Then value = Encoding.Unicode.GetString(reader.ReadBytes(nLength))
            End If
            values.Add(New KeyValuePair(Of String, Object)(strName, value))
        Loop
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each pair As KeyValuePair(Of String, Object) In values.Skip(2)
            parameters(pair.Key) = pair.Value
        Next
        Return Run(strDatabase, CStr(values(0).Value), parameters)
    End Function

    Private Function Run(ByRef strDatabase As String, strSql As String, parameters As Dictionary(Of String, Object)) As Integer
        SyncLock Databases
            Dim data As DataSet = Open(strDatabase)
            ' USE with an unknown name creates an empty database here instead of failing as SQL
            ' Server does.
            Dim m As Match = Regex.Match(strSql, "^\s*use\s+\[?(\w+)\]?\s*$", Shape)
            If m.Success Then
                strDatabase = Open(m.Groups(1).Value).DataSetName
                Return -1
            End If
            m = Regex.Match(strSql, "^\s*if\s+(not\s+)?exists\s*\(.*?object_id\(N'\[dbo\]\.\[(\w+)\]'\).*?=\s*1\s*\)(.*)$", Shape)
            If m.Success Then
                ' Only the table name in the condition is checked and the rest of it, such as an
                ' object type test, is ignored, while SQL Server evaluates the whole condition.
                If data.Tables.Contains(m.Groups(2).Value) = (m.Groups(1).Length = 0) Then
                    Return Run(strDatabase, Regex.Replace(m.Groups(3).Value, "^\s*BEGIN\s(.*)\sEND\s*$", "$1", Shape), parameters)
                End If
                Return -1
            End If
            Dim nCount As Integer = Change(data, strSql, parameters)
            data.WriteXml(FileOf(data.DataSetName), XmlWriteMode.WriteSchema)
            Return nCount
        End SyncLock
    End Function

    ' Runs a statement that changes the database.
    Private Function Change(data As DataSet, strSql As String, parameters As Dictionary(Of String, Object)) As Integer
        Dim m As Match = Regex.Match(strSql, "^\s*drop\s+table\s+\[dbo\]\.\[(\w+)\]\s*$", Shape)
        If m.Success Then
            data.Tables.Remove(TableOf(data, m.Groups(1).Value))
            Return -1
        End If
        m = Regex.Match(strSql, "^\s*create\s+table\s+\[dbo\]\.\[(\w+)\]\s*\((.*)\)\s*on\s+\[primary\]\s*$", Shape)
        If m.Success Then
            If data.Tables.Contains(m.Groups(1).Value) Then Throw New InvalidOperationException("There is already an object named '" & m.Groups(1).Value & "' in the database.")
            Dim table As New DataTable(m.Groups(1).Value)
            For Each strColumn As String In m.Groups(2).Value.Split(","c)
                Dim c As Match = Regex.Match(strColumn, "^\s*\[(\w+)\]\s*\[nvarchar\]\s*\((\d+)\)(.*)$", Shape)
                If Not c.Success Then Throw New InvalidOperationException("Incorrect syntax near '" & strColumn.Trim() & "'.")
                table.Columns.Add(New DataColumn(c.Groups(1).Value, GetType(String)) With {
                    .MaxLength = Integer.Parse(c.Groups(2).Value),
                    .AllowDBNull = Not Regex.IsMatch(c.Groups(3).Value, "\bnot\s+null\b", Shape)})
            Next
            data.Tables.Add(table)
            Return -1
        End If
        m = Regex.Match(strSql, "^\s*alter\s+table\s+\[dbo\]\.\[(\w+)\]\s+with\s+nocheck\s+add\s+constraint\s+\[(\w+)\]\s+primary\s+key\s+clustered\s*\(\s*\[(\w+)\]\s*\)\s*on\s+\[primary\]\s*$", Shape)
        If m.Success Then
            Dim table As DataTable = TableOf(data, m.Groups(1).Value)
            table.Constraints.Add(New UniqueConstraint(m.Groups(2).Value, table.Columns(m.Groups(3).Value), True))
            Return -1
        End If
        ' Only parameter names are accepted as values, so literals such as N'x' or NULL, which SQL
        ' Server takes, fail the Must declare check below.
        m = Regex.Match(strSql, "^\s*insert\s+into\s+\[?(\w+)\]?\s+values\s*\((.*)\)\s*$", Shape)
        If m.Success Then
            Dim table As DataTable = TableOf(data, m.Groups(1).Value)
            Dim names As String() = m.Groups(2).Value.Split(","c).Select(Function(n) n.Trim()).ToArray()
            If names.Length <> table.Columns.Count Then Throw New InvalidOperationException("Column name or number of supplied values does not match table definition.")
            For Each strName As String In names
                If parameters Is Nothing OrElse Not parameters.ContainsKey(strName) Then Throw New InvalidOperationException("Must declare the scalar variable """ & strName & """.")
            Next
            table.Rows.Add(names.Select(Function(n) parameters(n)).ToArray())
            Return 1
        End If
        m = Regex.Match(strSql, "^\s*grant\s+(\w+)\s+on\s+\[?(\w+)\]?\s+to\s+\[?(\w+)\]?\s*$", Shape)
        If m.Success Then
            Dim table As DataTable = TableOf(data, m.Groups(2).Value)
            Dim strGrants As String = CStr(table.ExtendedProperties("Grants"))
            ' The grant is only recorded as text, for example SELECT TO role_ovdb_user, and
            ' nothing ever enforces it; SQL Server would also reject a principal that does not
            ' exist.
            table.ExtendedProperties("Grants") = If(strGrants Is Nothing, "", strGrants & "; ") & m.Groups(1).Value.ToUpper() & " TO " & m.Groups(3).Value
            Return -1
        End If
        Throw New InvalidOperationException("Incorrect syntax near '" & strSql.Trim().Split(" "c)(0) & "'.")
    End Function

    ' The database's DataSet, read from <database>.xml the first time it is used.
    Private Function Open(strDatabase As String) As DataSet
        If Not Databases.ContainsKey(strDatabase) Then
            Dim data As New DataSet(strDatabase)
            If File.Exists(FileOf(strDatabase)) Then data.ReadXml(FileOf(strDatabase))
            Databases(strDatabase) = data
        End If
        Return Databases(strDatabase)
    End Function

    Private Function FileOf(strDatabase As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strDatabase & ".xml")
    End Function

    ' Table names compare case-insensitively.
    Private Function TableOf(data As DataSet, strName As String) As DataTable
        Dim table As DataTable = data.Tables(strName)
        If table Is Nothing Then Throw New InvalidOperationException("Invalid object name '" & strName & "'.")
        Return table
    End Function
End Module
