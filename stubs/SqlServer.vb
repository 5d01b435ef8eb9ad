' Stand-in for SQL Server, for trying WAUpload where none can be had: it speaks the part of TDS 7.4 that
' SqlClient uses on 127.0.0.1:14330 and hands the SQL to SQLite, one file <database>.db a database in the
' data folder named at its start. Any user and password is taken. It also starts the web API stand-in (WebApi.vb).
Imports System.Net.Sockets
Imports Microsoft.Data.Sqlite

Module SqlServer
    Sub Main(args As String())
        Dim dataFolder = If(args.Length > 0, args(0), "data")
        Directory.CreateDirectory(dataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, 14330)
        listener.Start()
        WebApi.Start()
        Console.WriteLine("ready")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() Serve(client, dataFolder))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient, dataFolder As String)
        Dim db As SqliteConnection = Nothing
        Try
            Using client
                Dim s = client.GetStream()
                Do
                    Dim type As Byte
                    Dim msg = ReadMessage(s, type)
                    Select Case type
                        Case &H12 ' pre-login: version 16.0, encryption not supported
                            Send(s, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7
                            Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), 2 * BitConverter.ToUInt16(msg, 70))
                            If name = "" Then name = "master"
                            db = New SqliteConnection("Data Source=" & Path.Combine(dataFolder, name & ".db"))
                            db.Open()
                            Send(s, Tokens(Sub(w)
                                               Token(w, &HE3, Sub(b)
                                                                  b.Write(CByte(1)) : BVarChar(b, name) : BVarChar(b, "")
                                                              End Sub)
                                               Token(w, &HE3, Sub(b) b.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}))
                                               Token(w, &HAD, Sub(b)
                                                                  b.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(b, "Stub SQL Server") : b.Write(&H10000000)
                                                              End Sub)
                                               Done(w, 0, 0)
                                           End Sub))
                        Case &H1 ' SQL batch after ALL_HEADERS
                            Dim start = BitConverter.ToInt32(msg, 0)
                            Send(s, Execute(db, Encoding.Unicode.GetString(msg, start, msg.Length - start), New List(Of SqliteParameter)))
                        Case &H3 ' RPC: sp_executesql
                            Dim values = ReadRpc(msg)
                            ' The procedure named in the call is never read, so any RPC runs as
                            ' sp_executesql with its first value as the statement, unlike SQL
                            ' Server, which runs the procedure named.
                            Send(s, Execute(db, values(0).Value, values.Skip(2).ToList()))
                        ' Requests such as transaction manager requests or attention get only an
                        ' empty DONE here, whereas SQL Server begins or commits the transaction or
                        ' cancels the running batch.
                        Case Else
                            Send(s, Tokens(Sub(w) Done(w, 0, 0)))
                    End Select
                Loop
            End Using
        Catch ex As Exception ' the client has gone, or sent what this stand-in does not read
        Finally
            db?.Dispose()
        End Try
    End Sub

    Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            s.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' Answers as packets of at most 4096 bytes, the last one marked end of message.
    Sub Send(s As Stream, data As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - pos)
            s.Write(New Byte() {4, If(pos + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id Mod 256, 0})
            s.Write(data, pos, n)
            pos += n
            id += 1
        Loop Until pos = data.Length
    End Sub

    ' The parameters of an RPC call, nvarchar only: the statement, the parameter list, then the named values.
    Function ReadRpc(msg As Byte()) As List(Of SqliteParameter)
        Dim p = BitConverter.ToInt32(msg, 0)
        Dim nameLength = BitConverter.ToUInt16(msg, p)
        p += If(nameLength = &HFFFF, 4, 2 + 2 * nameLength) + 2
        Dim values As New List(Of SqliteParameter)
        While p < msg.Length
            Dim name = Encoding.Unicode.GetString(msg, p + 1, 2 * msg(p))
            p += 1 + 2 * msg(p) + 1
            If msg(p) <> &HE7 Then Throw New NotSupportedException("parameter type " & msg(p))
            Dim maxLength = BitConverter.ToUInt16(msg, p + 1)
            p += 8
            Dim value As New MemoryStream
            Dim isNull As Boolean
            If maxLength = &HFFFF Then ' PLP: total length, then chunks until one of length 0
                isNull = BitConverter.ToUInt64(msg, p) = ULong.MaxValue
                p += 8
                Do Until isNull
                    Dim chunk = BitConverter.ToInt32(msg, p)
                    value.Write(msg, p + 4, chunk)
                    p += 4 + chunk
                    If chunk = 0 Then Exit Do
                Loop
            Else
                Dim length = BitConverter.ToUInt16(msg, p)
                isNull = length = &HFFFF
                If Not isNull Then value.Write(msg, p + 2, length) : p += length
                p += 2
            End If
            values.Add(New SqliteParameter(name, If(isNull, DBNull.Value, Encoding.Unicode.GetString(value.ToArray()))))
        End While
        Return values
    End Function

    ' Runs T-SQL on SQLite: getdate(), dateadd(hour, n, column) and statements with no separator are translated.
    Function Execute(db As SqliteConnection, sql As String, parameters As List(Of SqliteParameter)) As Byte()
        sql = Regex.Replace(sql, "getdate\(\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "dateadd\(\s*hour\s*,\s*(-?\d+)\s*,\s*(\w+)\s*\)", "datetime($2,'$1 hours')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql.Trim(), "\s+(?=(insert|delete|update)\s)", ";", RegexOptions.IgnoreCase)
        Return Tokens(Sub(w)
                          Try
                              Using command = db.CreateCommand()
                                  command.CommandText = sql
                                  command.Parameters.AddRange(parameters)
                                  Using r = command.ExecuteReader()
                                      Dim rows = 0
                                      If r.FieldCount > 0 Then
                                          w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
                                          For i = 0 To r.FieldCount - 1 ' nvarchar(max), nullable
                                              ' Every column is described as nullable
                                              ' nvarchar(max) and every value is sent as text,
                                              ' whereas SQL Server describes each column by its
                                              ' declared type.
                                              w.Write(0) : w.Write(CUShort(1)) : w.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
                                              BVarChar(w, r.GetName(i))
                                          Next
                                          While r.Read()
                                              w.Write(CByte(&HD1))
                                              For i = 0 To r.FieldCount - 1
                                                  If r.IsDBNull(i) Then w.Write(ULong.MaxValue) : Continue For
                                                  Dim value = Encoding.Unicode.GetBytes(r.GetString(i))
                                                  w.Write(CULng(value.Length))
                                                  If value.Length > 0 Then w.Write(value.Length) : w.Write(value)
                                                  w.Write(0)
                                              Next
                                              rows += 1
                                          End While
                                      End If
                                      Done(w, &H10, If(r.FieldCount > 0, rows, r.RecordsAffected))
                                  End Using
                              End Using
                          Catch ex As Exception
                              ' Every failure is reported as error 50000 with severity 16 and the
                              ' SQLite message, whereas SQL Server gives each error its own number
                              ' and severity.
                              Token(w, &HAA, Sub(b)
                                                 b.Write(50000) : b.Write(New Byte() {1, 16}) : b.Write(CUShort(ex.Message.Length))
                                                 b.Write(Encoding.Unicode.GetBytes(ex.Message)) : BVarChar(b, "stub") : BVarChar(b, "") : b.Write(1)
                                             End Sub)
                              Done(w, 2, 0)
                          End Try
                      End Sub)
    End Function

    Function Tokens(write As Action(Of BinaryWriter)) As Byte()
        Dim buffer As New MemoryStream
        write(New BinaryWriter(buffer, Encoding.Unicode))
        Return buffer.ToArray()
    End Function

    Sub Token(w As BinaryWriter, type As Byte, write As Action(Of BinaryWriter))
        Dim body = Tokens(write)
        w.Write(type) : w.Write(CUShort(body.Length)) : w.Write(body)
    End Sub

    Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Sub Done(w As BinaryWriter, status As UShort, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub
End Module
