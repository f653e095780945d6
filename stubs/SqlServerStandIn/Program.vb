' A stand-in for Microsoft SQL Server, for running SQLControl where no SQL Server can be had.
' It listens on 127.0.0.1:6540, speaks the part of TDS 7.4 that SqlClient uses for SQLControl's
' calls (PRELOGIN, LOGIN7, SQL batches and sp_executesql RPCs) and runs every statement on a
' SQLite database file through Microsoft.Data.Sqlite.
' Start: dotnet run --project stubs/SqlServerStandIn -- [database file, default standin.db]
Module Program
    ' The SQL collation (SQL_Latin1_General_CP1_CI_AS), sent at login and with NVARCHAR columns.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Dim DatabasePath As String

    Sub Main(args As String())
        DatabasePath = If(args.Length > 0, args(0), "standin.db")
        Dim listener As New TcpListener(IPAddress.Loopback, 6540)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:6540, database " & DatabasePath)
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    ' Answers one connection's messages until the client closes it.
    Sub Serve(client As TcpClient)
        Using stream = client.GetStream(), db As New SqliteConnection("Data Source=" & DatabasePath)
            db.Open()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION 16.0, ENCRYPTION 2 (not supported), so no TLS follows
                            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: accepted as it comes
                            Send(stream, LoginReply())
                        Case &H1, &H3 ' SQL batch, or RPC of sp_executesql
                            Send(stream, Execute(db, message, type = &H3))
                        Case &H6 ' attention
                            Send(stream, Done(&HFD, &H20, 0))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Reads the packets of one message and returns their joined payload.
    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(payload)
            message.Write(payload)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' Sends a reply as tabular result packets of at most 4096 bytes, the last one marked.
    Sub Send(stream As Stream, reply As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, reply.Length - offset)
            Dim last = offset + size = reply.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0})
            stream.Write(reply, offset, size)
            offset += size
        Loop Until offset = reply.Length
    End Sub

    Function LoginReply() As Byte()
        Dim buffer As New MemoryStream, w As New BinaryWriter(buffer)
        WriteToken(w, &HE3, Sub(t) ' ENVCHANGE 7: the SQL collation
                                t.Write(CByte(7)) : t.Write(CByte(5)) : t.Write(Collation) : t.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HAD, Sub(t) ' LOGINACK: T-SQL, TDS 7.4, program name and version 16.0
                                t.Write(CByte(1)) : t.Write(New Byte() {&H74, 0, 0, 4})
                                WriteName(t, "SqlServerStandIn") : t.Write(New Byte() {16, 0, 0, 0})
                            End Sub)
        w.Write(Done(&HFD, 0, 0))
        Return buffer.ToArray()
    End Function

    ' Runs a SQL batch, or an RPC of sp_executesql with its parameters, on SQLite and returns the
    ' result sets, or SQLite's error, as tokens.
    Function Execute(db As SqliteConnection, message As Byte(), isRpc As Boolean) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim doneToken As Byte = If(isRpc, &HFE, &HFD)
        Dim buffer As New MemoryStream, w As New BinaryWriter(buffer)
        Try
            Dim command = db.CreateCommand()
            If isRpc Then
                If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then Throw New NotSupportedException("Only sp_executesql is supported.")
                r.ReadUInt16() ' option flags
                command.CommandText = ReadParameter(r).Value
                ReadParameter(r) ' the declarations
                While r.BaseStream.Position < message.Length
                    command.Parameters.Add(ReadParameter(r))
                End While
            Else
                command.CommandText = Encoding.Unicode.GetString(message, r.BaseStream.Position, message.Length - r.BaseStream.Position)
            End If
            Using reader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then WriteResultSet(w, reader, doneToken)
                Loop While reader.NextResult()
                w.Write(Done(doneToken, If(reader.RecordsAffected >= 0, &H10, 0), Math.Max(reader.RecordsAffected, 0)))
            End Using
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is NotSupportedException
            buffer.SetLength(0)
            WriteToken(w, &HAA, Sub(t) ' ERROR 50000, state 1, class 16, the message, server, no procedure, line 1
                                    t.Write(50000) : t.Write(CByte(1)) : t.Write(CByte(16))
                                    t.Write(CUShort(ex.Message.Length)) : t.Write(Encoding.Unicode.GetBytes(ex.Message))
                                    WriteName(t, "SqlServerStandIn") : WriteName(t, "") : t.Write(1)
                                End Sub)
            w.Write(Done(doneToken, &H2, 0))
        End Try
        Return buffer.ToArray()
    End Function

    ' Reads one RPC parameter: its name, status and TYPE_INFO, then its value.
    Function ReadParameter(r As BinaryReader) As SqliteParameter
        Dim name = New String(r.ReadChars(r.ReadByte()))
        r.ReadByte() ' status
        Dim type = r.ReadByte()
        Dim value As Object
        Select Case type
            Case &HE7 ' NVARCHAR: maximum length, collation, then the length in bytes (&HFFFF: null)
                Dim max = r.ReadUInt16() : r.ReadBytes(5)
                If max = &HFFFF Then
                    value = ReadPlp(r)
                Else
                    Dim length = r.ReadUInt16()
                    value = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
                End If
            Case &H26, &H6D, &H68, &H6F ' INTN, FLTN, BITN, DATETIMEN: maximum length, then length and bytes
                r.ReadByte()
                value = FixedValue(type, r.ReadBytes(r.ReadByte()))
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
        Return New SqliteParameter(name, If(value, DBNull.Value))
    End Function

    ' An NVARCHAR(MAX) value: its total length (all ones: null), then chunks, each after its
    ' length, up to a zero length.
    Function ReadPlp(r As BinaryReader) As String
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim bytes As New MemoryStream
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Return Encoding.Unicode.GetString(bytes.ToArray())
            bytes.Write(r.ReadBytes(chunk))
        Loop
    End Function

    ' The value of an INTN, FLTN, BITN or DATETIMEN parameter from its bytes; none is null.
    Function FixedValue(type As Byte, b As Byte()) As Object
        If b.Length = 0 Then Return Nothing
        Select Case type
            Case &H68 : Return b(0) <> 0
            Case &H6D : Return If(b.Length = 4, BitConverter.ToSingle(b), BitConverter.ToDouble(b))
            Case &H6F ' days since 1900-01-01, then 1/300 seconds (or minutes for a SMALLDATETIME)
                If b.Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
        End Select
        Select Case b.Length
            Case 1 : Return CLng(b(0))
            Case 2 : Return CLng(BitConverter.ToInt16(b))
            Case 4 : Return CLng(BitConverter.ToInt32(b))
            Case Else : Return BitConverter.ToInt64(b)
        End Select
    End Function

    ' Writes COLMETADATA, one ROW per row and a DONE that counts them. A column is INTN(8) when its
    ' values are integers, FLTN(8) when they are numbers and NVARCHAR(MAX) otherwise.
    Sub WriteResultSet(w As BinaryWriter, reader As SqliteDataReader, doneToken As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim types(reader.FieldCount - 1) As Byte
        For i = 0 To types.Length - 1
            Dim column = i
            Dim present = rows.Select(Function(row) row(column)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
            types(i) = If(present.Count > 0 AndAlso present.All(Function(v) TypeOf v Is Long), &H26,
                       If(present.Count > 0 AndAlso present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), &H6D, &HE7))
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(types.Length))
        For i = 0 To types.Length - 1
            w.Write(0UI) : w.Write(CUShort(1)) : w.Write(types(i)) ' user type, nullable, type
            If types(i) = &HE7 Then
                w.Write(UShort.MaxValue) : w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            WriteName(w, reader.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To types.Length - 1
                If types(i) = &HE7 Then
                    ' PLP: total length in bytes (all ones: null), one chunk, then a zero terminator
                    If TypeOf row(i) Is DBNull Then w.Write(ULong.MaxValue) : Continue For
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(row(i), CultureInfo.InvariantCulture))
                    w.Write(CULng(text.Length))
                    If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                    w.Write(0)
                ElseIf TypeOf row(i) Is DBNull Then
                    w.Write(CByte(0))
                ElseIf types(i) = &H26 Then
                    w.Write(CByte(8)) : w.Write(CLng(row(i)))
                Else
                    w.Write(CByte(8)) : w.Write(CDbl(row(i)))
                End If
            Next
        Next
        w.Write(Done(doneToken, &H11, rows.Count)) ' more results may follow, count valid
    End Sub

    ' A token whose body follows its length: ENVCHANGE, LOGINACK, ERROR.
    Sub WriteToken(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream
        body(New BinaryWriter(buffer))
        w.Write(token) : w.Write(CUShort(buffer.Length)) : w.Write(buffer.ToArray())
    End Sub

    ' B_VARCHAR: the length in characters, then UTF-16.
    Sub WriteName(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ' DONE or DONEPROC: status, current command, row count.
    Function Done(token As Byte, status As Integer, count As Long) As Byte()
        Dim buffer As New MemoryStream, w As New BinaryWriter(buffer)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(0)) : w.Write(count)
        Return buffer.ToArray()
    End Function
End Module
