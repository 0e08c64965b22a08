' Business on database DrariTor, installed once on the SQL Server stand-in; every test makes its
' own logins and leaves the tables as installed. NotifyByEmail needs the mail sink that .ci/run
' starts (its folder in SMTP_MAILDIR).
Public Class BusinessTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the constructor and Dispose run around every
    ''' single test.
    ''' </summary>
    Private Business As New BusLayer.Business

    Public Sub New()
        ' The database is installed once per run, while the dictionary and configuration are
        ' loaded again for each test.
        InstallerTests.InstallOnce()
        Dictionary.Load()
        Business.LoadConfig()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Emptying the tables after each test lets the next one reuse login names such as "voip".
        EmptyTables()
    End Sub

    Friend Shared Sub EmptyTables()
        For Each Table As String In New String() {"Customers", "Services", "Logins", "VoIPRates", "Clients", "Connected", "UsageLog", "Surcharges", "CustomAttributes", "Errors", "PacketLog"}
            Sql("DELETE FROM " & Table)
        Next
        ' StartPackets is shared state that outlives a test, so it is cleared along with the
        ' tables.
        Repository.StartPackets.Clear()
    End Sub

    'Runs SQL with the values as @p0, @p1, ... and returns the first column of the first row
    Friend Shared Function Sql(ByVal Text As String, ByVal ParamArray Values() As Object) As Object
        ' A new connection per call keeps each statement independent; statements with no result
        ' set return Nothing.
        Using Connection As New SqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
            Connection.Open()
            Dim Command As New SqlCommand(Text, Connection)
            For i As Integer = 0 To Values.Length - 1
                ' Numbering the parameters by position lets the SQL use one value twice, as
                ' NewLogin does with @p1.
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Return Command.ExecuteScalar
        End Using
    End Function

    'A customer with Balance and address LoginID@example.com, and a prepaid service at Fee a
    'minute all day (MinTime 1, KByteFee 0.01, surcharges on) for LoginID, password "pw"
    Friend Shared Function NewLogin(ByVal LoginID As String, ByVal Balance As Decimal, ByVal Fee As Decimal) As Integer
        ' SCOPE_IDENTITY returns the new key, which is converted to Integer on assignment.
        Dim CustomerID As Integer = Sql("INSERT INTO Customers (Name, Balance, Email) VALUES (@p0, @p1, @p2); SELECT SCOPE_IDENTITY()", LoginID, Balance, LoginID & "@example.com")
        ' The same Fee goes to MinuteFee and MinuteFee2.
        Dim ServiceID As Integer = Sql("INSERT INTO Services (Name, MinuteFee, MinuteFee2, MinTime, MinTime2, KByteFee, EnableSurcharges) VALUES (@p0, @p1, @p1, 1, 1, 0.01, 1); SELECT SCOPE_IDENTITY()", LoginID, Fee)
        ' The end date lies 30 days ahead so the login is not expired; the IP is what comes back
        ' as Framed-IP-Address.
        Sql("INSERT INTO Logins (LoginID, Password, CustomerID, ServiceID, EndDate, IP) VALUES (@p0, 'pw', @p1, @p2, @p3, '10.0.0.5')", LoginID, CustomerID, ServiceID, Now.AddDays(30))
        ' The service ID lets tests attach rates, surcharges and custom attributes to it.
        Return ServiceID
    End Function

    Friend Shared Function Balance(ByVal LoginID As String) As Decimal
        Return Sql("SELECT C.Balance FROM Customers C JOIN Logins L ON L.CustomerID = C.CustomerID WHERE L.LoginID = @p0", LoginID)
    End Function

    'A packet of LoginID from the NAS 127.0.0.1 with further attribute name, value pairs
    Friend Shared Function NewPacket(ByVal Code As PacketType, ByVal LoginID As String, ByVal ParamArray Attribs() As Object) As RadiusPacket
        ' Identifier 1 and an all-zero request authenticator.
        Dim Packet As New RadiusPacket(Code, 1, New Byte(15) {})
        Packet.SetAttrib("User-Name", LoginID)
        Packet.SetAttrib("NAS-IP-Address", "127.0.0.1")
        ' Attribs is read as name, value pairs.
        For i As Integer = 0 To Attribs.Length - 1 Step 2
            Packet.SetAttrib(Attribs(i), Attribs(i + 1))
        Next
        Return Packet
    End Function

    <Fact>
    Public Sub AuthenticateAcceptsForTheTimeTheBalanceBuys()
        NewLogin("auth", 5, 0.6D)
        Dim Packet As RadiusPacket = NewPacket(PacketType.Access_Request, "auth", "User-Password", "pw")
        Assert.Equal(1, Business.Authenticate(Packet))
        '5.00 at 0.60 a minute buys 500 seconds
        Assert.Equal(500L, CLng(Packet.GetAttribValue("Session-Timeout")))
        Assert.Equal("10.0.0.5", Packet.GetAttribValue("Framed-IP-Address"))
    End Sub

    <Fact>
    Public Sub VoIPChargesTheRateOfTheLongestPrefix()
        Dim ServiceID As Integer = NewLogin("voip", 6, 1)
        ' The number 4930123 matches both prefixes; the longer one charges 0.30, so 6.00 buys 20
        ' minutes, while "49" would give only 600 seconds.
        Sql("INSERT INTO VoIPRates (ServiceID, Prefix, MinuteFee, MinuteFee2) VALUES (@p0, '49', 0.6, 0.6); INSERT INTO VoIPRates (ServiceID, Prefix, MinuteFee, MinuteFee2) VALUES (@p0, '4930', 0.3, 0.3)", ServiceID)
        'The service's period ends within a minute, long before the balance runs out
        Sql("UPDATE Services SET StartTime = @p1, EndTime = @p1 WHERE ServiceID = @p0", ServiceID, Now.AddMinutes(1).ToString("HH:mm:ss"))
        Settings.EnableVoIP = True
        Dim Packet As RadiusPacket = NewPacket(PacketType.Access_Request, "voip", "Called-Station-Id", "4930123")
        Assert.Equal(1, Business.Authenticate(Packet))
        ' 1200 seconds is what the balance buys at the "4930" rate, even though the service period
        ' ends within a minute.
        Assert.Equal(1200L, CLng(Packet.GetAttribValue("Session-Timeout")))
        Assert.Equal("h323-credit-time=1200", Packet.GetAttribValue("h323-credit-time"))
    End Sub

    <Fact>
    Public Sub VoIPAccountingWithoutCallTypeIsIgnored()
        NewLogin("voip", 6, 1)
        Settings.EnableVoIP = True
        ' Without an h323-call-type attribute neither packet is billed, so the balance stays at 6.
        Business.AccountingStart(NewPacket(PacketType.Accounting_Request, "voip", "Acct-Status-Type", 1, "Acct-Session-Id", "v1"))
        Business.AccountingStop(NewPacket(PacketType.Accounting_Request, "voip", "Acct-Status-Type", 2, "Acct-Session-Id", "v1", "Acct-Session-Time", 60))
        Assert.Equal(6D, Balance("voip"))
    End Sub

    <Fact>
    Public Sub AuthenticateRejectsForItsReasons()
        NewLogin("disabled", 5, 0.6D)
        Sql("UPDATE Logins SET Disable = 1 WHERE LoginID = @p0", "disabled")
        NewLogin("expired", 5, 0.6D)
        Sql("UPDATE Logins SET EndDate = @p1 WHERE LoginID = @p0", "expired", Now.AddDays(-1))
        ' 0.50 does not buy one minute at 0.60.
        NewLogin("poor", 0.5D, 0.6D)
        ' A negative fee marks the service as not allowed.
        NewLogin("barred", 5, -1)
        ' Each pair is a login and the Reply-Message its rejection must carry; "nobody" has no
        ' login at all.
        For Each Reason As String() In New String()() {New String() {"nobody", "Invalid User"}, New String() {"disabled", "Account Disabled"}, _
                New String() {"expired", "Account Expired"}, New String() {"poor", "Insufficient Credit"}, New String() {"barred", "Service not allowed in this Period."}}
            Dim Packet As RadiusPacket = NewPacket(PacketType.Access_Request, Reason(0), "User-Password", "pw")
            Assert.Equal(0, Business.Authenticate(Packet))
            Assert.Equal(Reason(1), Packet.GetAttribValue("Reply-Message"))
        Next
    End Sub

    <Fact>
    Public Sub StartInterimAndStopBillTheBalanceWithTheMatchingSurcharge()
        Dim ServiceID As Integer = NewLogin("acct", 10, 0.5D)
        ' Both surcharges look for "00" in Called-Station-Id: the StartsWith one costs 0.25, the
        ' EqualTo one 7; "00123" only starts with "00".
        Sql("INSERT INTO Surcharges (ServiceID, Type, Value, EvalName, EvalType, EvalValue) VALUES (@p0, 1, 0.25, 'Called-Station-Id', @p1, '00'); " & _
            "INSERT INTO Surcharges (ServiceID, Type, Value, EvalName, EvalType, EvalValue) VALUES (@p0, 1, 7, 'Called-Station-Id', @p2, '00')", ServiceID, CInt(EvaluationType.StartsWith), CInt(EvaluationType.EqualTo))
        Business.AccountingStart(NewPacket(PacketType.Accounting_Request, "acct", "Acct-Status-Type", 1, "Acct-Session-Id", "s1"))
        ' The interim update writes its octet count to the open session's Connected row.
        Business.AccountingOther(NewPacket(PacketType.Accounting_Request, "acct", "Acct-Status-Type", 3, "Acct-Session-Id", "s1", "Acct-Session-Time", 60, "Acct-Input-Octets", 1000))
        Assert.Equal(1000L, Sql("SELECT InOctets FROM Connected WHERE LoginID = @p0", "acct"))
        ' 90 seconds at MinTime 1 bill 2 minutes, and 2048 + 1024 octets make 3 KB.
        Business.AccountingStop(NewPacket(PacketType.Accounting_Request, "acct", "Acct-Status-Type", 2, "Acct-Session-Id", "s1", "Acct-Session-Time", 90, _
            "Acct-Input-Octets", 2048, "Acct-Output-Octets", 1024, "Called-Station-Id", "00123"))
        '90 seconds are 2 minutes at 0.50, 3 KB at 0.01, and the surcharge that matches
        Assert.Equal(10D - 1D - 0.03D - 0.25D, Balance("acct"))
        ' Stop closes the session by removing its Connected row.
        Assert.Equal(0, Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "acct"))
    End Sub

    <Fact>
    Public Sub SessionsOverTheLimitGetADisconnectRequest()
        NewLogin("over", 1, 0.6D)
        NewLogin("over2", 1, 0.6D)
        ' A UDP socket on a free loopback port plays the NAS; its port is stored as the client's
        ' IncomingPort.
        Using Nas As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Nas.Client.ReceiveTimeout = 5000
            Sql("DELETE FROM Clients WHERE NasIP = @p0; INSERT INTO Clients (NasIP, Secret, IncomingPort) VALUES (@p0, 'nas', @p1)", "127.0.0.1", CType(Nas.Client.LocalEndPoint, IPEndPoint).Port)
            Settings.Clients = Business.LoadClients()
            Settings.DisconnectMessage = True
            '1.00 at 0.60 a minute buys 100 seconds
            Business.AccountingOther(NewPacket(PacketType.Accounting_Request, "over", "Acct-Status-Type", 3, "Acct-Session-Id", "s2", "Acct-Session-Time", 200))
            ' The request is parsed with the client's secret "nas".
            Dim Request As New RadiusPacket(Nas.Receive(Nothing), Text.Encoding.UTF7.GetBytes("nas"))
            Assert.Equal(PacketType.DisconnectRequest, Request.Code)
            Assert.Equal("over", Request.GetAttribValue("User-Name"))
            Assert.Equal("s2", Request.GetAttribValue("Acct-Session-Id"))

            'A session of a NAS that is not a client gets no request
            Dim Unknown As RadiusPacket = NewPacket(PacketType.Accounting_Request, "over", "Acct-Status-Type", 3, "Acct-Session-Id", "s5", "Acct-Session-Time", 200)
            ' The third argument replaces the NAS-IP-Address set by NewPacket instead of adding a
            ' second one.
            Unknown.SetAttrib("NAS-IP-Address", "127.0.0.2", True)
            Business.AccountingOther(Unknown)
            ' The Connected row for s5 is inserted so that maintenance also sees this session.
            Sql("INSERT INTO Connected (LoginID, NasIP, AcctSessionId, StartTime, LastUpdate) VALUES (@p0, @p1, 's5', @p2, @p2)", "over", "127.0.0.2", Now.AddMinutes(-10))

            'The maintenance checks the connected sessions the same way
            Sql("INSERT INTO Connected (LoginID, NasIP, AcctSessionId, StartTime, LastUpdate) VALUES (@p0, @p1, 's3', @p2, @p2)", "over2", "127.0.0.1", Now.AddMinutes(-10))
            ' over2 has been connected for 10 minutes, 6.00 at 0.60 a minute against a balance of
            ' 1.00.
            Business.ScheduledMaintenance(Nothing)
            ' The next datagram received must be the request for over2.
            Assert.Equal("over2", New RadiusPacket(Nas.Receive(Nothing), Nothing).GetAttribValue("User-Name"))
            ' The disconnected session's Connected row is removed as well.
            Assert.Equal(0, Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "over2"))
        End Using
    End Sub

    <Fact>
    Public Sub ScheduledMaintenanceClosesSilentSessionsAndDropsOldStartPackets()
        NewLogin("silent", 10, 0.5D)
        ' With a 60-second interim interval, a session whose last update is 10 minutes old counts
        ' as silent.
        Settings.Acct_Interim_Interval = 60
        'Started 20 minutes ago and silent for the last 10: 10 minutes at 0.50
        Sql("INSERT INTO Connected (LoginID, NasIP, AcctSessionId, StartTime, LastUpdate) VALUES (@p0, @p1, 's4', @p2, @p3)", "silent", "127.0.0.1", Now.AddMinutes(-20), Now.AddMinutes(-10))
        Dim Old As RadiusPacket = NewPacket(PacketType.Accounting_Request, "silent", "h323-conf-id", "old-call")
        ' 25 hours old, so maintenance drops it, while the packet made just now stays.
        Old.DateCreated = Now.AddHours(-25)
        Repository.StartPackets("old-call") = Old
        Repository.StartPackets("new-call") = NewPacket(PacketType.Accounting_Request, "silent")
        Business.ScheduledMaintenance(Nothing)
        ' 10.00 less the 5.00 for the time up to LastUpdate.
        Assert.Equal(5D, Balance("silent"))
        Assert.Equal(0, Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "silent"))
        Assert.False(Repository.StartPackets.Contains("old-call"))
        Assert.True(Repository.StartPackets.Contains("new-call"))
    End Sub

    <Fact>
    Public Sub NotifyByEmailDeliversAndMarksTheAddress()
        ' 0.50 is below the 1.00 credit limit; the other login has enough money but its end date
        ' lies within 3 days.
        NewLogin("low", 0.5D, 0.6D)
        NewLogin("ending", 50, 0.6D)
        Sql("UPDATE Logins SET EndDate = @p1 WHERE LoginID = @p0", "ending", Now.AddDays(2))
        Settings.SMTP_Server = "127.0.0.1"
        Settings.Notif_Credit_Lessthan = 1
        Settings.Notif_Days_Befor = 3
        Business.NotifyByEmail(Nothing)
        Dim Mail As String = ""
        ' The mail sink stores each message as a file in the "new" folder under SMTP_MAILDIR.
        For Each Name As String In Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("SMTP_MAILDIR"), "new"))
            Mail &= File.ReadAllText(Name)
        Next
        Assert.Contains("To: <low@example.com>" & vbLf & "Subject: Your balance is low", Mail)
        Assert.Contains("To: <ending@example.com>" & vbLf & "Subject: Your service ends soon", Mail)
        Assert.True(Sql("SELECT CreditNotified FROM Customers WHERE Email = @p0", "low@example.com"))
        Assert.True(Sql("SELECT EndDateNotified FROM Customers WHERE Email = @p0", "ending@example.com"))
        ' A plentiful balance triggers no credit notice for the login that is only ending soon.
        Assert.False(Sql("SELECT CreditNotified FROM Customers WHERE Email = @p0", "ending@example.com"))
    End Sub

    <Fact>
    Public Sub CustomAttributesJoinTheReplyWhenTheirConditionHolds()
        Dim ServiceID As Integer = NewLogin("custom", 5, 0.6D)
        ' Filter-Id applies when Calling-Station-Id equals 555, Idle-Timeout when it differs; the
        ' packet carries 555, so only Filter-Id joins the reply.
        Sql("INSERT INTO CustomAttributes (ServiceID, Name, Value, EvalName, EvalType, EvalValue) VALUES (@p0, 'Filter-Id', 'gold', 'Calling-Station-Id', @p1, '555'); " & _
            "INSERT INTO CustomAttributes (ServiceID, Name, Value, EvalName, EvalType, EvalValue) VALUES (@p0, 'Idle-Timeout', '300', 'Calling-Station-Id', @p2, '555')", ServiceID, CInt(EvaluationType.EqualTo), CInt(EvaluationType.NotEqualTo))
        ' Custom attributes are only read with this setting on.
        Settings.LoadCustomAttributes = True
        Dim Packet As RadiusPacket = NewPacket(PacketType.Access_Request, "custom", "User-Password", "pw", "Calling-Station-Id", "555")
        Assert.Equal(1, Business.Authenticate(Packet))
        Assert.Equal("gold", Packet.GetAttribValue("Filter-Id"))
        Assert.Null(Packet.GetAttribValue("Idle-Timeout"))
    End Sub

    <Fact>
    Public Sub PacketLogRecordsLogColumnsAndErrorsAddUp()
        Settings.PacketLog = True
        Business.OnForwardRequest(NewPacket(PacketType.Access_Request, "logged", "Acct-Session-Id", "s9"), "10.9.9.9")
        ' The Attributes column holds name=value for each entry of LogColumns in order; an
        ' attribute missing from the packet, like Acct-Status-Type, gets an empty value.
        Assert.Equal("User-Name=logged; NAS-IP-Address=127.0.0.1; Acct-Status-Type=; Acct-Session-Id=s9", Sql("SELECT Attributes FROM PacketLog WHERE TargetIP = @p0", "10.9.9.9"))

        Dim ErrorID As Long = Business.WriteError("Disk full.")
        ' Passing an existing ID appends the text to that record and returns the same ID.
        Assert.Equal(ErrorID, Business.WriteError(" Retrying.", ErrorID))
        Assert.Equal("Disk full. Retrying.", Sql("SELECT Message FROM Errors WHERE ErrorID = @p0", ErrorID))
    End Sub
End Class
