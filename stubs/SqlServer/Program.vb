' A stand-in for the SQL Server that Form1 reaches at CSMW, CSMB and CSMI, since none runs here. It listens
' on 127.0.0.1:1433 and speaks only the part of TDS that Mono's SqlClient uses for Form1's calls: PRELOGIN
' (encryption not supported), LOGIN7, and RPC requests for a stored procedure or sp_executesql. The SQL work
' is handed on to SQLite: each catalog is an in-memory database built at start from schema.sql and
' catalogs/<catalog>.sql, and each stored procedure is the SQL in procs/<name>.sql, run with the call's
' parameters bound by name. A result set whose columns are all named @... sets those output parameters.
Module Program
    ReadOnly Folder As String = AppContext.BaseDirectory
    ReadOnly Catalogs As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    ' Latin1_General_CI_AS, the collation of every text value.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Class Parameter
        Public Name As String, Output As Boolean, TypeInfo As Byte(), Value As Object
    End Class

    Sub Main()
        For Each seed In Directory.GetFiles(Path.Combine(Folder, "catalogs"), "*.sql")
            Dim db As New SqliteConnection("Data Source=:memory:")
            db.Open()
            Using cmd = db.CreateCommand()
                cmd.CommandText = File.ReadAllText(Path.Combine(Folder, "schema.sql")) & File.ReadAllText(seed)
                cmd.ExecuteNonQuery()
            End Using
            Catalogs(Path.GetFileNameWithoutExtension(seed)) = db
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Dim stream = client.GetStream(), packetSize = 4096, db As SqliteConnection = Nothing
        Try
            Do
                Dim type As Byte, request = Receive(stream, type)
                Dim reply As New MemoryStream, w As New BinaryWriter(reply)
                Try
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION 15.0.2000, ENCRYPTION not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        ' The user name and password in LOGIN7 are never checked in this stub, so
                        ' any login to a loaded catalog succeeds, unlike SQL Server, which rejects
                        ' wrong credentials.
                        Case &H10 ' LOGIN7: the packet size and the catalog
                            packetSize = BitConverter.ToInt32(request, 8)
                            Dim catalog = Encoding.Unicode.GetString(request, BitConverter.ToUInt16(request, 68), 2 * BitConverter.ToUInt16(request, 70))
                            db = Catalogs(catalog)
                            EnvChange(w, 1, BVarChar(catalog))
                            EnvChange(w, 7, New Byte() {5}.Concat(Collation).ToArray())
                            Dim name = BVarChar("SQL Server stand-in")
                            w.Write(CByte(&HAD)) : w.Write(CUShort(name.Length + 9)) : w.Write(CByte(1))
                            w.Write(request.Skip(4).Take(4).Reverse().ToArray()) : w.Write(name) : w.Write(New Byte() {15, 0, 7, &HD0})
                            EnvChange(w, 4, BVarChar(packetSize.ToString()))
                            Done(w, &HFD, 0, 0)
                        Case &H3
                            Rpc(request, w, db)
                        Case Else
                            ' Message types other than PRELOGIN, LOGIN7 and RPC, such as a plain
                            ' SQL batch, get an error reply in this stub, unlike SQL Server, which
                            ' runs them.
                            Throw New NotSupportedException("TDS message type " & type & " is not served.")
                    End Select
                Catch ex As Exception
                    reply.SetLength(0)
                    Dim text = Encoding.Unicode.GetBytes(ex.Message)
                    ' Every failure is sent as error number 50000, state 1, severity 16 with the
                    ' exception's message, unlike SQL Server, whose error numbers and severities
                    ' depend on the error.
                    w.Write(CByte(&HAA)) : w.Write(CUShort(text.Length + 14)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                    w.Write(CUShort(text.Length \ 2)) : w.Write(text) : w.Write(CShort(0)) : w.Write(0)
                    Done(w, &HFD, 2, 0)
                End Try
                w.Flush()
                Send(stream, reply.ToArray(), packetSize)
            Loop
        Catch ex As IOException ' the client left
        End Try
        client.Close()
    End Sub

    ' Reads one message, joining its packets up to the one marked end of message.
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

    ' Sends a reply in tabular result packets no larger than the agreed packet size.
    Sub Send(stream As Stream, data As Byte(), packetSize As Integer)
        Dim offset = 0
        Do
            Dim size = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, 1, 0})
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

    Sub Rpc(request As Byte(), w As BinaryWriter, db As SqliteConnection)
        Dim r As New BinaryReader(New MemoryStream(request))
        r.BaseStream.Position = r.ReadInt32() ' ALL_HEADERS
        Dim nameLength = r.ReadUInt16(), sql As String = Nothing
        If nameLength <> &HFFFF Then
            sql = File.ReadAllText(Path.Combine(Folder, "procs", Encoding.Unicode.GetString(r.ReadBytes(2 * nameLength)).Trim("["c, "]"c) & ".sql"))
        ElseIf r.ReadUInt16() <> 10 Then
            Throw New NotSupportedException("Only sp_executesql is served by its id.")
        End If
        r.ReadUInt16() ' option flags
        Dim params As New List(Of Parameter)
        While r.BaseStream.Position < request.Length
            Dim p As New Parameter With {.Name = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte())), .Output = (r.ReadByte() And 1) = 1}
            Dim start = CInt(r.BaseStream.Position), type = r.ReadByte()
            ' Only the INTN, NVARCHAR and VARCHAR type layouts are read for a parameter in this
            ' stub, unlike SQL Server, which accepts every TDS parameter type.
            r.ReadBytes(If(type = &HE7 OrElse type = &HA7, 7, 1)) ' NVARCHAR and VARCHAR: length and collation; INTN: length
            p.TypeInfo = request.Skip(start).Take(CInt(r.BaseStream.Position) - start).ToArray()
            If type = &H26 Then
                Dim size = r.ReadByte()
                If size > 0 Then p.Value = CLng(New BigInteger(r.ReadBytes(size)))
            Else
                Dim size = r.ReadUInt16()
                If size <> &HFFFF Then p.Value = If(type = &HA7, Encoding.Latin1, Encoding.Unicode).GetString(r.ReadBytes(size))
            End If
            params.Add(p)
        End While
        If sql Is Nothing Then sql = params(0).Value : params.RemoveRange(0, 2) ' @stmt and @params of sp_executesql

        SyncLock db
            Using cmd = db.CreateCommand()
                cmd.CommandText = sql
                For Each p In params
                    cmd.Parameters.AddWithValue(p.Name, If(p.Value, DBNull.Value))
                Next
                Using reader = cmd.ExecuteReader()
                    Do
                        Dim names = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray()
                        If names.All(Function(n) n.StartsWith("@")) Then
                            If reader.Read() Then
                                For i = 0 To names.Length - 1
                                    Dim name = names(i)
                                    params.Find(Function(p) p.Name = name).Value = reader.GetValue(i)
                                Next
                            End If
                        Else
                            WriteResult(w, reader, names)
                        End If
                    Loop While reader.NextResult()
                End Using
            End Using
        End SyncLock
        ' The return status is always 0 in this stub, unlike SQL Server, which sends the value the
        ' stored procedure returns.
        w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS
        For i = 0 To params.Count - 1
            If params(i).Output Then
                w.Write(CByte(&HAC)) : w.Write(CUShort(i)) : w.Write(BVarChar(params(i).Name)) : w.Write(CByte(1)) : w.Write(0) : w.Write(CShort(1))
                w.Write(params(i).TypeInfo) : WriteValue(w, params(i).TypeInfo, params(i).Value)
            End If
        Next
        Done(w, &HFE, 0, 0)
    End Sub

    ' COLMETADATA, a ROW for each row and DONEINPROC. INTEGER, REAL and DATETIME columns go as INTN, FLTN
    ' and DATETIMN, the others as NVARCHAR(4000).
    Sub WriteResult(w As BinaryWriter, reader As SqliteDataReader, names As String())
        Dim types = names.Select(Function(n, i)
                                     Select Case reader.GetDataTypeName(i).ToUpperInvariant()
                                         Case "INTEGER" : Return New Byte() {&H26, 8}
                                         Case "REAL" : Return New Byte() {&H6D, 8}
                                         Case "DATETIME" : Return New Byte() {&H6F, 8}
                                         Case Else : Return New Byte() {&HE7, &H40, &H1F}.Concat(Collation).ToArray()
                                     End Select
                                 End Function).ToArray()
        w.Write(CByte(&H81)) : w.Write(CUShort(names.Length))
        For i = 0 To names.Length - 1
            w.Write(0) : w.Write(CShort(1)) : w.Write(types(i)) : w.Write(BVarChar(names(i)))
        Next
        Dim rows = 0L
        While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To names.Length - 1
                WriteValue(w, types(i), reader.GetValue(i))
            Next
            rows += 1
        End While
        Done(w, &HFF, &H11, rows)
    End Sub

    Sub WriteValue(w As BinaryWriter, typeInfo As Byte(), value As Object)
        Dim type = typeInfo(0)
        If value Is Nothing OrElse value Is DBNull.Value Then
            If type = &HE7 OrElse type = &HA7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
        ElseIf type = &H26 Then
            w.Write(typeInfo(1)) : w.Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, typeInfo(1))
        ElseIf type = &H6D Then
            w.Write(CByte(8)) : w.Write(Convert.ToDouble(value, Invariant))
        ElseIf type = &H6F Then
            Dim d = Date.Parse(CStr(value), Invariant)
            w.Write(CByte(8)) : w.Write((d.Date - New Date(1900, 1, 1)).Days) : w.Write(CInt(d.TimeOfDay.TotalMilliseconds * 0.3))
        Else
            Dim bytes = If(type = &HA7, Encoding.Latin1, Encoding.Unicode).GetBytes(Convert.ToString(value, Invariant))
            w.Write(CUShort(bytes.Length)) : w.Write(bytes)
        End If
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(newValue.Length + 2)) : w.Write(type) : w.Write(newValue) : w.Write(CByte(0))
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As Short, rows As Long)
        w.Write(token) : w.Write(status) : w.Write(CShort(0)) : w.Write(rows)
    End Sub

    Function BVarChar(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function
End Module
