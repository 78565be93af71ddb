' Stand-in for FinIntegrate's SQL Server, which can't be had here. It listens on 127.0.0.1 at the
' port given on its command line and speaks as much TDS as Mono's SqlClient uses: login, SQL
' batches, sp_executesql with parameters, procedures called by name with output parameters, and
' errors. The statements run for real on a SQLite database made from schema.sql; only the T-SQL
' that the library sends and SQLite lacks is rewritten.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module Program
    ''' <summary>
    ''' Every client shares this one in-memory SQLite database, built from schema.sql at start;
    ''' unlike SQL Server, nothing in it outlives the process.
    ''' </summary>
    Private ReadOnly db As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    ''' <summary>One result set: its columns, whether each holds integers, and its rows.</summary>
    Private Class ResultSet
        Public Names As New List(Of String)
        Public IsInteger As New List(Of Boolean)
        Public Rows As New List(Of Object())
    End Class

    ''' <summary>A parameter as the client sent it: its TYPE_INFO is kept to send an output back.</summary>
    Private Class Parameter
        Public Name As String
        Public IsOutput As Boolean
        Public TypeInfo() As Byte
        Public Value As Object
    End Class

    Sub Main(args() As String)
        db.Open()
        Using cmd As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), db)
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thread As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim message() As Byte = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply)
                Try
                    Select Case type
                        Case &H12
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10
                            ' Any login is accepted: the user name and password in the login
                            ' message are never checked, unlike SQL Server.
                            WriteLoginAck(w)
                        Case &H1
                            Dim iStart As Integer = BitConverter.ToInt32(message, 0)
                            Answer(w, Encoding.Unicode.GetString(message, iStart, message.Length - iStart), New List(Of Parameter), False)
                        Case &H3
                            AnswerRpc(w, message)
                        Case Else
                            WriteDone(w, &HFD, 0, 0)
                    End Select
                Catch ex As Exception
                    reply.SetLength(0)
                    WriteError(w, ex.Message)
                End Try
                Send(stream, reply.ToArray())
            Loop
        End Using
    End Sub

    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim payload((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(stream As Stream, buffer() As Byte) As Boolean
        Dim iRead As Integer = 0
        While iRead < buffer.Length
            Dim n As Integer = stream.Read(buffer, iRead, buffer.Length - iRead)
            If n = 0 Then Return False
            iRead += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply in packets of type 4, at most 4096 bytes each.</summary>
    Private Sub Send(stream As Stream, data() As Byte)
        Dim iOffset As Integer = 0
        Dim packetId As Byte = 1
        Do
            ' Packets are cut at a fixed 4096 bytes, header included, whatever packet size the
            ' client asked for.
            Dim iLength As Integer = Math.Min(4088, data.Length - iOffset)
            Dim bLast As Boolean = iOffset + iLength = data.Length
            Dim packet(iLength + 7) As Byte
            packet(0) = 4
            packet(1) = If(bLast, CByte(1), CByte(0))
            packet(2) = CByte((iLength + 8) >> 8)
            packet(3) = CByte((iLength + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(data, iOffset, packet, 8, iLength)
            stream.Write(packet, 0, packet.Length)
            iOffset += iLength
            packetId = CByte((packetId + 1) And &HFF)
            If bLast Then Exit Do
        Loop
    End Sub

    Private Sub WriteLoginAck(w As BinaryWriter)
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim name() As Byte = Encoding.Unicode.GetBytes("SQL Server stand-in")
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + name.Length)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, &H4}) : w.Write(CByte(name.Length \ 2)) : w.Write(name)
        w.Write(New Byte() {15, 0, 7, &HD0})
        WriteDone(w, &HFD, 0, 0)
    End Sub

    ''' <summary>An RPC: sp_executesql (statement, declarations, parameters) or a procedure by name.</summary>
    Private Sub AnswerRpc(w As BinaryWriter, message() As Byte)
        Dim r As New BinaryReader(New MemoryStream(message, 0, message.Length, False, True), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim iNameLength As Integer = r.ReadUInt16()
        Dim sProc As String = If(iNameLength = &HFFFF, "sp_executesql", Nothing)
        If sProc Is Nothing Then sProc = New String(r.ReadChars(iNameLength)) Else r.ReadUInt16()
        r.ReadUInt16()
        Dim parameters As New List(Of Parameter)
        While r.BaseStream.Position < message.Length
            parameters.Add(ReadParameter(r))
        End While
        If sProc = "sp_executesql" Then
            Dim sSql As String = CStr(parameters(0).Value)
            Answer(w, sSql, parameters.Skip(2).ToList(), True)
        Else
            ' A procedure called by name is not a server object here: its T-SQL body is looked up
            ' in the StandInProcedure table and run as a batch.
            Dim body As ResultSet = Execute("SELECT Body FROM StandInProcedure WHERE Name = @Name", New List(Of Parameter) From {New Parameter With {.Name = "@Name", .Value = sProc}})(0)
            If body.Rows.Count = 0 Then
                WriteError(w, "Could not find stored procedure '" & sProc & "'.")
            Else
                Answer(w, CStr(body.Rows(0)(0)), parameters, True)
            End If
        End If
    End Sub

    Private Function ReadParameter(r As BinaryReader) As Parameter
        Dim param As New Parameter
        param.Name = New String(r.ReadChars(r.ReadByte()))
        param.IsOutput = (r.ReadByte() And 1) = 1
        Dim iTypeStart As Long = r.BaseStream.Position
        Select Case r.ReadByte()
            Case &H26
                r.ReadByte()
                param.TypeInfo = CopyFrom(r, iTypeStart)
                Select Case r.ReadByte()
                    Case 0 : param.Value = DBNull.Value
                    Case 1 : param.Value = CLng(r.ReadByte())
                    Case 2 : param.Value = CLng(r.ReadInt16())
                    Case 4 : param.Value = CLng(r.ReadInt32())
                    Case 8 : param.Value = r.ReadInt64()
                End Select
            Case &HE7
                Dim iMaxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                param.TypeInfo = CopyFrom(r, iTypeStart)
                If iMaxLength = &HFFFF Then
                    Dim text As New MemoryStream
                    If r.ReadUInt64() = UInt64.MaxValue Then
                        param.Value = DBNull.Value
                    Else
                        Do
                            Dim iChunk As Integer = r.ReadInt32()
                            If iChunk = 0 Then Exit Do
                            text.Write(r.ReadBytes(iChunk), 0, iChunk)
                        Loop
                        param.Value = Encoding.Unicode.GetString(text.ToArray())
                    End If
                Else
                    Dim iLength As Integer = r.ReadUInt16()
                    param.Value = If(iLength = &HFFFF, CObj(DBNull.Value), Encoding.Unicode.GetString(r.ReadBytes(iLength)))
                End If
            Case &H63
                r.ReadInt32()
                r.ReadBytes(5)
                param.TypeInfo = CopyFrom(r, iTypeStart)
                Dim iLength As Integer = r.ReadInt32()
                param.Value = If(iLength = -1, CObj(DBNull.Value), Encoding.Unicode.GetString(r.ReadBytes(iLength)))
            Case Else
                ' Any other parameter type fails the whole call with an error token, where SQL
                ' Server would accept it.
                Throw New NotSupportedException("The stand-in reads only INTN, NVARCHAR and NTEXT parameters.")
        End Select
        Return param
    End Function

    Private Function CopyFrom(r As BinaryReader, iStart As Long) As Byte()
        Dim buffer(CInt(r.BaseStream.Position - iStart) - 1) As Byte
        Array.Copy(CType(r.BaseStream, MemoryStream).GetBuffer(), iStart, buffer, 0, buffer.Length)
        Return buffer
    End Function

    ''' <summary>
    ''' Runs sSql and writes its result sets, its count and, for an RPC, the return status and the
    ''' output parameters; a failing statement is answered with an ERROR token.
    ''' </summary>
    Private Sub Answer(w As BinaryWriter, sSql As String, parameters As List(Of Parameter), bRpc As Boolean)
        Dim results As List(Of ResultSet)
        Dim iAffected As Integer
        Try
            results = Execute(sSql, parameters, iAffected)
        Catch ex As Exception
            WriteError(w, ex.Message)
            Exit Sub
        End Try
        Dim doneToken As Byte = If(bRpc, CByte(&HFF), CByte(&HFD))
        For Each result As ResultSet In results
            WriteResultSet(w, result)
            WriteDone(w, doneToken, &H11, result.Rows.Count)
        Next
        If results.Count = 0 OrElse Not bRpc Then WriteDone(w, doneToken, If(bRpc, &H11, &H10), Math.Max(iAffected, 0))
        If Not bRpc Then Exit Sub
        ' The return status is always 0, whatever the body does, unlike SQL Server, which sends
        ' the procedure's RETURN value.
        w.Write(CByte(&H79)) : w.Write(0)
        Dim iOrdinal As Integer = 0
        For Each param As Parameter In parameters
            If param.IsOutput Then
                Dim sColumn As String = param.Name.TrimStart("@"c)
                For Each result As ResultSet In results
                    Dim iColumn As Integer = result.Names.FindIndex(Function(n) String.Equals(n, sColumn, StringComparison.OrdinalIgnoreCase))
                    ' An output parameter takes no value from assignments in the body. It takes
                    ' the same-named column, without @, from the last row of the last result set
                    ' that has one; with no such column, it sends back what the client passed in.
                    If iColumn >= 0 AndAlso result.Rows.Count > 0 Then param.Value = result.Rows(result.Rows.Count - 1)(iColumn)
                Next
                Dim name() As Byte = Encoding.Unicode.GetBytes(param.Name)
                w.Write(CByte(&HAC)) : w.Write(CShort(iOrdinal)) : w.Write(CByte(name.Length \ 2)) : w.Write(name)
                w.Write(CByte(1)) : w.Write(0) : w.Write(CShort(1)) : w.Write(param.TypeInfo)
                WriteValue(w, param.TypeInfo(0) = &H26, param.TypeInfo(param.TypeInfo.Length - 1), param.Value)
            End If
            iOrdinal += 1
        Next
        WriteDone(w, &HFE, 0, 0)
    End Sub

    Private Sub WriteResultSet(w As BinaryWriter, result As ResultSet)
        Dim widths As New List(Of Byte)
        w.Write(CByte(&H81)) : w.Write(CShort(result.Names.Count))
        For i As Integer = 0 To result.Names.Count - 1
            Dim iColumn As Integer = i
            ' Columns go out only as 4-byte or 8-byte integers or as NVARCHAR, never with their
            ' real type, so a date or decimal reaches the client as text.
            Dim bWide As Boolean = result.IsInteger(i) AndAlso result.Rows.Any(Function(row) Not IsDBNull(row(iColumn)) AndAlso Math.Abs(CLng(row(iColumn))) > Integer.MaxValue)
            widths.Add(If(bWide, CByte(8), CByte(4)))
            w.Write(0) : w.Write(CShort(1))
            If result.IsInteger(i) Then
                w.Write(CByte(&H26)) : w.Write(widths(i))
            Else
                w.Write(CByte(&HE7)) : w.Write(CShort(8000)) : w.Write(Collation)
            End If
            Dim name() As Byte = Encoding.Unicode.GetBytes(result.Names(i))
            w.Write(CByte(name.Length \ 2)) : w.Write(name)
        Next
        For Each row As Object() In result.Rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                WriteValue(w, result.IsInteger(i), widths(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(w As BinaryWriter, bInteger As Boolean, iWidth As Byte, value As Object)
        If bInteger Then
            If IsDBNull(value) OrElse value Is Nothing Then
                w.Write(CByte(0))
            ElseIf iWidth = 8 Then
                w.Write(CByte(8)) : w.Write(CLng(value))
            Else
                w.Write(iWidth)
                w.Write(BitConverter.GetBytes(CLng(value)), 0, iWidth)
            End If
        ElseIf IsDBNull(value) OrElse value Is Nothing Then
            w.Write(CUShort(&HFFFF))
        Else
            Dim text() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            w.Write(CUShort(text.Length)) : w.Write(text)
        End If
    End Sub

    Private Sub WriteDone(w As BinaryWriter, token As Byte, iStatus As Integer, iCount As Long)
        w.Write(token) : w.Write(CShort(iStatus)) : w.Write(CShort(0)) : w.Write(iCount)
    End Sub

    Private Sub WriteError(w As BinaryWriter, sMessage As String)
        Dim text() As Byte = Encoding.Unicode.GetBytes(sMessage)
        Dim server() As Byte = Encoding.Unicode.GetBytes("stand-in")
        w.Write(CByte(&HAA)) : w.Write(CShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
        ' Each error carries the same fixed number, state and severity, whatever failed, unlike
        ' SQL Server's specific errors.
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CShort(text.Length \ 2)) : w.Write(text)
        w.Write(CByte(server.Length \ 2)) : w.Write(server) : w.Write(CByte(0)) : w.Write(1)
        WriteDone(w, &HFD, 2, 0)
    End Sub

    Private Function Execute(sSql As String, parameters As List(Of Parameter)) As List(Of ResultSet)
        Return Execute(sSql, parameters, 0)
    End Function

    ''' <summary>Runs the T-SQL on SQLite, one statement after another, and reads every result set.</summary>
    Private Function Execute(sSql As String, parameters As List(Of Parameter), ByRef iAffected As Integer) As List(Of ResultSet)
        ' Only these T-SQL forms are rewritten: NOLOCK hints are dropped, ISNULL becomes IFNULL,
        ' and a leading semicolon before WITH is removed; other T-SQL that SQLite lacks fails.
        sSql = Regex.Replace(sSql, "\s+WITH\s*\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
        sSql = Regex.Replace(sSql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        sSql = Regex.Replace(sSql, "^\s*;\s*(?=WITH\b)", "", RegexOptions.IgnoreCase)
        Dim results As New List(Of ResultSet)
        SyncLock db
            Using cmd As New SqliteCommand(sSql, db)
                For Each param As Parameter In parameters
                    If Regex.IsMatch(sSql, Regex.Escape(param.Name) & "\b", RegexOptions.IgnoreCase) Then
                        cmd.Parameters.AddWithValue(param.Name, param.Value)
                    End If
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then results.Add(ReadResultSet(reader))
                    Loop While reader.NextResult()
                    iAffected = reader.RecordsAffected
                End Using
            End Using
        End SyncLock
        Return results
    End Function

    ''' <summary>
    ''' A column holds integers when every value is one, or, with no values, when its declared
    ''' type names INT; any other column is sent as NVARCHAR.
    ''' </summary>
    Private Function ReadResultSet(reader As SqliteDataReader) As ResultSet
        Dim result As New ResultSet
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            result.Rows.Add(row)
        End While
        For i As Integer = 0 To reader.FieldCount - 1
            Dim iColumn As Integer = i
            Dim values = result.Rows.Select(Function(row) row(iColumn)).Where(Function(v) Not IsDBNull(v)).ToList()
            result.Names.Add(reader.GetName(i))
            result.IsInteger.Add(If(values.Count > 0, values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer),
                                    reader.GetDataTypeName(i).ToUpperInvariant().Contains("INT")))
        Next
        Return result
    End Function
End Module
