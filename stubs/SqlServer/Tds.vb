' Stands in for Microsoft SQL Server (TDS over loopback) for the program's SQL backup job: the TDS 7.4
' side of one client connection, as [MS-TDS] describes it, with only what SqlClient's
' Open / ExecuteReader / ExecuteNonQuery need.

''' <summary>
''' One client connection: pre-login (no encryption), LOGIN7 checked against the stand-in's user and
''' password, then SQL batches until the client closes.
''' </summary>
Friend Class TdsSession

    ' Packet types of the 8-byte TDS header.
    Private Const SqlBatch As Byte = &H1
    Private Const TabularResult As Byte = &H4
    Private Const Attention As Byte = &H6
    Private Const Login7 As Byte = &H10
    Private Const PreLogin As Byte = &H12

    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    ' The size the client asks for in LOGIN7; answers are cut into packets of this size.
    Private PacketSize As Integer = 4096

    Public Sub New(ByVal Client As TcpClient)
        Me.Client = Client
        Net = Client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim Type As Byte
            Dim Data As Byte() = ReadMessage(Type)
            If Data IsNot Nothing AndAlso Type = PreLogin Then
                Send(PreLoginResponse())
                Data = ReadMessage(Type)
            End If
            If Data Is Nothing OrElse Type <> Login7 OrElse Not Login(Data) Then Return

            Do
                Data = ReadMessage(Type)
                If Data Is Nothing Then Return
                Select Case Type
                    Case SqlBatch
                        Send(SqlServerStandIn.Execute(BatchText(Data)))
                    Case Attention
                        Dim Tokens As New TdsTokens
                        Tokens.Done(TdsTokens.DoneAttention, 0, 0)
                        Send(Tokens.ToArray())
                    Case Else
                        ' No other request type is used by the program's calls.
                        Return
                End Select
            Loop
        Catch ex As IOException
            ' The client dropped the connection.
        Finally
            Client.Close()
        End Try
    End Sub

    ' Pre-login answer: VERSION, ENCRYPTION = 2 (not supported, so nothing is encrypted), INSTOPT,
    ' THREADID (empty), MARS = off. Each option is token, offset and length (big-endian), then 0xFF.
    Private Shared Function PreLoginResponse() As Byte()
        Dim Values As Byte()() = {New Byte() {16, 0, 3, 232, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim Options As New MemoryStream
        Dim Payload As New MemoryStream
        Dim Offset As Integer = Values.Length * 5 + 1
        For i As Integer = 0 To Values.Length - 1
            Options.Write(New Byte() {CByte(i), CByte(Offset >> 8), CByte(Offset And &HFF), 0, CByte(Values(i).Length)}, 0, 5)
            Payload.Write(Values(i), 0, Values(i).Length)
            Offset += Values(i).Length
        Next
        Options.WriteByte(&HFF)
        Payload.WriteTo(Options)
        Return Options.ToArray()
    End Function

    ' LOGIN7: fixed part, then offset/length pairs (in characters) into the record; the user name is at
    ' 40, the password at 44, and bit 0x80 of OptionFlags2 (byte 25) asks for Windows login.
    Private Function Login(ByVal Data As Byte()) As Boolean
        PacketSize = BitConverter.ToInt32(Data, 8)
        Dim WindowsLogin As Boolean = (Data(25) And &H80) <> 0
        Dim LoginUser As String = LoginText(Data, 40, False)
        Dim LoginPassword As String = LoginText(Data, 44, True)

        Dim Tokens As New TdsTokens
        If WindowsLogin OrElse Not LoginUser.Equals(SqlServerStandIn.User, StringComparison.OrdinalIgnoreCase) OrElse LoginPassword <> SqlServerStandIn.Password Then
            Tokens.ErrorToken(18456, 1, 14, "Login failed for user '" & LoginUser & "'.")
            Tokens.Done(TdsTokens.DoneError, 0, 0)
            Send(Tokens.ToArray())
            Return False
        End If

        Tokens.EnvChange(1, "master", "master")
        Tokens.CollationChange()
        Tokens.LoginAck()
        Tokens.EnvChange(4, CStr(PacketSize), "4096")
        Tokens.Done(0, 0, 0)
        Send(Tokens.ToArray())
        Return True
    End Function

    ' The password's bytes are scrambled by the protocol: nibbles swapped, then XOR 0xA5. Undone here
    ' in the opposite order.
    Private Shared Function LoginText(ByVal Data As Byte(), ByVal At As Integer, ByVal Scrambled As Boolean) As String
        Dim Offset As Integer = BitConverter.ToUInt16(Data, At)
        Dim Bytes(BitConverter.ToUInt16(Data, At + 2) * 2 - 1) As Byte
        Array.Copy(Data, Offset, Bytes, 0, Bytes.Length)
        If Scrambled Then
            For i As Integer = 0 To Bytes.Length - 1
                Dim B As Integer = Bytes(i) Xor &HA5
                Bytes(i) = CByte(((B << 4) Or (B >> 4)) And &HFF)
            Next
        End If
        Return Encoding.Unicode.GetString(Bytes)
    End Function

    ' A SQL batch starts with ALL_HEADERS (its total length first); the UCS-2 text follows.
    Private Shared Function BatchText(ByVal Data As Byte()) As String
        Dim HeadersLength As Integer = BitConverter.ToInt32(Data, 0)
        Return Encoding.Unicode.GetString(Data, HeadersLength, Data.Length - HeadersLength)
    End Function

    ' One message: packets up to the one whose status has the end-of-message bit. Nothing when the
    ' client has closed the connection.
    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Do
            Dim Header As Byte() = ReadBytes(8)
            If Header Is Nothing Then Return Nothing
            Type = Header(0)
            Dim Body As Byte() = ReadBytes(Header(2) * 256 + Header(3) - 8)
            If Body Is Nothing Then Return Nothing
            Message.Write(Body, 0, Body.Length)
            If (Header(1) And 1) <> 0 Then Return Message.ToArray()
        Loop
    End Function

    Private Function ReadBytes(ByVal Count As Integer) As Byte()
        Dim Bytes(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim Got As Integer = Net.Read(Bytes, Done, Count - Done)
            If Got = 0 Then Return Nothing
            Done += Got
        End While
        Return Bytes
    End Function

    ' Sends a tabular result, cut into packets of PacketSize; the last one has the end-of-message bit.
    Private Sub Send(ByVal Data As Byte())
        Dim Offset As Integer = 0
        Dim PacketId As Integer = 1
        Do
            Dim Count As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Packet(Count + 7) As Byte
            Packet(0) = TabularResult
            Packet(1) = If(Offset + Count >= Data.Length, CByte(1), CByte(0))
            Packet(2) = CByte((Count + 8) >> 8)
            Packet(3) = CByte((Count + 8) And &HFF)
            Packet(6) = CByte(PacketId And &HFF)
            Buffer.BlockCopy(Data, Offset, Packet, 8, Count)
            Net.Write(Packet, 0, Packet.Length)
            Offset += Count
            PacketId += 1
        Loop While Offset < Data.Length
    End Sub
End Class

''' <summary>
''' Builds a token stream of a TDS 7.4 answer (all numbers little-endian, text UCS-2).
''' </summary>
Friend Class TdsTokens

    ' DONE status bits and the current-command value of a SELECT.
    Public Const DoneError As Integer = &H2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttention As Integer = &H20
    Public Const CmdSelect As Integer = &HC1

    ' SQL_Latin1_General_CP1_CI_AS: LCID 1033 with its compare flags, sort id 52.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Stream As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Stream)

    Public Function ToArray() As Byte()
        Return Stream.ToArray()
    End Function

    ' ENVCHANGE with text values: 1 = database, 4 = packet size.
    Public Sub EnvChange(ByVal Type As Integer, ByVal NewValue As String, ByVal OldValue As String)
        W.Write(CByte(&HE3))
        W.Write(CUShort(3 + 2 * (NewValue.Length + OldValue.Length)))
        W.Write(CByte(Type))
        BVarChar(NewValue)
        BVarChar(OldValue)
    End Sub

    ' ENVCHANGE 7: the server's collation.
    Public Sub CollationChange()
        W.Write(CByte(&HE3))
        W.Write(CUShort(8))
        W.Write(CByte(7))
        W.Write(CByte(Collation.Length))
        W.Write(Collation)
        W.Write(CByte(0))
    End Sub

    ' LOGINACK: SQL interface, TDS 7.4 (big-endian), program name and version 16.0.1000.
    Public Sub LoginAck()
        Const ProgName As String = "Microsoft SQL Server"
        W.Write(CByte(&HAD))
        W.Write(CUShort(10 + 2 * ProgName.Length))
        W.Write(CByte(1))
        W.Write(New Byte() {&H74, 0, 0, &H4})
        BVarChar(ProgName)
        W.Write(New Byte() {16, 0, 3, 232})
    End Sub

    ' ERROR: number, state, class, message, server name, procedure name (empty), line 1.
    Public Sub ErrorToken(ByVal Number As Integer, ByVal State As Integer, ByVal Severity As Integer, ByVal Message As String)
        Dim Server As String = Environment.MachineName
        W.Write(CByte(&HAA))
        W.Write(CUShort(14 + 2 * (Message.Length + Server.Length)))
        W.Write(Number)
        W.Write(CByte(State))
        W.Write(CByte(Severity))
        W.Write(CUShort(Message.Length))
        W.Write(Encoding.Unicode.GetBytes(Message))
        BVarChar(Server)
        BVarChar("")
        W.Write(1)
    End Sub

    ' COLMETADATA of one NVARCHAR(128) column (sysname), not nullable.
    Public Sub NVarCharColumn(ByVal Name As String)
        W.Write(CByte(&H81))
        W.Write(CUShort(1))
        W.Write(0)
        W.Write(CUShort(0))
        W.Write(CByte(&HE7))
        W.Write(CUShort(256))
        W.Write(Collation)
        BVarChar(Name)
    End Sub

    Public Sub NVarCharRow(ByVal Value As String)
        W.Write(CByte(&HD1))
        W.Write(CUShort(2 * Value.Length))
        W.Write(Encoding.Unicode.GetBytes(Value))
    End Sub

    Public Sub Done(ByVal Status As Integer, ByVal CurCmd As Integer, ByVal RowCount As Long)
        W.Write(CByte(&HFD))
        W.Write(CUShort(Status))
        W.Write(CUShort(CurCmd))
        W.Write(RowCount)
    End Sub

    Private Sub BVarChar(ByVal Text As String)
        W.Write(CByte(Text.Length))
        W.Write(Encoding.Unicode.GetBytes(Text))
    End Sub
End Class
