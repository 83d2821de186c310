' Stand-in for SQL Server: listens on a loopback port given on the command line and speaks just
' enough TDS for SqlClient to log in and run statements. It answers the pre-login (no encryption),
' the login and each SQL batch or RPC as a server does, creates nothing, and prints each statement
' and the parameter values that arrive.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program

    Private Const PreLogin As Byte = &H12, Login7 As Byte = &H10, SqlBatch As Byte = &H1, Rpc As Byte = &H3, Reply As Byte = &H4

    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client))
            session.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim type As Byte
            Dim message As Byte() = ReadMessage(stream, type)
            Do While message IsNot Nothing
                Select Case type
                    Case PreLogin
                        ' VERSION at offset 11 (6 bytes), ENCRYPTION at 17: 2 = not supported.
                        Send(stream, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case Login7
                        Send(stream, Concat(LoginAck(), CollationChange(), Done(&HFD)))
                    Case SqlBatch
                        Console.WriteLine("Statement: " & Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message)))
                        Send(stream, Done(&HFD))
                    Case Rpc
                        PrintRpc(New BinaryReader(New MemoryStream(message, HeadersLength(message), message.Length - HeadersLength(message))))
                        Send(stream, Concat({&H79, 0, 0, 0, 0}, Done(&HFE)))
                End Select
                message = ReadMessage(stream, type)
            Loop
        End Using
    End Sub

    ''' <summary>The payload of the packets of one message, Nothing when the client has gone.</summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim count As Integer = 0
        Do While count < buffer.Length
            Dim read As Integer = stream.Read(buffer, count, buffer.Length - count)
            If read = 0 Then Return False
            count += read
        Loop
        Return True
    End Function

    ''' <summary>Sends one reply packet: type, last-packet status, big-endian length, spid, id, window.</summary>
    Private Sub Send(stream As Stream, payload As Byte())
        Dim length As Integer = payload.Length + 8
        stream.Write(Concat({Reply, 1, CByte(length >> 8), CByte(length And &HFF), 0, 0, 1, 0}, payload), 0, length)
    End Sub

    Private Function LoginAck() As Byte()
        Dim name As Byte() = Encoding.Unicode.GetBytes("SqlServer")
        ' Interface T-SQL, TDS 7.4, program name, program version.
        Dim data As Byte() = Concat({1, &H74, 0, 0, 4, CByte(name.Length \ 2)}, name, {15, 0, 0, 0})
        Return Concat({&HAD}, BitConverter.GetBytes(CUShort(data.Length)), data)
    End Function

    ''' <summary>ENVCHANGE type 7: the server's collation, Latin1_General_CI_AS.</summary>
    Private Function CollationChange() As Byte()
        Return {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}
    End Function

    ''' <summary>DONE or DONEPROC with no status and no row count.</summary>
    Private Function Done(token As Byte) As Byte()
        Return Concat({token}, New Byte(11) {})
    End Function

    ''' <summary>Requests other than pre-login and login start with ALL_HEADERS, its length first.</summary>
    Private Function HeadersLength(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    ''' <summary>Prints the procedure of an RPC (sp_executesql carries the statement) and its parameters.</summary>
    Private Sub PrintRpc(reader As BinaryReader)
        Dim nameLength As UShort = reader.ReadUInt16()
        Console.WriteLine("RPC " & If(nameLength = &HFFFF, If(reader.ReadUInt16() = 10, "sp_executesql", "procedure by id"), Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2))))
        reader.ReadUInt16()
        Do While reader.BaseStream.Position < reader.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
            reader.ReadByte()
            Dim value As String = ReadValue(reader)
            If value Is Nothing Then Exit Do
            Console.WriteLine("Parameter " & name & ": " & value)
        Loop
    End Sub

    ''' <summary>A character value as text; Nothing for a type it does not read.</summary>
    Private Function ReadValue(reader As BinaryReader) As String
        Dim type As Byte = reader.ReadByte()
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF
                Dim maxLength As UShort = reader.ReadUInt16()
                reader.ReadBytes(5)
                Dim text As Encoding = If(type >= &HE7, Encoding.Unicode, Encoding.GetEncoding(1252))
                If maxLength <> &HFFFF Then
                    Dim length As UShort = reader.ReadUInt16()
                    Return If(length = &HFFFF, "NULL", text.GetString(reader.ReadBytes(length)))
                End If
                ' Sent in chunks (PLP): total length, then chunks until one of length 0.
                If reader.ReadUInt64() = UInt64.MaxValue Then Return "NULL"
                Dim value As New MemoryStream()
                Dim chunk As Integer = reader.ReadInt32()
                Do While chunk > 0
                    value.Write(reader.ReadBytes(chunk), 0, chunk)
                    chunk = reader.ReadInt32()
                Loop
                Return text.GetString(value.ToArray())
        End Select
        Return Nothing
    End Function

    Private Function Concat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(part) part).ToArray()
    End Function

End Module
