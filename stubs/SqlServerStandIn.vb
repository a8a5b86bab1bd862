' Stand-in for SQL Server, which this machine does not have. It speaks as much of the TDS protocol
' as Mono's managed SqlClient needs (PRELOGIN, LOGIN7, SQL batches and sp_executesql calls) on a
' loopback port, and runs each statement as it is written, with its parameters bound, on a SQLite
' database file through Mono.Data.Sqlite. Every result column goes back as NVARCHAR.
' Start: mono GalbeNo.Stubs.exe PORT DATABASE_FILE
Public Class SqlServerStandIn
    Private Const PacketSize As Integer = 4096
    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10
    Private Const SelectCommand As Integer = &HC1
    Private ReadOnly listener As TcpListener
    Private ReadOnly databaseConnection As String

    Public Shared Sub Main(ByVal args As String())
        Dim server As New SqlServerStandIn(CInt(args(0)), args(1))
        server.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & server.Port & " serving " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(ByVal port As Integer, ByVal databaseFile As String)
        listener = New TcpListener(IPAddress.Loopback, port)
        databaseConnection = "Data Source=" & databaseFile
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Dim accepting As New Thread(AddressOf AcceptClients)
        accepting.IsBackground = True
        accepting.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Dim serving As New Thread(Sub() Serve(client))
                serving.IsBackground = True
                serving.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using connection As TcpClient = client, db As New SqliteConnection(databaseConnection)
            db.Open()
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As BinaryReader = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 ' PRELOGIN: version 15.0, ENCRYPTION = ENCRYPT_NOT_SUP
                            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is taken
                            Send(stream, LoginAck())
                        Case &H1 ' SQL batch
                            SkipHeaders(message)
                            Dim text As String = Encoding.Unicode.GetString(message.ReadBytes(CInt(message.BaseStream.Length)))
                            Send(stream, Execute(db, text, New Dictionary(Of String, Object), False))
                        Case &H3 ' RPC
                            Send(stream, RunProcedure(db, message))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has closed.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As BinaryReader
        Dim data As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            data.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Exit Do
        Loop
        data.Position = 0
        Return New BinaryReader(data, Encoding.Unicode)
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a tabular result, cut into packets.</summary>
    Private Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim length As Integer = size + 8
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    Private Function LoginAck() As Byte()
        Dim answer As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        Dim name As String = "SQL Server stand-in"
        answer.Write(CByte(&HAD))
        answer.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        answer.Write(CByte(1))
        ' TDS 7.2 is acknowledged whatever version the client's LOGIN7 asked for, where SQL Server
        ' answers with a version agreed with the client.
        answer.Write(New Byte() {&H72, &H9, 0, &H2}) ' TDS 7.2
        WriteName(answer, name)
        answer.Write(New Byte() {15, 0, 0, 0})
        answer.Write(New Byte() {&HE3, 8, 0, 7, 5, &H9, &H4, &HD0, 0, &H34, 0}) ' ENVCHANGE: the collation
        WriteDone(answer, &HFD, 0, 0, 0)
        Return CType(answer.BaseStream, MemoryStream).ToArray()
    End Function

    Private Sub SkipHeaders(ByVal message As BinaryReader)
        Dim total As Integer = message.ReadInt32()
        message.ReadBytes(total - 4)
    End Sub

    ''' <summary>sp_executesql: @stmt, @params, then the values, bound by name.</summary>
    Private Function RunProcedure(ByVal db As SqliteConnection, ByVal message As BinaryReader) As Byte()
        SkipHeaders(message)
        Dim nameLength As Integer = message.ReadUInt16()
        ' Whatever procedure the RPC names, by name or by the numeric ID after 0xFFFF, it is
        ' skipped and the call runs as sp_executesql; SQL Server would run the procedure named.
        If nameLength = &HFFFF Then
            message.ReadUInt16()
        Else
            message.ReadBytes(nameLength * 2)
        End If
        message.ReadUInt16() ' option flags
        Dim statement As String = Nothing
        Dim values As New Dictionary(Of String, Object)
        Dim position As Integer = 0
        While message.BaseStream.Position < message.BaseStream.Length
            Dim name As String = New String(message.ReadChars(message.ReadByte()))
            message.ReadByte() ' status flags
            Dim value As Object = ReadValue(message)
            ' Position 1, the @params declaration, is read and dropped, so the declared types are
            ' neither checked nor applied, unlike in SQL Server.
            If position = 0 Then
                statement = CStr(value)
            ElseIf position > 1 Then
                values(name) = value
            End If
            position += 1
        End While
        Return Execute(db, statement, values, True)
    End Function

    ''' <summary>A parameter's TYPE_INFO and value: NVARCHAR up to 4000 characters, and INTN.</summary>
    Private Function ReadValue(ByVal message As BinaryReader) As Object
        Dim type As Byte = message.ReadByte()
        Select Case type
            Case &HE7
                message.ReadBytes(7) ' maximum length, collation
                Dim length As Integer = message.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(message.ReadBytes(length))
            Case &H26
                message.ReadByte()
                Select Case message.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(message.ReadByte())
                    Case 2 : Return CLng(message.ReadInt16())
                    Case 4 : Return CLng(message.ReadInt32())
                    Case Else : Return message.ReadInt64()
                End Select
        End Select
        ' Only NVARCHAR and INTN parameters are read; SQL Server takes any TDS type, but here the
        ' rest throw, outside Execute's error handling.
        Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type 0x" & Hex(type))
    End Function

    ''' <summary>
    ''' Runs the statement on SQLite. Each result set goes back as COLMETADATA, ROW and DONE; a
    ''' statement that SQLite rejects, as an ERROR token.
    ''' </summary>
    Private Function Execute(ByVal db As SqliteConnection, ByVal statement As String, _
                             ByVal values As Dictionary(Of String, Object), ByVal inProcedure As Boolean) As Byte()
        Dim answer As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        Dim doneToken As Byte = If(inProcedure, CByte(&HFF), CByte(&HFD))
        Dim finalToken As Byte = If(inProcedure, CByte(&HFE), CByte(&HFD))
        Dim affected As Integer = -1
        Try
            Using command As New SqliteCommand(statement, db)
                For Each value As KeyValuePair(Of String, Object) In values
                    command.Parameters.AddWithValue(value.Key, value.Value)
                Next
                Using reader As SqliteDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            WriteColumns(answer, reader)
                            Dim rows As Integer = 0
                            While reader.Read()
                                WriteRow(answer, reader)
                                rows += 1
                            End While
                            WriteDone(answer, doneToken, DoneMore Or DoneCount, SelectCommand, rows)
                        End If
                    Loop While reader.NextResult()
                    affected = reader.RecordsAffected
                End Using
            End Using
            WriteDone(answer, finalToken, If(affected >= 0, DoneCount, 0), 0, Math.Max(affected, 0))
        Catch ex As Exception
            answer = New BinaryWriter(New MemoryStream, Encoding.Unicode)
            WriteError(answer, ex.Message)
            WriteDone(answer, finalToken, DoneError, 0, 0)
        End Try
        Return CType(answer.BaseStream, MemoryStream).ToArray()
    End Function

    Private Sub WriteColumns(ByVal answer As BinaryWriter, ByVal reader As SqliteDataReader)
        answer.Write(CByte(&H81))
        answer.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            answer.Write(0) ' user type
            answer.Write(CUShort(1)) ' nullable
            answer.Write(CByte(&HE7))
            answer.Write(CUShort(8000))
            answer.Write(New Byte() {&H9, &H4, &HD0, 0, &H34}) ' collation: LCID 0x0409, sort id 52
            WriteName(answer, reader.GetName(i))
        Next
    End Sub

    Private Sub WriteRow(ByVal answer As BinaryWriter, ByVal reader As SqliteDataReader)
        answer.Write(CByte(&HD1))
        For i As Integer = 0 To reader.FieldCount - 1
            If reader.IsDBNull(i) Then
                answer.Write(CUShort(&HFFFF))
            Else
                ' Each value goes out as invariant-culture text whatever its SQLite type, so a
                ' count of 2 reaches the client as the string "2", where SQL Server would send an
                ' integer column.
                Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                answer.Write(CUShort(text.Length))
                answer.Write(text)
            End If
        Next
    End Sub

    Private Sub WriteError(ByVal answer As BinaryWriter, ByVal message As String)
        Dim server As String = "standin"
        answer.Write(CByte(&HAA))
        answer.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        answer.Write(50000)
        answer.Write(CByte(1))
        answer.Write(CByte(16))
        answer.Write(CUShort(message.Length))
        answer.Write(Encoding.Unicode.GetBytes(message))
        WriteName(answer, server)
        answer.Write(CByte(0))
        answer.Write(1)
    End Sub

    Private Sub WriteName(ByVal answer As BinaryWriter, ByVal name As String)
        answer.Write(CByte(name.Length))
        answer.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub WriteDone(ByVal answer As BinaryWriter, ByVal token As Byte, ByVal status As Integer, _
                          ByVal command As Integer, ByVal count As Long)
        answer.Write(token)
        answer.Write(CUShort(status))
        answer.Write(CUShort(command))
        answer.Write(count)
    End Sub
End Class
