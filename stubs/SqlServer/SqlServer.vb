''' <summary>
''' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1:1433, where
''' "(local)" goes, and speaks only the TDS that SqlFun.ExecuteSQL needs: PRELOGIN without
''' encryption, any LOGIN7, and SQL batches, each run on one SQLite database file. Rows come back as
''' column metadata, row and done tokens; a failing statement as an error token.
''' </summary>
Public Module SqlServer
    Sub Main(ByVal args() As String)
        Serve(If(args.Length > 0, args(0), "cyrizo.db"))
    End Sub

    Public Sub Serve(ByVal databaseFile As String)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Talk(client, databaseFile)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    ''' <summary>One connection: a message in, an answer out, until the client hangs up.</summary>
    Private Sub Talk(ByVal client As Net.Sockets.TcpClient, ByVal databaseFile As String)
        Using connection As Net.Sockets.TcpClient = client, stream As IO.Stream = client.GetStream(), db As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & databaseFile)
            db.Open()
            Dim type As Byte, message As Byte() = Nothing
            Do While Receive(stream, type, message)
                Select Case type
                    Case &H12 ' PRELOGIN: version 14.0, encryption not supported
                        Send(stream, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: acknowledged with the TDS version the client asked for
                        Dim ack As New IO.MemoryStream(), w As New IO.BinaryWriter(ack, Text.Encoding.Unicode)
                        w.Write(CByte(1))
                        w.Write({message(7), message(6), message(5), message(4)})
                        w.Write(CByte(6)) : w.Write("CYRIZO".ToCharArray())
                        w.Write({CByte(14), CByte(0), CByte(0), CByte(0)})
                        Dim answer As New IO.MemoryStream()
                        Token(answer, &HAD, ack.ToArray())
                        Done(answer, 0, 0)
                        Send(stream, answer.ToArray())
                    Case &H1 ' SQL batch: ALL_HEADERS, then the statement text
                        Dim skip As Integer = BitConverter.ToInt32(message, 0)
                        Send(stream, Run(db, Text.Encoding.Unicode.GetString(message, skip, message.Length - skip)))
                End Select
            Loop
        End Using
    End Sub

    Private Function Run(ByVal db As Mono.Data.Sqlite.SqliteConnection, ByVal sql As String) As Byte()
        Dim answer As New IO.MemoryStream(), w As New IO.BinaryWriter(answer, Text.Encoding.Unicode)
        Try
            Using command As New Mono.Data.Sqlite.SqliteCommand(sql, db), reader As Data.IDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        Dim whole(reader.FieldCount - 1) As Boolean, rows As Long = 0
                        ' COLMETADATA: integers as bigint (INTN of 8 bytes), all else as nvarchar(4000)
                        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
                        For i As Integer = 0 To reader.FieldCount - 1
                            whole(i) = reader.GetFieldType(i) Is GetType(Long) OrElse reader.GetFieldType(i) Is GetType(Integer)
                            w.Write(0) : w.Write(CUShort(1))
                            If whole(i) Then w.Write({CByte(&H26), CByte(8)}) Else w.Write({CByte(&HE7), CByte(&H40), CByte(&H1F), CByte(9), CByte(4), CByte(&HD0), CByte(0), CByte(&H34)})
                            w.Write(CByte(reader.GetName(i).Length)) : w.Write(reader.GetName(i).ToCharArray())
                        Next
                        Do While reader.Read()
                            w.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                If reader.IsDBNull(i) Then
                                    If whole(i) Then w.Write(CByte(0)) Else w.Write(&HFFFFUS)
                                ElseIf whole(i) Then
                                    w.Write(CByte(8)) : w.Write(Convert.ToInt64(reader.GetValue(i)))
                                Else
                                    Dim value As String = Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                                    w.Write(CUShort(value.Length * 2)) : w.Write(value.ToCharArray())
                                End If
                            Next
                            rows += 1
                        Loop
                        Done(answer, &H11, rows)
                    End If
                Loop While reader.NextResult()
                Done(answer, &H10, Math.Max(reader.RecordsAffected, 0))
            End Using
        Catch ex As Exception
            ' ERROR: number, state, class 16, the message, server, procedure and line
            answer.SetLength(0)
            Dim body As New IO.MemoryStream(), e As New IO.BinaryWriter(body, Text.Encoding.Unicode)
            e.Write(50000) : e.Write({CByte(1), CByte(16)})
            e.Write(CUShort(ex.Message.Length)) : e.Write(ex.Message.ToCharArray())
            e.Write(CByte(6)) : e.Write("CYRIZO".ToCharArray())
            e.Write(CByte(0)) : e.Write(1)
            Token(answer, &HAA, body.ToArray())
            Done(answer, 2, 0)
        End Try
        Return answer.ToArray()
    End Function

    Private Sub Token(ByVal answer As IO.MemoryStream, ByVal type As Byte, ByVal body As Byte())
        Dim w As New IO.BinaryWriter(answer)
        w.Write(type) : w.Write(CUShort(body.Length)) : w.Write(body)
    End Sub

    ''' <summary>DONE: status, current command, row count.</summary>
    Private Sub Done(ByVal answer As IO.MemoryStream, ByVal status As UShort, ByVal rows As Long)
        Dim w As New IO.BinaryWriter(answer)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub

    ''' <summary>Reads one message, its packets joined, until the packet marked last.</summary>
    Private Function Receive(ByVal stream As IO.Stream, ByRef type As Byte, ByRef message As Byte()) As Boolean
        Dim whole As New IO.MemoryStream(), header(7) As Byte
        Do
            If Not Fill(stream, header) Then Return False
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not Fill(stream, body) Then Return False
            whole.Write(body, 0, body.Length)
            type = header(0)
        Loop Until (header(1) And 1) = 1
        message = whole.ToArray()
        Return True
    End Function

    Private Function Fill(ByVal stream As IO.Stream, ByVal buffer As Byte()) As Boolean
        Dim count As Integer = 0, n As Integer
        Do While count < buffer.Length
            n = stream.Read(buffer, count, buffer.Length - count)
            If n = 0 Then Return False
            count += n
        Loop
        Return True
    End Function

    ''' <summary>Sends an answer as tabular-result packets of at most 4096 bytes, the client's first packet size.</summary>
    Private Sub Send(ByVal stream As IO.Stream, ByVal answer As Byte())
        Dim sent As Integer = 0, id As Byte = 1
        Do
            Dim size As Integer = Math.Min(answer.Length - sent, 4088)
            Dim packet(size + 7) As Byte
            packet(0) = 4 : packet(1) = If(sent + size = answer.Length, 1, 0)
            packet(2) = (size + 8) \ 256 : packet(3) = (size + 8) Mod 256 : packet(6) = id
            Array.Copy(answer, sent, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            sent += size : id = CByte((id + 1) Mod 256)
        Loop While sent < answer.Length
    End Sub
End Module
