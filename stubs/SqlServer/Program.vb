' Stand-in for the SQL Server that holds database ZYDATA. It speaks the part of TDS 7.2+ that a
' System.Data.SqlClient connection uses: PRELOGIN (no encryption), LOGIN7 (user sa, any password,
' database ZYDATA) and RPC sp_executesql (a SqlCommand with parameters). Each request is
' evaluated by Tables.vb against the tab-separated table files in the data folder.
' Start: mono SqlServer.exe [--port 1433] [--data <folder>]   (data folder default: ZYDATA beside the exe)
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SqlServer

    ''' <summary>An error the server reports to the client as an ERROR token.</summary>
    Public Class SqlFault
        Inherits Exception
        Public ReadOnly Number As Integer, Severity As Byte
        Public Sub New(number As Integer, severity As Byte, message As String)
            MyBase.New(message)
            Me.Number = number : Me.Severity = severity
        End Sub
    End Class

    Public Module Program
        Const Database As String = "ZYDATA"
        ' SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case-insensitive, sort id 52.
        ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

        Function Main(args As String()) As Integer
            Dim port As Integer = 1433
            Tables.DataFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Database)
            For i As Integer = 0 To args.Length - 1
                Select Case args(i).ToLowerInvariant()
                    Case "--port" : i += 1 : port = CInt(args(i))
                    Case "--data" : i += 1 : Tables.DataFolder = Path.GetFullPath(args(i))
                    Case Else
                        Console.Error.WriteLine("usage: SqlServer.exe [--port N] [--data FOLDER]")
                        Return 2
                End Select
            Next
            ' Listens on the loopback address only, so clients on other machines cannot connect;
            ' SQL Server can listen on the machine's network addresses.
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Console.WriteLine("SqlServer: database {0} on 127.0.0.1:{1}, tables in {2}", Database, port, Tables.DataFolder)
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
                t.Start(client)
            Loop
        End Function

        ' One connection: a request message in, a tabular-result message (type 4) out.
        Sub Serve(state As Object)
            Dim client As TcpClient = CType(state, TcpClient)
            Dim stream As NetworkStream = client.GetStream()
            Dim packetSize As Integer = 4096, loggedIn As Boolean = False
            Try
                Do
                    Dim type As Byte, payload As Byte() = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Dim reply As Byte()
                    Select Case type
                        Case &H12 ' PRELOGIN
                            reply = PreloginReply()
                        Case &H10 ' LOGIN7
                            reply = Login(payload, packetSize, loggedIn)
                        Case &H3 ' RPC
                            If Not loggedIn Then Exit Do
                            reply = Rpc(payload)
                        Case Else
                            reply = Failure(New SqlFault(4002, 16, "The incoming tabular data stream (TDS) protocol stream is incorrect (packet type " & type & ")."), &HFD)
                    End Select
                    Send(stream, reply, packetSize)
                    If type = &H10 AndAlso Not loggedIn Then Exit Do
                Loop
            Catch ex As IOException
            Catch ex As Exception
                Console.WriteLine("SqlServer: connection dropped: " & ex.Message)
            End Try
            client.Close()
        End Sub

        ' Reads packets up to the one marked end-of-message; Nothing when the client has gone.
        Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
            Dim message As New MemoryStream()
            Do
                Dim header As Byte() = ReadExactly(stream, 8)
                If header Is Nothing Then Return Nothing
                type = header(0)
                Dim body As Byte() = ReadExactly(stream, (header(2) * 256 + header(3)) - 8)
                If body Is Nothing Then Return Nothing
                message.Write(body, 0, body.Length)
                If (header(1) And 1) <> 0 Then Return message.ToArray()
            Loop
        End Function

        Function ReadExactly(stream As Stream, count As Integer) As Byte()
            Dim buffer(count - 1) As Byte, have As Integer = 0
            While have < count
                Dim n As Integer = stream.Read(buffer, have, count - have)
                If n <= 0 Then Return Nothing
                have += n
            End While
            Return buffer
        End Function

        ' Writes a tabular-result message, cut into packets of the negotiated size.
        Sub Send(stream As Stream, message As Byte(), packetSize As Integer)
            Dim at As Integer = 0, id As Byte = 1
            Do
                Dim n As Integer = Math.Min(packetSize - 8, message.Length - at)
                Dim last As Boolean = at + n = message.Length
                Dim total As Integer = n + 8
                ' The SPID field in bytes 4 and 5 is always 0 here; SQL Server puts the session's
                ' process id there.
                Dim packet As Byte() = Bytes(CByte(4), CByte(If(last, 1, 0)), CByte(total \ 256), CByte(total Mod 256), CUShort(0), id, CByte(0))
                stream.Write(packet, 0, 8)
                stream.Write(message, at, n)
                at += n : id = CByte((id + 1) Mod 256)
                If last Then Exit Do
            Loop
            stream.Flush()
        End Sub

        ' PRELOGIN answer: options VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS.
        Function PreloginReply() As Byte()
            ' Answering ENCRYPTION 2 (not supported) means no TLS handshake follows, so LOGIN7
            ' arrives unencrypted; SQL Server with default settings encrypts at least the login
            ' packet.
            Dim data As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
            Dim heads As New MemoryStream(), values As New MemoryStream()
            Dim offset As Integer = data.Length * 5 + 1
            For i As Integer = 0 To data.Length - 1
                heads.Write(New Byte() {CByte(i), CByte(offset \ 256), CByte(offset Mod 256), 0, CByte(data(i).Length)}, 0, 5)
                values.Write(data(i), 0, data(i).Length)
                offset += data(i).Length
            Next
            heads.WriteByte(&HFF)
            Return Bytes(heads.ToArray(), values.ToArray())
        End Function

        ' LOGIN7: fixed part of 36 bytes, then (offset, length in characters) pairs for the strings.
        Function Login(p As Byte(), ByRef packetSize As Integer, ByRef loggedIn As Boolean) As Byte()
            Dim field = Function(at As Integer) Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, at), BitConverter.ToUInt16(p, at + 2) * 2)
            Dim user As String = field(40), db As String = field(68)
            If BitConverter.ToInt32(p, 8) >= 512 Then packetSize = Math.Min(BitConverter.ToInt32(p, 8), 32767)
            Console.WriteLine("SqlServer: login {0}, database {1}", user, If(db = "", "(default)", db))
            If Not String.Equals(user, "sa", StringComparison.OrdinalIgnoreCase) Then
                Return Failure(New SqlFault(18456, 14, "Login failed for user '" & user & "'."), &HFD)
            End If
            If db <> "" AndAlso Not String.Equals(db, Database, StringComparison.OrdinalIgnoreCase) Then
                Return Failure(New SqlFault(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed."), &HFD)
            End If
            loggedIn = True
            ' LOGINACK always reports the same TDS version, whatever version the client's LOGIN7
            ' asked for, while SQL Server answers with the version it agreed to use; the old
            ' packet size in the third ENVCHANGE is always 4096 here rather than the previous
            ' size.
            Return Bytes(Token(&HE3, Bytes(CByte(1), BVarChar(Database), BVarChar("master"))),
                         Token(&HE3, Bytes(CByte(7), CByte(5), Collation, CByte(0))),
                         Token(&HE3, Bytes(CByte(4), BVarChar(CStr(packetSize)), BVarChar("4096"))),
                         Token(&HAD, Bytes(CByte(1), New Byte() {&H74, 0, 0, 4}, BVarChar("Microsoft SQL Server"), New Byte() {15, 0, 7, &HD0})),
                         Done(&HFD, 0, 0, 0))
        End Function

        ' RPC: ALL_HEADERS, the procedure (by name, or 0xFFFF and an id; 10 is sp_executesql), option
        ' flags, then parameters (name, status, TYPE_INFO, value). sp_executesql's first two parameters
        ' are the statement and the declarations; the rest are the statement's variables.
        Function Rpc(p As Byte()) As Byte()
            Dim r As New BinaryReader(New MemoryStream(p), Encoding.Unicode)
            Try
                r.BaseStream.Position = r.ReadUInt32()
                Dim nameLength As Integer = r.ReadUInt16(), proc As String
                If nameLength = &HFFFF Then
                    Dim id As Integer = r.ReadUInt16()
                    proc = If(id = 10, "sp_executesql", "procedure id " & id)
                Else
                    proc = New String(r.ReadChars(nameLength))
                End If
                r.ReadUInt16()
                Dim names As New List(Of String), values As New List(Of Object)
                While r.BaseStream.Position < r.BaseStream.Length
                    names.Add(New String(r.ReadChars(r.ReadByte())))
                    ' The status byte is skipped, so a parameter sent as an output parameter never
                    ' gets a RETURNVALUE token back as it would from SQL Server.
                    r.ReadByte()
                    values.Add(ReadValue(r, names.Count))
                End While
                If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not proc.EndsWith(".sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    Throw New SqlFault(2812, 16, "Could not find stored procedure '" & proc & "'.")
                End If
                If values.Count = 0 OrElse Not TypeOf values(0) Is String Then
                    Throw New SqlFault(214, 16, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.")
                End If
                Dim variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                ' Index 1, the parameter declarations, is never parsed; variables are bound by the
                ' names the client sent, with no check against the declarations as SQL Server
                ' makes.
                For i As Integer = 2 To values.Count - 1
                    variables(names(i)) = values(i)
                Next
                Return Answer(CStr(values(0)), variables)
            Catch ex As SqlFault
                Return Failure(ex, &HFE)
            Catch ex As EndOfStreamException
                Return Failure(New SqlFault(8009, 16, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect."), &HFE)
            End Try
        End Function

        ' One RPC parameter value: TYPE_INFO, then the value, for NVARCHAR, the type a SqlParameter of a string is sent as:
        ' maximum length, collation, length, UCS-2 bytes.
        Function ReadValue(r As BinaryReader, index As Integer) As Object
            Dim type As Byte = r.ReadByte()
            If type <> &HE7 Then
                Throw New SqlFault(8009, 16, String.Format("The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter {0}: Data type 0x{1:X2} is not handled by this stand-in.", index, type))
            End If
            r.ReadUInt16() : r.ReadBytes(5)
            Dim n As Integer = r.ReadUInt16()
            If n = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(n))
        End Function

        ' The answer to one statement run by sp_executesql: column metadata (every column NVARCHAR(4000)),
        ' rows, DONEINPROC, RETURNSTATUS 0 and DONEPROC.
        Function Answer(sql As String, variables As Dictionary(Of String, Object)) As Byte()
            Try
                Dim result As Tables.Result = Tables.Run(sql, variables)
                Console.WriteLine("SqlServer: {0}{1} -> {2} row(s)", sql.Trim(),
                                  String.Concat(variables.Select(Function(v) String.Format("  {0}={1}", v.Key, Left(CStr(v.Value), 60)))), result.Rows.Count)
                Dim tokens As New List(Of Byte()) From {Bytes(CByte(&H81), CUShort(result.Columns.Count))}
                For Each c As String In result.Columns
                    tokens.Add(Bytes(0, CUShort(1), CByte(&HE7), CUShort(8000), Collation, BVarChar(c)))
                Next
                For Each row As String() In result.Rows
                    tokens.Add(New Byte() {&HD1})
                    For Each v As String In row
                        ' Text longer than 4000 characters is cut to 4000 here, whereas SQL Server
                        ' returns the whole value of a wider column.
                        tokens.Add(If(v Is Nothing, Bytes(CUShort(&HFFFF)), Bytes(CUShort(Math.Min(v.Length, 4000) * 2), Left(v, 4000))))
                    Next
                Next
                tokens.Add(Done(&HFF, &H11, &HC1, result.Rows.Count))
                tokens.Add(Bytes(CByte(&H79), 0))
                tokens.Add(Done(&HFE, 0, &HE0, 0))
                Return tokens.SelectMany(Function(b) b).ToArray()
            Catch ex As SqlFault
                Console.WriteLine("SqlServer: {0} -> error {1}: {2}", sql.Trim(), ex.Number, ex.Message)
                Return Failure(ex, &HFE)
            End Try
        End Function

        ' ERROR token (number, state, class, message, server, procedure, line), then DONE with the error bit.
        Function Failure(f As SqlFault, doneToken As Byte) As Byte()
            ' State and line number are always 1 and the procedure name is empty, instead of the
            ' values SQL Server would report for the actual error.
            Return Bytes(Token(&HAA, Bytes(f.Number, CByte(1), f.Severity, CUShort(f.Message.Length), f.Message,
                                           BVarChar(Environment.MachineName), BVarChar(""), 1)),
                         Done(doneToken, 2, 0, 0))
        End Function

        Function Done(token As Byte, status As Integer, command As Integer, rows As Long) As Byte()
            Return Bytes(token, CUShort(status), CUShort(command), rows)
        End Function

        Function Token(type As Byte, body As Byte()) As Byte()
            Return Bytes(type, CUShort(body.Length), body)
        End Function

        Function BVarChar(s As String) As Byte()
            Return Bytes(CByte(s.Length), s)
        End Function

        ' Little-endian concatenation: Byte, UShort, Integer, Long, byte arrays, strings as UCS-2.
        Function Bytes(ParamArray parts As Object()) As Byte()
            Dim m As New MemoryStream(), w As New BinaryWriter(m)
            For Each part As Object In parts
                If TypeOf part Is Byte Then
                    w.Write(CByte(part))
                ElseIf TypeOf part Is UShort Then
                    w.Write(CUShort(part))
                ElseIf TypeOf part Is Integer Then
                    w.Write(CInt(part))
                ElseIf TypeOf part Is Long Then
                    w.Write(CLng(part))
                ElseIf TypeOf part Is String Then
                    w.Write(Encoding.Unicode.GetBytes(CStr(part)))
                Else
                    w.Write(CType(part, Byte()))
                End If
            Next
            Return m.ToArray()
        End Function
    End Module
End Namespace
