' Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server on 127.0.0.1 that hands each
' statement, with its parameters, to MariaDB through MySqlConnector. It speaks only what Mono's SqlClient
' needs for this project's calls: PRELOGIN (no encryption), LOGIN7 (always accepted), SQL batches, RPC
' sp_executesql with NVARCHAR, VARCHAR, INT and DATETIME parameters, results as COLMETADATA/ROW/DONE
' tokens, and MariaDB's errors as ERROR tokens.
' Usage: TdsStandin <port> <MariaDB connection string> <schema file, loaded when the database is new>
Module Program

    Const PacketSize As Integer = 4096
    Dim mariaDb As String
    Dim cp932 As Encoding

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        cp932 = Encoding.GetEncoding(932)
        mariaDb = args(1)
        LoadSchema(args(2))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("TDS stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    ' Creates the database and loads the schema into it when it has no tables yet
    Sub LoadSchema(file As String)
        Dim cs As New MySqlConnectionStringBuilder(mariaDb)
        Dim name = cs.Database
        cs.Database = ""
        Using db As New MySqlConnection(cs.ConnectionString)
            db.Open()
            Call New MySqlCommand("CREATE DATABASE IF NOT EXISTS `" & name & "` CHARACTER SET utf8mb4", db).ExecuteNonQuery()
            db.ChangeDatabase(name)
            If New MySqlCommand("SHOW TABLES", db).ExecuteScalar() Is Nothing Then
                Call New MySqlCommand(ToMariaDb(IO.File.ReadAllText(file)), db).ExecuteNonQuery()
            End If
        End Using
    End Sub

    ' What MariaDB spells otherwise than T-SQL
    Function ToMariaDb(sql As String) As String
        ' Unlike SQL Server, which runs T-SQL as written, every statement reaches MariaDB with
        ' only IDENTITY(1,1) rewritten, so any other T-SQL-only syntax works here only if MariaDB
        ' also accepts it.
        Return Regex.Replace(sql, "\bIDENTITY\s*\(\s*1\s*,\s*1\s*\)", "AUTO_INCREMENT", RegexOptions.IgnoreCase)
    End Function

    Sub Serve(client As TcpClient)
        Using stream = client.GetStream(), db As New MySqlConnection(mariaDb)
            Try
                db.Open()
                Do
                    Dim type As Byte
                    Dim msg = ReadMessage(stream, type)
                    If msg Is Nothing Then Exit Do
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply, Encoding.Unicode)
                    Select Case type
                        Case &H12 ' PRELOGIN: version 15.0, encryption not supported, no MARS
                            ' This reply is the same whatever the client's PRELOGIN asked for,
                            ' where SQL Server answers each requested option.
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 255, 15, 0, 7, 208, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            Login(w)
                        Case &H1 ' SQL batch
                            Dim r = Payload(msg)
                            Execute(db, Encoding.Unicode.GetString(r.ReadBytes(msg.Length)), New List(Of MySqlParameter), w, &HFD)
                            Done(w, &HFD, 0, 0)
                        Case &H3 ' RPC: sp_executesql only
                            Rpc(db, Payload(msg), w)
                    End Select
                    WriteMessage(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim msg As New MemoryStream
        Dim head(7) As Byte
        Do
            If s.ReadAtLeast(head, 8, False) < 8 Then Return Nothing
            type = head(0)
            Dim body(head(2) * 256 + head(3) - 9) As Byte
            s.ReadExactly(body)
            msg.Write(body)
        Loop Until (head(1) And 1) = 1
        Return msg.ToArray()
    End Function

    Sub WriteMessage(s As Stream, data As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos)
            Dim last = pos + n = data.Length
            s.Write(New Byte() {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}.Concat(data.Skip(pos).Take(n)).ToArray())
            pos += n
            id += 1
        Loop Until pos = data.Length
    End Sub

    ' A reader past the ALL_HEADERS that open batches and RPCs
    Function Payload(msg As Byte()) As BinaryReader
        Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        Return r
    End Function

    Sub Login(w As BinaryWriter)
        EnvChange(w, 1, BVarChar("master"), BVarChar("master"))
        EnvChange(w, 7, New Byte() {5, &H11, &H4, &H10, 0, 0}, New Byte() {0}) ' collation: Japanese (LCID 0x0411), case-insensitive
        EnvChange(w, 4, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()))
        Dim ack As New MemoryStream
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, 4})
        ack.Write(BVarChar("TDS stand-in"))
        ack.Write(New Byte() {15, 0, 7, 208})
        Token(w, &HAD, ack.ToArray())
        Done(w, &HFD, 0, 0)
    End Sub

    Sub Rpc(db As MySqlConnection, r As BinaryReader, w As BinaryWriter)
        If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then Throw New NotSupportedException("only sp_executesql is served")
        r.ReadUInt16()
        Dim sql As String = Nothing
        Dim params As New List(Of MySqlParameter)
        Dim i = 0
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            Dim value = ReadValue(r)
            If i = 0 Then sql = value
            ' The second sp_executesql argument, the parameter declarations, is skipped: values
            ' keep the types they were sent with, where SQL Server would convert them to the
            ' declared types.
            If i >= 2 Then params.Add(New MySqlParameter(name, value))
            i += 1
        End While
        Execute(db, sql, params, w, &HFF)
        Done(w, &HFE, 0, 0)
    End Sub

    Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7, &HA7 ' NVARCHAR, VARCHAR: max length, collation, length, bytes
                r.ReadBytes(7)
                Dim n = r.ReadUInt16()
                If n = &HFFFF Then Return DBNull.Value
                Return If(type = &HE7, Encoding.Unicode, cp932).GetString(r.ReadBytes(n))
            Case &H26 ' INTN
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return r.ReadByte()
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6F ' DATETIMN: days since 1900-01-01, 1/300 seconds
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Dim days = r.ReadInt32()
                Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(r.ReadUInt32() * 10 / 3)
        End Select
        Throw New NotSupportedException("TDS type " & type)
    End Function

    ' Runs the statements and writes their results; done is DONE (batch) or DONEINPROC (RPC)
    Sub Execute(db As MySqlConnection, sql As String, params As List(Of MySqlParameter), w As BinaryWriter, doneToken As Byte)
        Try
            Using cmd As New MySqlCommand(ToMariaDb(sql), db)
                cmd.Parameters.AddRange(params.ToArray())
                Using rdr = cmd.ExecuteReader()
                    Dim affected = 0
                    Do
                        Dim count = 0
                        If rdr.FieldCount > 0 Then
                            ColMetadata(w, rdr)
                            While rdr.Read()
                                Row(w, rdr)
                                count += 1
                            End While
                        Else
                            count = Math.Max(rdr.RecordsAffected, 0) - affected
                            affected += count
                        End If
                        Done(w, doneToken, &H11, count) ' more, count
                    Loop While rdr.NextResult()
                End Using
            End Using
        Catch ex As MySqlException
            Dim e As New MemoryStream
            Dim ew As New BinaryWriter(e, Encoding.Unicode)
            ' The error number and message are MariaDB's, so a client sees MariaDB codes where SQL
            ' Server would send its own.
            ew.Write(ex.Number)
            ew.Write(CByte(1))
            ew.Write(CByte(16))
            ew.Write(CUShort(ex.Message.Length))
            ew.Write(ex.Message.ToCharArray())
            ew.Write(BVarChar("TDS stand-in"))
            ew.Write(CByte(0))
            ew.Write(1)
            Token(w, &HAA, e.ToArray())
            Done(w, doneToken, &H2, 0) ' error
        End Try
    End Sub

    ' Integers as INTN, dates as DATETIMN, everything else as NVARCHAR
    Function TdsType(t As Type) As Byte
        If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(UInteger) OrElse t Is GetType(ULong) OrElse t Is GetType(SByte) OrElse t Is GetType(Byte) Then Return &H26
        If t Is GetType(DateTime) Then Return &H6F
        Return &HE7
    End Function

    Sub ColMetadata(w As BinaryWriter, rdr As MySqlDataReader)
        w.Write(CByte(&H81))
        w.Write(CUShort(rdr.FieldCount))
        For c = 0 To rdr.FieldCount - 1
            w.Write(0)
            w.Write(CUShort(1)) ' nullable
            Dim type = TdsType(rdr.GetFieldType(c))
            w.Write(type)
            Select Case type
                ' Types follow the .NET type MariaDB reports, not the declared column type:
                ' Integer gives a 4-byte INT, every other integer an 8-byte BIGINT, and decimals
                ' or bits go out as NVARCHAR text, where SQL Server would send their own types.
                Case &H26 : w.Write(CByte(If(rdr.GetFieldType(c) Is GetType(Integer), 4, 8)))
                Case &H6F : w.Write(CByte(8))
                Case Else : w.Write(New Byte() {&H40, &H1F, &H11, &H4, &H10, 0, 0}) ' 8000 bytes, Japanese collation
            End Select
            w.Write(BVarChar(rdr.GetName(c)))
        Next
    End Sub

    Sub Row(w As BinaryWriter, rdr As MySqlDataReader)
        w.Write(CByte(&HD1))
        For c = 0 To rdr.FieldCount - 1
            Dim value = rdr.GetValue(c)
            Dim type = TdsType(rdr.GetFieldType(c))
            If IsDBNull(value) Then
                If type = &HE7 Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
            ElseIf type = &H26 AndAlso rdr.GetFieldType(c) Is GetType(Integer) Then
                w.Write(CByte(4))
                w.Write(CInt(value))
            ElseIf type = &H26 Then
                w.Write(CByte(8))
                w.Write(CLng(value))
            ElseIf type = &H6F Then
                Dim d As DateTime = value
                w.Write(CByte(8))
                w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CInt(d.TimeOfDay.TotalMilliseconds * 3 / 10))
            Else
                Dim s = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                w.Write(CUShort(s.Length * 2))
                w.Write(s.ToCharArray())
            End If
        Next
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As UShort, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        Token(w, &HE3, New Byte() {type}.Concat(newValue).Concat(oldValue).ToArray())
    End Sub

    Sub Token(w As BinaryWriter, token As Byte, body As Byte())
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Function BVarChar(s As String) As Byte()
        Return New Byte() {s.Length}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

End Module
