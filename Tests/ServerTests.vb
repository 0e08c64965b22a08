' The service as Main creates it, started once: it answers on UDP 1812 and 1813 of this machine.
' The NAS is 127.0.0.1 with secret "nas-secret"; realm "remote" is proxied to 127.0.0.1:18120.
Public Class ServerTests
    Implements IDisposable

    ''' <summary>
    ''' Exposes the service's protected start and custom-command handlers so the tests can drive it
    ''' directly.
    ''' </summary>
    Private Class Service
        Inherits DrariTor.DrariTor

        Public Sub Start()
            OnStart(Nothing)
        End Sub

        Public Sub Command(ByVal Code As Integer)
            OnCustomCommand(Code)
        End Sub
    End Class

    ''' <summary>
    ''' Shared so that one running service serves every test instance, since each test builds a new
    ''' ServerTests.
    ''' </summary>
    Private Shared Server As Service
    Private Shared LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RADIUS.LOG")
    Private NAS As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

    Public Sub New()
        InstallerTests.InstallOnce()
        ' Dispose empties the tables after each test, so this client row and login are made fresh
        ' for every test.
        BusinessTests.Sql("INSERT INTO Clients (NasIP, Secret) VALUES ('127.0.0.1', 'nas-secret')")
        BusinessTests.NewLogin("ann", 5, 0.6D)
        If Server Is Nothing Then
            ' proxy.txt must exist before Start; the proxied test relies on this realm, port and
            ' secret.
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "proxy.txt"), "# realm server port secret" & vbLf & "remote 127.0.0.1 18120 target-secret" & vbLf)
            Server = New Service
            Server.Start()
        End If
        ' Other tests change the settings and clients: the server reloads both.
        Server.Command(130)
        Server.Command(131)
        ' Port 0 lets the system pick a free port for this test's NAS.
        NAS.Bind(New IPEndPoint(IPAddress.Loopback, 0))
        ' A missing answer then ends in a SocketException after 5 seconds instead of blocking the
        ' test.
        NAS.ReceiveTimeout = 5000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        NAS.Close()
        BusinessTests.EmptyTables()
    End Sub

    ''' <summary>
    ''' Sends with the NAS secret, waits for one datagram of up to 4096 bytes and decodes it with
    ''' the same secret.
    ''' </summary>
    Private Function Send(ByVal Packet As RadiusPacket, ByVal Port As Integer) As RadiusPacket
        Packet.Secret = Text.Encoding.UTF7.GetBytes("nas-secret")
        Packet.SendPacket(NAS, New IPEndPoint(IPAddress.Loopback, Port))
        Dim Data(4095) As Byte
        NAS.Receive(Data)
        Return New RadiusPacket(Data, Packet.Secret)
    End Function

    Private Shared Function Request(ByVal LoginID As String, ByVal Password As String) As RadiusPacket
        ' A random 16-byte request authenticator; identifier 7 must come back in the reply.
        Dim Authenticator(15) As Byte
        Call New Random().NextBytes(Authenticator)
        Dim Packet As New RadiusPacket(PacketType.Access_Request, 7, Authenticator)
        Packet.SetAttrib("User-Name", LoginID)
        Packet.SetAttrib("User-Password", Password)
        Return Packet
    End Function

    <Fact>
    Public Sub AccessRequestIsAcceptedOrRejected()
        Dim Answer As RadiusPacket = Send(Request("ann", "pw"), 1812)
        Assert.Equal(PacketType.Access_Accept, Answer.Code)
        Assert.Equal(7, CInt(Answer.Identifier))
        ' Ann's balance of 5 at 0.60 a minute buys 5 / 0.60 = 8.33 minutes, which is 500 seconds.
        Assert.Equal(500L, CLng(Answer.GetAttribValue("Session-Timeout")))
        Assert.Null(Answer.GetAttribValue("User-Password"))
        Assert.Equal(PacketType.Access_Reject, Send(Request("ann", "wrong"), 1812).Code)
    End Sub

    <Fact>
    Public Sub AccountingStopIsAnsweredAndBills()
        ' Acct-Status-Type 1 is Start and 2 is Stop; both get a response, and the 60 seconds are
        ' billed once.
        For Each Status As Integer In New Integer() {1, 2}
            Dim Packet As RadiusPacket = BusinessTests.NewPacket(PacketType.Accounting_Request, "ann", "Acct-Status-Type", Status, "Acct-Session-Id", "s1", "Acct-Session-Time", 60)
            Assert.Equal(PacketType.Accounting_Response, Send(Packet, 1813).Code)
        Next
        ' One minute at 0.60
        Assert.Equal(4.4D, BusinessTests.Balance("ann"))
    End Sub

    <Fact>
    Public Sub PacketFromUnknownAddressGetsNoAnswer()
        NAS.Close()
        NAS = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        NAS.Bind(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 0))
        NAS.ReceiveTimeout = 1000
        Assert.Throws(Of SocketException)(Function() Send(Request("ann", "pw"), 1812))
    End Sub

    <Fact>
    Public Sub ProxiedRequestReachesTheTargetAndItsAnswerTheNAS()
        Using Target As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' Bound on 18120, the port that proxy.txt names for realm "remote".
            Target.Bind(New IPEndPoint(IPAddress.Loopback, 18120))
            Target.ReceiveTimeout = 5000
            Dim Packet As RadiusPacket = Request("bob@remote", "bobs-pw")
            Packet.Secret = Text.Encoding.UTF7.GetBytes("nas-secret")
            Packet.SendPacket(NAS, New IPEndPoint(IPAddress.Loopback, 1812))

            Dim Data(4095) As Byte
            Dim Proxy As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            ' ReceiveFrom records the server's sending endpoint, so the answer goes back to where
            ' the proxy listens.
            Target.ReceiveFrom(Data, Proxy)
            ' Reading the password with the target's secret shows the server re-encoded it for the
            ' target.
            Dim Forwarded As New RadiusPacket(Data, Text.Encoding.UTF7.GetBytes("target-secret"))
            Assert.Equal("bobs-pw", Forwarded.GetAttribValue("User-Password"))
            ' Reusing the forwarded identifier and authenticator lets the server match this answer
            ' to its request.
            Dim Answer As New RadiusPacket(PacketType.Access_Accept, Forwarded.Identifier, Forwarded.Authenticator)
            Answer.Secret = Forwarded.Secret
            Answer.SetAttrib("Reply-Message", "from the target")
            Answer.SendPacket(Target, Proxy)

            NAS.Receive(Data)
            Dim Relayed As New RadiusPacket(Data, Packet.Secret)
            Assert.Equal(PacketType.Access_Accept, Relayed.Code)
            Assert.Equal("from the target", Relayed.GetAttribValue("Reply-Message"))
            ' The relayed answer is signed for the NAS: MD5 of it with the request's authenticator and the NAS's secret
            Dim Signed(Data(2) * 256 + Data(3) - 1) As Byte
            ' Only the bytes the length field counts are copied (bytes 2 and 3, e.g. 0 and 42 give
            ' 42), and the request authenticator then replaces bytes 4 to 19.
            Array.Copy(Data, Signed, Signed.Length)
            Packet.Authenticator.CopyTo(Signed, 4)
            Dim Expected() As Byte = System.Security.Cryptography.MD5.Create.ComputeHash(ByteUtils.MergeArrays(Signed, Packet.Secret))
            Assert.Equal(Expected, Relayed.Authenticator)
        End Using
    End Sub

    <Fact>
    Public Sub CommandsReloadClientsAndDictionaryAndRemoveTheLog()
        ' Commands 131 and 133 must rebuild the emptied clients and dictionary.
        Settings.Clients = New ClientsCollection
        Server.Command(131)
        Assert.NotNull(Settings.Clients.GetClient("127.0.0.1"))
        Dictionary.Radius.Clear()
        Server.Command(133)
        Assert.NotNull(Dictionary.GetAttrib("User-Name"))

        Dim Listener As New TextWriterTraceListener(LogFile)
        Trace.Listeners.Add(Listener)
        Try
            Trace.WriteLine("before")
            Trace.Flush()
            Assert.True(File.Exists(LogFile))
            Server.Command(134)
            ' Command 134 deletes the log, and text written afterwards must land in a new file
            ' that holds only that text.
            Assert.False(File.Exists(LogFile))
            Trace.WriteLine("after")
            Trace.Flush()
            Assert.Equal("after", File.ReadAllText(LogFile).Trim)
        Finally
            Trace.Listeners.Remove(Listener)
            Listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TraceListenerKeepsWritePiecesInOneErrorRecord()
        ' Write pieces are held until WriteLine, so these four calls yield two Errors rows.
        Dim Listener As New DrariTor.DB_Trace_Listener("Database")
        Listener.Write("first ")
        Listener.Write("second ")
        Listener.WriteLine("end")
        Listener.WriteLine("next")
        Assert.Equal(2, CInt(BusinessTests.Sql("SELECT COUNT(*) FROM Errors")))
        Assert.Equal(1, CInt(BusinessTests.Sql("SELECT COUNT(*) FROM Errors WHERE Message = 'first second end'")))
    End Sub
End Class
