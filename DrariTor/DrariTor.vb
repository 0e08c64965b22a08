Imports BusLayer

'Служба RADIUS: принимает пакеты на портах 1812 и 1813 и передаёт их Business
Public Class DrariTor
    Inherits ServiceBase

    ''' <summary>
    ''' Kept so OnStop can dispose every timer and close every socket opened here.
    ''' </summary>
    Private Sockets As New ArrayList
    Private Timers As New ArrayList
    'Прокси: область (user@realm) -> ProxyTarget
    Private Proxies As New Hashtable

    Private Class ProxyTarget
        Public Server As IPEndPoint
        Public Secret As String
    End Class

    Shared Sub Main()
        ServiceBase.Run(New DrariTor)
    End Sub

    Public Sub New()
        ServiceName = "DrariTor"
    End Sub

    ''' <summary>
    ''' Dictionary, configuration, clients and proxies are all loaded before the sockets open, so
    ''' the first packets are parsed and matched against them.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dictionary.Load()
        Dim B As New Business
        B.LoadConfig()
        Settings.Clients = B.LoadClients()
        LoadProxy()
        Listen(1812)
        Listen(1813)
        ' Both timers first fire one minute after start, then repeat at the interval Minutes reads
        ' from the application settings.
        Timers.Add(New Timer(AddressOf B.ScheduledMaintenance, Nothing, 60000, Minutes("MaintenanceMinutes")))
        Timers.Add(New Timer(AddressOf B.NotifyByEmail, Nothing, 60000, Minutes("NotifyMinutes")))
    End Sub

    Protected Overrides Sub OnStop()
        For Each T As Timer In Timers
            T.Dispose()
        Next
        For Each S As Socket In Sockets
            S.Close()
        Next
        Timers.Clear()
        Sockets.Clear()
    End Sub

    ''' <summary>
    ''' Codes 130 to 136 reload parts of the configuration or run the scheduled jobs at once,
    ''' without restarting the service.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(ByVal Command As Integer)
        Dim B As New Business
        Select Case Command
            Case 130
                B.LoadConfig()
            Case 131
                Settings.Clients = B.LoadClients()
            Case 132
                LoadProxy()
            Case 133
                Dictionary.Load()
            Case 134
                'Файл журнала закрывается; следующая запись создаёт новый
                For Each L As TraceListener In Trace.Listeners
                    If TypeOf L Is TextWriterTraceListener Then L.Close()
                Next
                ' The log file is deleted after its listeners are closed, so the next write starts
                ' a new file.
                File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RADIUS.LOG"))
            Case 135
                B.NotifyByEmail(Nothing)
            Case 136
                B.ScheduledMaintenance(Nothing)
        End Select
    End Sub

    Private Function Minutes(ByVal Key As String) As Integer
        ' The setting is in minutes and the timer wants milliseconds, e.g. "5" becomes 300000.
        Return CInt(System.Configuration.ConfigurationManager.AppSettings(Key)) * 60000
    End Function

    'Файл прокси: строки "область сервер порт секрет", # - комментарий
    Private Sub LoadProxy()
        ' Realms match case-insensitively; the table is built aside and swapped in at the end, so
        ' lookups never see a half-loaded table.
        Dim NewProxies As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Dim FileName As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "proxy.txt")
        If File.Exists(FileName) Then
            For Each Line As String In File.ReadAllLines(FileName)
                Dim Parts() As String = Line.Split(New Char() {" "c, Chr(9)}, StringSplitOptions.RemoveEmptyEntries)
                If Parts.Length = 4 AndAlso Not Parts(0).StartsWith("#") Then
                    Dim Target As New ProxyTarget
                    ' Only the first address DNS returns for the host is used.
                    Target.Server = New IPEndPoint(Dns.GetHostAddresses(Parts(1))(0), CInt(Parts(2)))
                    Target.Secret = Parts(3)
                    ' A later line for the same realm replaces the earlier one.
                    NewProxies(Parts(0)) = Target
                End If
            Next
        End If
        Proxies = NewProxies
    End Sub

    Private Sub Listen(ByVal Port As Integer)
        Dim S As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        S.Bind(New IPEndPoint(IPAddress.Any, Port))
        Sockets.Add(S)
        ' Each port gets its own background thread blocking in ReceiveFrom, so the threads do not
        ' keep the process alive at shutdown.
        Dim T As New Thread(AddressOf Receive)
        T.IsBackground = True
        T.Start(S)
    End Sub

    Private Sub Receive(ByVal State As Object)
        Dim S As Socket = State
        ' The buffer is reused for every datagram, which works because HandlePacket finishes
        ' before the next receive.
        Dim Data(4095) As Byte
        Do
            Dim Remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Try
                ' Closing the socket in OnStop makes this call throw, which ends the thread.
                S.ReceiveFrom(Data, Remote)
            Catch e As Exception
                'Сокет закрыт при остановке службы
                Exit Do
            End Try
            Try
                ' An error in one packet is logged and the loop goes on with the next datagram.
                HandlePacket(Data, S, Remote)
            Catch e As Exception
                Trace.WriteLineIf(Settings.LogMode.TraceError, vbNewLine & Now & " : Error processing packet from " & Remote.ToString & Tools.GetAllErrorMessages(e))
            End Try
        Loop
    End Sub

    Private Sub HandlePacket(ByVal Data As Byte(), ByVal S As Socket, ByVal Remote As IPEndPoint)
        Dim Client As ClientInfo = Settings.Clients.GetClient(Remote.Address.ToString)
        If Client Is Nothing Then
            Trace.WriteLineIf(Settings.LogMode.TraceWarning, vbNewLine & Now & " : Packet from unknown client " & Remote.Address.ToString & " was dropped.")
            Exit Sub
        End If
        ' The shared secret is turned into bytes with UTF-7, as Forward does for the realm
        ' server's secret.
        Dim Packet As New RadiusPacket(Data, Text.Encoding.UTF7.GetBytes(Client.Secret))
        Dim B As New Business

        Dim UserName As String = CStr(Packet.GetAttribValue("User-Name"))
        If UserName <> "" AndAlso UserName.IndexOf("@") <> -1 Then
            ' The realm is the text after the first "@", e.g. "bob@corp" gives "corp"; a realm
            ' with no proxy entry is handled locally.
            Dim Target As ProxyTarget = Proxies(UserName.Substring(UserName.IndexOf("@") + 1))
            If Target IsNot Nothing Then
                Forward(Packet, Target, B, S, Remote)
                Exit Sub
            End If
        End If

        Dim ReplyType As PacketType
        Select Case Packet.Code
            Case PacketType.Access_Request
                Select Case B.Authenticate(Packet)
                    Case 1
                        ReplyType = PacketType.Access_Accept
                    Case 2
                        ReplyType = PacketType.Access_Challenge
                    Case Else
                        ReplyType = PacketType.Access_Reject
                End Select
            Case PacketType.Accounting_Request
                ' Status 1 is Start and 2 is Stop; every other value, such as 3 for
                ' Interim-Update, goes to AccountingOther, and an Accounting-Response is sent in
                ' each case.
                Select Case CInt(Packet.GetAttribValue("Acct-Status-Type"))
                    Case 1
                        B.AccountingStart(Packet)
                    Case 2
                        B.AccountingStop(Packet)
                    Case Else
                        B.AccountingOther(Packet)
                End Select
                ReplyType = PacketType.Accounting_Response
            Case Else
                ' Codes other than Access-Request and Accounting-Request get no answer.
                Exit Sub
        End Select
        ' The request is its own attribute source, so attributes Business set on it, such as
        ' Session-Timeout, go back in the reply when the dictionary allows them.
        Reply(Packet, ReplyType, Packet).SendPacket(S, Remote)
    End Sub

    'Ответ типа ReplyType с атрибутами Source, которые словарь допускает в этом типе
    Private Function Reply(ByVal Request As RadiusPacket, ByVal ReplyType As PacketType, ByVal Source As RadiusPacket) As RadiusPacket
        ' The reply takes the request's identifier and authenticator, so the NAS can pair it with
        ' its request and check its signature.
        Dim Answer As New RadiusPacket(ReplyType, Request.Identifier, Request.Authenticator)
        Answer.Secret = Request.Secret
        For i As Integer = 0 To Source.Attribs.Count - 1
            Dim Attr As Attribute = Dictionary.GetAttrib(Source.Attribs.Keys(i))
            ' Attributes unknown to the dictionary, or not allowed in this reply type, are left
            ' out.
            If Attr IsNot Nothing AndAlso Attr.UsedIn(ReplyType) > 0 Then Answer.Attribs.Add(Attr.Name, Source.Attribs(i))
        Next
        Return Answer
    End Function

    'Пересылает запрос серверу области и возвращает его ответ NAS
    Private Sub Forward(ByVal Packet As RadiusPacket, ByVal Target As ProxyTarget, ByVal B As Business, ByVal S As Socket, ByVal Remote As IPEndPoint)
        ' The client's secret is kept aside because Packet.Secret is switched to the realm
        ' server's secret for sending and parsing the answer.
        Dim ClientSecret As Byte() = Packet.Secret
        If Packet.Code = PacketType.Accounting_Request Then
            B.OnForwardAccounting(Packet, Target.Server.Address.ToString)
        Else
            B.OnForwardRequest(Packet, Target.Server.Address.ToString)
        End If
        Packet.Secret = Text.Encoding.UTF7.GetBytes(Target.Secret)
        Dim Answer(4095) As Byte
        Using P As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' If the realm server does not answer in 5 seconds, Receive throws; the error is
            ' logged by the receive loop and the NAS gets no reply.
            P.ReceiveTimeout = 5000
            Packet.SendPacket(P, Target.Server)
            P.Receive(Answer)
        End Using
        Dim TargetReply As New RadiusPacket(Answer, Packet.Secret)
        ' Restoring the client's secret before Reply makes the answer to the NAS signed with the
        ' NAS's own secret.
        Packet.Secret = ClientSecret
        ' The NAS gets the realm server's reply code and the attributes the dictionary allows in
        ' it, under the NAS request's identifier.
        Dim ToNAS As RadiusPacket = Reply(Packet, TargetReply.Code, TargetReply)
        B.OnForwardToNAS(ToNAS, Remote.Address.ToString)
        ToNAS.SendPacket(S, Remote)
    End Sub
End Class
