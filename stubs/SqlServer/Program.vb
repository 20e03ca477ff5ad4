' Stand-in for SQL Server, which does not run here: speaks enough TDS 7.4 on 127.0.0.1 for Mono's SqlClient
' (prelogin without encryption, login, SQL batches, sp_executesql with NVARCHAR and INT parameters) and hands
' each statement to SQLite on one database file, made from the schema file when it doesn't exist. Rows go
' back as NVARCHAR columns, SQLite's errors as ERROR tokens.
' Usage: SqlServer <port> <database file> <schema file>
Module Program

    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private DatabaseFile As String

    Sub Main(args As String())
        DatabaseFile = args(1)
        If Not File.Exists(DatabaseFile) Then
            Using db = Open(), command = db.CreateCommand()
                command.CommandText = File.ReadAllText(args(2))
                command.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    Function Open() As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & DatabaseFile)
        db.Open()
        Return db
    End Function

    ' One connection: each message read whole and answered; ends when the client goes.
    Sub Serve(client As TcpClient)
        Try
            Using stream = client.GetStream(), db = Open()
                Do
                    Dim type As Byte, message = Receive(stream, type)
                    Dim reply As New MemoryStream, w As New BinaryWriter(reply), command = db.CreateCommand()
                    ' Message types other than these three get an empty reply. SQL Server acts on
                    ' them instead, for example on an attention message that cancels a running
                    ' batch.
                    Select Case type
                        Case 18 ' PRELOGIN: VERSION, ENCRYPTION = 2 (not supported)
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case 16 ' LOGIN7: LOGINACK, the collation, DONE
                            Dim name = "SQL Server stand-in"
                            w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length * 2))
                            w.Write(New Byte() {1, &H74, 0, 0, 4}) : WriteName(w, name) : w.Write(New Byte() {16, 0, 0, 0})
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                            WriteDone(w, 0, 0)
                        Case 1 ' SQL batch, after ALL_HEADERS
                            Dim start = BitConverter.ToInt32(message, 0)
                            command.CommandText = Encoding.Unicode.GetString(message, start, message.Length - start)
                            Execute(command, w)
                        Case 3 ' RPC sp_executesql, after ALL_HEADERS and its id: the statement, its declarations, the values
                            Dim r As New BinaryReader(New MemoryStream(message))
                            r.ReadBytes(r.ReadInt32() + 2)
                            Dim index = 0
                            Do While r.BaseStream.Position < message.Length
                                Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                                r.ReadByte()
                                Dim value = ReadValue(r)
                                ' Only the first value, the statement, and the values from the
                                ' third on are used. The declarations string is skipped, so names
                                ' and types are never checked against the values as sp_executesql
                                ' does.
                                If index = 0 Then command.CommandText = value
                                If index > 1 Then command.Parameters.AddWithValue(name, If(value, DBNull.Value))
                                index += 1
                            Loop
                            Execute(command, w)
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' The reply as tabular-result packets of at most 4096 bytes, the last one marked.
    Sub Send(stream As Stream, data As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            stream.Write(New Byte() {4, If(offset + size = data.Length, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0})
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

    ' An INTN (4 bytes) or NVARCHAR value; Nothing for NULL.
    Function ReadValue(r As BinaryReader) As Object
        If r.ReadByte() = &H26 Then
            r.ReadByte()
            Return If(r.ReadByte() = 0, Nothing, r.ReadInt32())
        End If
        r.ReadBytes(7)
        Dim length = r.ReadUInt16()
        Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
    End Function

    Sub Execute(command As SqliteCommand, w As BinaryWriter)
        Try
            Using reader = command.ExecuteReader()
                Dim count As Long = reader.RecordsAffected
                If reader.FieldCount > 0 Then
                    count = 0
                    w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
                    For i = 0 To reader.FieldCount - 1
                        w.Write(0) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                        WriteName(w, reader.GetName(i))
                    Next
                    Do While reader.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To reader.FieldCount - 1
                            Dim text = If(reader.IsDBNull(i), Nothing, Encoding.Unicode.GetBytes(reader.GetString(i)))
                            w.Write(If(text Is Nothing, UShort.MaxValue, CUShort(text.Length))) : w.Write(If(text, {}))
                        Next
                        count += 1
                    Loop
                End If
                WriteDone(w, &H10, count)
            End Using
        Catch ex As SqliteException
            Dim text = Encoding.Unicode.GetBytes(ex.Message)
            w.Write(CByte(&HAA)) : w.Write(CUShort(text.Length + 14))
            w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16)) : w.Write(CUShort(ex.Message.Length)) : w.Write(text)
            w.Write(CUShort(0)) : w.Write(0)
            WriteDone(w, 2, 0)
        Finally
            command.Dispose()
        End Try
    End Sub

    Sub WriteName(w As BinaryWriter, name As String)
        w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Sub WriteDone(w As BinaryWriter, status As UShort, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

End Module
