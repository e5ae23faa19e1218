' Stand-in for SQL Server, for this project only: it listens on 127.0.0.1:1433, speaks the part of
' the TDS protocol that Mono's SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches and
' RPC calls) and hands every request on to PostgreSQL through Npgsql. The PostgreSQL server is
' given as the first argument (a Npgsql connection string without the database); the database of
' the login, in lower case, is the PostgreSQL database.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Module TdsServer

    ' Chinese PRC (LCID 0x0804), case-, kana- and width-insensitive, sort ID 0: code page 936.
    ReadOnly Collation As Byte() = {&H4, &H8, &HD0, &H0, &H0}

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:1433")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Session(client, args(0))
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>One client connection and the PostgreSQL connection that does its work.</summary>
    Class Session
        Private ReadOnly client As TcpClient
        Private ReadOnly stream As NetworkStream
        Private ReadOnly pgServer As String
        Private pg As NpgsqlConnection
        Private packetSize As Integer = 4096

        Sub New(client As TcpClient, pgServer As String)
            Me.client = client
            Me.stream = client.GetStream()
            Me.pgServer = pgServer
        End Sub

        Sub Run()
            Try
                Dim type As Byte
                Dim message = ReadMessage(type)
                While message IsNot Nothing
                    Select Case type
                        Case &H12 : Send(4, PreLoginAnswer())
                        Case &H10 : Send(4, Login(message))
                        Case &H1 : Send(4, Batch(message))
                        Case &H3 : Send(4, Rpc(message))
                        Case &H6 : Send(4, Done(&HFD, &H20, 0, 0))
                    End Select
                    message = ReadMessage(type)
                End While
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            Finally
                If pg IsNot Nothing Then pg.Dispose()
                client.Close()
            End Try
        End Sub

        ' Reads the packets of one message up to the one with the end-of-message bit. The
        ' reset-connection bit of a pooled connection needs nothing here: no session state is kept.
        Private Function ReadMessage(ByRef type As Byte) As Byte()
            Dim body As New MemoryStream
            Dim header(7) As Byte
            Do
                If Not ReadExact(header) Then Return Nothing
                type = header(0)
                Dim payload((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
                If Not ReadExact(payload) Then Return Nothing
                body.Write(payload, 0, payload.Length)
            Loop Until (header(1) And 1) = 1
            Return body.ToArray()
        End Function

        Private Function ReadExact(buffer As Byte()) As Boolean
            Dim done = 0
            While done < buffer.Length
                Dim n = stream.Read(buffer, done, buffer.Length - done)
                If n = 0 Then Return False
                done += n
            End While
            Return True
        End Function

        ' Splits a message into packets of the negotiated size.
        Private Sub Send(type As Byte, data As Byte())
            Dim offset = 0, id = 1
            Do
                Dim n = Math.Min(packetSize - 8, data.Length - offset)
                Dim last = offset + n >= data.Length
                Dim packet(n + 7) As Byte
                packet(0) = type
                packet(1) = If(last, 1, 0)
                packet(2) = CByte((n + 8) >> 8)
                packet(3) = CByte((n + 8) And 255)
                packet(6) = CByte(id And 255)
                Array.Copy(data, offset, packet, 8, n)
                stream.Write(packet, 0, packet.Length)
                offset += n
                id += 1
            Loop Until offset >= data.Length
        End Sub

        ' VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), then the terminator.
        Private Function PreLoginAnswer() As Byte()
            Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                    11, 0, 0, 0, 0, 0, 2, 0, 0}
        End Function

        ' Any login is accepted; the database and packet size of LOGIN7 are taken.
        Private Function Login(message As Byte()) As Byte()
            packetSize = BitConverter.ToInt32(message, 8)
            Dim database = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), 2 * BitConverter.ToUInt16(message, 70))
            pg = New NpgsqlConnection(pgServer & ";Database=" & database.ToLowerInvariant())
            pg.Open()
            Dim w As New BinaryWriter(New MemoryStream)
            EnvChange(w, 1, Unicode(database, True), Unicode("master", True))
            ' Every database reports the same fixed Chinese PRC collation here, unlike SQL Server,
            ' which reports the database's own collation.
            EnvChange(w, 7, Prefixed(Collation), {0})
            w.Write(CByte(&HAD))
            Dim name = Unicode("SqlServerStandIn", True)
            w.Write(CUShort(9 + name.Length))
            w.Write(CByte(1))
            w.Write(New Byte() {&H74, 0, 0, 4})
            w.Write(name)
            w.Write(New Byte() {11, 0, 0, 0})
            EnvChange(w, 4, Unicode(packetSize.ToString(), True), Unicode("4096", True))
            w.Write(Done(&HFD, 0, 0, 0))
            Return ToBytes(w)
        End Function

        Private Function Batch(message As Byte()) As Byte()
            Dim headers = BitConverter.ToInt32(message, 0)
            ' The batch text goes to PostgreSQL as it is, so only SQL that PostgreSQL accepts will
            ' run, unlike SQL Server, which parses T-SQL.
            Dim sql = Encoding.Unicode.GetString(message, headers, message.Length - headers)
            Dim w As New BinaryWriter(New MemoryStream)
            Try
                Using command As New NpgsqlCommand(sql, pg)
                    Using reader = command.ExecuteReader()
                        SendResults(w, reader, &HFD)
                    End Using
                End Using
                w.Write(Done(&HFD, 0, 0, 0))
                Return ToBytes(w)
            Catch ex As Exception
                Return ErrorAnswer(ex, &HFD)
            End Try
        End Function

        ' sp_executesql runs its statement with its named parameters; any other procedure is
        ' called as CALL name(param => value, ...), its output parameters passed as NULL.
        Private Function Rpc(message As Byte()) As Byte()
            Dim r As New BinaryReader(New MemoryStream(message))
            r.BaseStream.Position = r.ReadInt32()
            Dim nameLength = r.ReadUInt16()
            ' A procedure sent by ID is named sp_executesql only for ID 10 and gets an empty name
            ' otherwise, which then fails as a CALL; SQL Server runs each of its numbered system
            ' procedures.
            Dim name = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", ""),
                          Encoding.Unicode.GetString(r.ReadBytes(2 * nameLength)))
            r.ReadUInt16()
            Dim parameters As New List(Of Parameter)
            While r.BaseStream.Position < r.BaseStream.Length
                parameters.Add(New Parameter(r))
            End While

            Dim executeSql = name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)
            Dim w As New BinaryWriter(New MemoryStream)
            Try
                Using command As New NpgsqlCommand("", pg)
                    Dim sql As New StringBuilder
                    If executeSql Then
                        ' The second sp_executesql parameter, the list of parameter declarations,
                        ' is skipped and each parameter's type comes from its own TDS type,
                        ' whereas SQL Server types the parameters by those declarations.
                        sql.Append(parameters(0).Value)
                        For i = 2 To parameters.Count - 1
                            command.Parameters.Add(parameters(i).ForNpgsql(parameters(i).Name.TrimStart("@"c)))
                        Next
                    Else
                        sql.Append("CALL " & name & "(")
                        For i = 0 To parameters.Count - 1
                            If i > 0 Then sql.Append(", ")
                            sql.Append(parameters(i).Name.TrimStart("@"c) & " => ")
                            If parameters(i).Output Then
                                sql.Append("NULL")
                            Else
                                sql.Append("@p" & i)
                                command.Parameters.Add(parameters(i).ForNpgsql("p" & i))
                            End If
                        Next
                        sql.Append(")")
                    End If
                    command.CommandText = sql.ToString()
                    Using reader = command.ExecuteReader()
                        If executeSql Then SendResults(w, reader, &HFF)
                        Dim hasRow = Not executeSql AndAlso reader.FieldCount > 0 AndAlso reader.Read()
                        w.Write(CByte(&H79))
                        w.Write(0)
                        For i = 0 To parameters.Count - 1
                            If parameters(i).Output Then
                                Dim value As Object = Nothing
                                If hasRow Then value = reader.GetValue(reader.GetOrdinal(parameters(i).Name.TrimStart("@"c)))
                                parameters(i).WriteReturnValue(w, i, value)
                            End If
                        Next
                    End Using
                End Using
                w.Write(Done(&HFE, 0, 0, 0))
                Return ToBytes(w)
            Catch ex As Exception
                Return ErrorAnswer(ex, &HFE)
            End Try
        End Function

        ' Each result set as COLMETADATA, ROW tokens and a DONE (or DONEINPROC) with its count.
        ' Whole numbers go back as INTN, everything else as NVARCHAR.
        Private Sub SendResults(w As BinaryWriter, reader As NpgsqlDataReader, doneToken As Byte)
            Do
                If reader.FieldCount > 0 Then
                    w.Write(CByte(&H81))
                    w.Write(CUShort(reader.FieldCount))
                    For i = 0 To reader.FieldCount - 1
                        w.Write(0)
                        w.Write(CUShort(1))
                        Dim size = IntegerSize(reader.GetFieldType(i))
                        If size > 0 Then
                            w.Write(New Byte() {&H26, CByte(size)})
                        Else
                            w.Write(CByte(&HE7))
                            w.Write(CUShort(8000))
                            w.Write(Collation)
                        End If
                        w.Write(Unicode(reader.GetName(i), True))
                    Next
                    Dim count = 0
                    While reader.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To reader.FieldCount - 1
                            Dim size = IntegerSize(reader.GetFieldType(i))
                            If reader.IsDBNull(i) Then
                                If size > 0 Then w.Write(CByte(0)) Else w.Write(UShort.MaxValue)
                            ElseIf size > 0 Then
                                w.Write(CByte(size))
                                w.Write(BitConverter.GetBytes(Convert.ToInt64(reader.GetValue(i))), 0, size)
                            Else
                                w.Write(Unicode(Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture), False))
                            End If
                        Next
                        count += 1
                    End While
                    w.Write(Done(doneToken, &H11, &HC1, count))
                End If
            Loop While reader.NextResult()
        End Sub

        Private Function ErrorAnswer(ex As Exception, doneToken As Byte) As Byte()
            Dim w As New BinaryWriter(New MemoryStream)
            Dim text = Encoding.Unicode.GetBytes(ex.Message)
            Dim server = Unicode("SqlServerStandIn", True)
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + text.Length + server.Length + 1 + 4))
            ' Every error goes back as number 50000, state 1 and severity 16 with PostgreSQL's
            ' message text, unlike SQL Server, which sends each error's own number, state and
            ' severity.
            w.Write(50000)
            w.Write(CByte(1))
            w.Write(CByte(16))
            w.Write(CUShort(text.Length \ 2))
            w.Write(text)
            w.Write(server)
            w.Write(CByte(0))
            w.Write(0)
            w.Write(Done(doneToken, 2, 0, 0))
            Return ToBytes(w)
        End Function
    End Class

    ''' <summary>One RPC parameter: its name, direction, type as the client declared it, and value.</summary>
    Class Parameter
        Public Name As String
        Public Output As Boolean
        Public Value As Object
        Private ReadOnly typeInfo As Byte()

        Sub New(r As BinaryReader)
            Name = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            Output = (r.ReadByte() And 1) = 1
            Dim type = r.ReadByte()
            Select Case type
                Case &H26
                    typeInfo = {type, r.ReadByte()}
                    Dim length = r.ReadByte()
                    If length > 0 Then
                        Dim bytes(7) As Byte
                        r.ReadBytes(length).CopyTo(bytes, 0)
                        If length = 8 Then Value = BitConverter.ToInt64(bytes, 0) Else Value = BitConverter.ToInt32(bytes, 0)
                    End If
                Case &HA7, &HAF, &HE7, &HEF
                    typeInfo = {type}.Concat(r.ReadBytes(7)).ToArray()
                    Dim length = r.ReadUInt16()
                    If length <> &HFFFF Then Value = TextEncoding().GetString(r.ReadBytes(length))
                Case Else
                    ' Only INTN and the character types are read; any other parameter type throws
                    ' before Rpc's Try, so Run closes the whole connection, while SQL Server
                    ' accepts all its types.
                    Throw New NotSupportedException("parameter type " & type)
            End Select
        End Sub

        ' NVarChar is UTF-16; VarChar uses the code page of its collation's LCID.
        Private Function TextEncoding() As Encoding
            If typeInfo(0) = &HE7 OrElse typeInfo(0) = &HEF Then Return Encoding.Unicode
            Dim lcid = typeInfo(3) Or CInt(typeInfo(4)) << 8 Or (CInt(typeInfo(5)) And &HF) << 16
            Return Encoding.GetEncoding(New CultureInfo(lcid).TextInfo.ANSICodePage)
        End Function

        Function ForNpgsql(parameterName As String) As NpgsqlParameter
            Dim type = If(typeInfo(0) = &H26, If(typeInfo(1) = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer), NpgsqlDbType.Text)
            Return New NpgsqlParameter(parameterName, type) With {.Value = If(Value, DBNull.Value)}
        End Function

        ' RETURNVALUE with the type the client declared.
        Sub WriteReturnValue(w As BinaryWriter, ordinal As Integer, result As Object)
            w.Write(CByte(&HAC))
            w.Write(CUShort(ordinal))
            w.Write(Unicode(Name, True))
            w.Write(CByte(1))
            w.Write(0)
            w.Write(CUShort(0))
            w.Write(typeInfo)
            If typeInfo(0) = &H26 Then
                If result Is Nothing OrElse IsDBNull(result) Then
                    w.Write(CByte(0))
                Else
                    w.Write(typeInfo(1))
                    w.Write(BitConverter.GetBytes(Convert.ToInt64(result)), 0, typeInfo(1))
                End If
            ElseIf result Is Nothing OrElse IsDBNull(result) Then
                w.Write(UShort.MaxValue)
            Else
                Dim bytes = TextEncoding().GetBytes(Convert.ToString(result, CultureInfo.InvariantCulture))
                w.Write(CUShort(bytes.Length))
                w.Write(bytes)
            End If
        End Sub
    End Class

    ' UTF-16 text after its length in characters: one byte (B_VARCHAR) or two (US_VARCHAR).
    Function Unicode(text As String, byteLength As Boolean) As Byte()
        Dim bytes = Encoding.Unicode.GetBytes(text)
        Dim length = If(byteLength, New Byte() {CByte(text.Length)}, BitConverter.GetBytes(CUShort(bytes.Length)))
        Return length.Concat(bytes).ToArray()
    End Function

    Function Prefixed(bytes As Byte()) As Byte()
        Return New Byte() {CByte(bytes.Length)}.Concat(bytes).ToArray()
    End Function

    Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Function Done(token As Byte, status As Integer, command As Integer, count As Long) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
        Return ToBytes(w)
    End Function

    Function IntegerSize(type As Type) As Integer
        If type Is GetType(Short) OrElse type Is GetType(Integer) Then Return 4
        If type Is GetType(Long) Then Return 8
        Return 0
    End Function

    Function ToBytes(w As BinaryWriter) As Byte()
        w.Flush()
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function
End Module
