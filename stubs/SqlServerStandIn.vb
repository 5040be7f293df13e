' Stand-in for SQL Server, used where no SQL Server can be had.
' It answers the SQL Server Browser on UDP 127.0.0.1:1434 and speaks as much TDS on
' TCP 127.0.0.1:1433 as Mono's SqlClient needs, handing each statement unchanged to SQLite.
' The database named at login is the file <data folder>/<name>.db; Windows sign-in is not checked.
' Usage: SqlServerStandIn <data folder>
Module SqlServerStandIn
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Dim DataFolder As String

    Sub Main(args As String())
        DataFolder = args(0)
        Dim browser As New Thread(AddressOf AnswerBrowser) With {.IsBackground = True}
        browser.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, data in " & DataFolder)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim connection As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            connection.Start()
        Loop
    End Sub

    ' Every instance name asked for is answered with the TCP port.
    Sub AnswerBrowser()
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Dim body = Encoding.ASCII.GetBytes("ServerName;localhost;InstanceName;SQLEXPRESS;IsClustered;No;Version;12.0.2000.8;tcp;1433;;")
        Do
            Dim client As IPEndPoint = Nothing
            If udp.Receive(client)(0) <> 4 Then Continue Do
            Dim reply As New List(Of Byte) From {5, CByte(body.Length And 255), CByte(body.Length >> 8)}
            reply.AddRange(body)
            udp.Send(reply.ToArray(), reply.Count, client)
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim packetType As Byte
                    Dim message = ReadMessage(stream, packetType)
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply)
                    ' Any other packet type, such as an attention, is answered with an empty reply
                    ' packet, whereas SQL Server acknowledges an attention with a DONE token that
                    ' has its attention bit set.
                    Select Case packetType
                        Case &H12 ' PRELOGIN: version, and encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 12, 0, 0, 0, 0, 0, 2})
                        Case &H10
                            db = Login(message, w)
                        Case 1 ' SQL batch, behind its ALL_HEADERS
                            Dim start = BitConverter.ToInt32(message, 0)
                            Execute(db, Encoding.Unicode.GetString(message, start, message.Length - start), New Dictionary(Of String, Object), w, &HFD)
                        Case 3
                            ExecuteRpc(db, message, w)
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            End Using
        Catch ex As IOException
        End Try
        db?.Dispose()
    End Sub

    Function ReadMessage(stream As Stream, ByRef packetType As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            packetType = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Sub Send(stream As Stream, data As Byte())
        Dim offset = 0, last = False
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, 1, 0})
            stream.Write(data, offset, size)
            offset += size
        Loop Until last
    End Sub

    Function Login(message As Byte(), w As BinaryWriter) As SqliteConnection
        ' Only the database name is read from the login record; the user name and password are
        ' ignored and never checked, whereas SQL Server refuses a login whose credentials it does
        ' not accept.
        Dim name = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        Dim file = Path.Combine(DataFolder, name & ".db")
        If Not IO.File.Exists(file) Then
            WriteError(w, 4060, "Cannot open database """ & name & """ requested by the login. The login failed.")
            WriteDone(w, &HFD, 2, 0)
            Return Nothing
        End If
        Dim db As New SqliteConnection("Data Source=" & file)
        db.Open()
        ' A julian day number, so that GETDATE()-1 is one day before now.
        db.CreateFunction("GETDATE", Function() DateTime.Now.ToOADate() + 2415018.5)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(1))
                                WriteName(t, name)
                                t.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(New Byte() {7, 5})
                                t.Write(Collation)
                                t.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HAD, Sub(t)
                                t.Write(CByte(1))
                                t.Write(message.Skip(4).Take(4).Reverse().ToArray())
                                WriteName(t, "SQL Server stand-in")
                                t.Write(New Byte() {12, 0, 7, &HD0})
                            End Sub)
        WriteDone(w, &HFD, 0, 0)
        Return db
    End Function

    ' sp_executesql by its proc id: the statement, the parameter list, then the parameters.
    Sub ExecuteRpc(db As SqliteConnection, message As Byte(), w As BinaryWriter)
        Dim p = BitConverter.ToInt32(message, 0) + 6
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While p < message.Length
            Dim name = Encoding.Unicode.GetString(message, p + 1, message(p) * 2)
            p += message(p) * 2 + 3
            ' Only NVARCHAR parameters are read. Any other type throws an IOException, which Serve
            ' catches and then closes the connection without replying, whereas SQL Server accepts
            ' parameters of every type.
            If message(p - 1) <> &HE7 Then Throw New IOException("Unsupported parameter type " & message(p - 1))
            Dim length = BitConverter.ToUInt16(message, p + 7)
            p += 9
            Dim value As Object = Nothing
            If length <> &HFFFF Then value = Encoding.Unicode.GetString(message, p, length) : p += length
            values.Add(New KeyValuePair(Of String, Object)(name, value))
        End While
        ' The proc id is never checked, so every RPC is run as if it were sp_executesql. The first
        ' parameter is the statement, the second (the parameter list) is skipped, and the rest are
        ' bound by name.
        Execute(db, values(0).Value, values.Skip(2).ToDictionary(Function(v) v.Key, Function(v) v.Value), w, &HFF)
        w.Write(CByte(&H79))
        w.Write(0)
        WriteDone(w, &HFE, 0, 0)
    End Sub

    Sub Execute(db As SqliteConnection, sql As String, parameters As Dictionary(Of String, Object), w As BinaryWriter, doneToken As Byte)
        Try
            Using command = db.CreateCommand()
                command.CommandText = sql
                For Each parameter In parameters
                    command.Parameters.AddWithValue(parameter.Key, If(parameter.Value, DBNull.Value))
                Next
                Using reader = command.ExecuteReader()
                    Dim rows As New List(Of Object())
                    Dim declared(reader.FieldCount - 1) As String
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        If rows.Count = 0 Then declared = Enumerable.Range(0, row.Length).Select(Function(i) reader.GetDataTypeName(i)).ToArray()
                        rows.Add(row)
                    End While
                    If reader.FieldCount > 0 Then WriteRows(w, reader, declared, rows)
                    WriteDone(w, doneToken, &H10, If(reader.FieldCount = 0, reader.RecordsAffected, rows.Count))
                End Using
            End Using
        Catch ex As Exception
            ' Every SQLite failure is reported as error 50000 at severity 16, whereas SQL Server
            ' gives each error its own number.
            WriteError(w, 50000, ex.Message)
            WriteDone(w, doneToken, 2, 0)
        End Try
    End Sub

    ' Columns declared DATETIME go as DATETIME, others by their first value: BIGINT, FLOAT or NVARCHAR.
    Sub WriteRows(w As BinaryWriter, reader As SqliteDataReader, declared As String(), rows As List(Of Object()))
        Dim kinds(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(kinds.Length))
        For i = 0 To kinds.Length - 1
            Dim column = i
            Dim first = rows.Select(Function(row) row(column)).FirstOrDefault(Function(v) Not IsDBNull(v))
            kinds(i) = If(UCase(declared(i)).Contains("DATETIME"), &H6F, If(TypeOf first Is Long, &H26, If(TypeOf first Is Double, &H6D, &HE7)))
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(kinds(i))
            If kinds(i) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            WriteName(w, reader.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To kinds.Length - 1
                Dim v = row(i)
                If kinds(i) = &HE7 Then
                    Dim text = If(IsDBNull(v), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                    w.Write(If(text Is Nothing, &HFFFFUS, CUShort(text.Length)))
                    If text IsNot Nothing Then w.Write(text)
                ElseIf IsDBNull(v) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If kinds(i) = &H26 Then
                        w.Write(Convert.ToInt64(v))
                    ElseIf kinds(i) = &H6D Then
                        w.Write(Convert.ToDouble(v))
                    Else
                        Dim time As DateTime = If(TypeOf v Is String, DateTime.Parse(v, CultureInfo.InvariantCulture), DateTime.FromOADate(v - 2415018.5))
                        w.Write(CInt((time.Date - #1/1/1900#).TotalDays))
                        w.Write(CInt(time.TimeOfDay.TotalMilliseconds * 0.3))
                    End If
                End If
            Next
        Next
    End Sub

    Sub WriteError(w As BinaryWriter, number As Integer, text As String)
        WriteToken(w, &HAA, Sub(t)
                                t.Write(number)
                                t.Write(New Byte() {1, 16})
                                t.Write(CUShort(text.Length))
                                t.Write(Encoding.Unicode.GetBytes(text))
                                WriteName(t, "localhost")
                                WriteName(t, "")
                                t.Write(1)
                            End Sub)
    End Sub

    Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Sub WriteToken(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim data As New MemoryStream
        body(New BinaryWriter(data))
        w.Write(token)
        w.Write(CUShort(data.Length))
        w.Write(data.ToArray())
    End Sub

    Sub WriteName(w As BinaryWriter, name As String)
        w.Write(CByte(name.Length))
        w.Write(Encoding.Unicode.GetBytes(name))
    End Sub
End Module
