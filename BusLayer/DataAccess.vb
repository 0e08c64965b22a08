''' <summary>
''' The data layer of Business: database DrariTor on SQL Server, by the appSetting
''' "ConnectionString". Values, dates included, go in as parameters, so the SQL stays plain.
''' </summary>
Public Class DataAccess

	' Packet log and error rows older than this many days are deleted by RunMaintenance.
	Private Const LogDays As Integer = 30

#Region " Logins and sessions "

	''' <summary>
	''' Fills Info for its LoginID. An unknown login gets LoginID Nothing; a login with no
	''' service keeps ServiceID 0 and nothing of a service. With VoIP, the fees are those of the
	''' service's rate whose prefix is the longest start of the dialed number, when one matches.
	''' </summary>
	Sub GetLoginInfo(ByVal Info As LoginInfo)
		Dim Rows As DataRowCollection = Query("SELECT L.Password, L.EAPType, L.CustomerID, L.Disable, L.EndDate, L.IP, L.MaxConn, C.Balance, " & _
			"(SELECT COUNT(*) FROM Connected WHERE LoginID = L.LoginID) AS Connections, S.ServiceID, S.Disable AS ServiceDisable, " & _
			"S.StartTime, S.EndTime, S.MinuteFee, S.MinuteFee2, S.MinTime, S.MinTime2, S.KByteFee, S.EnableSurcharges, S.BillingModel " & _
			"FROM Logins L LEFT JOIN Services S ON S.ServiceID = L.ServiceID LEFT JOIN Customers C ON C.CustomerID = L.CustomerID " & _
			"WHERE L.LoginID = @LoginID", "@LoginID", Info.LoginID).Rows
		If Rows.Count = 0 Then
			Info.LoginID = Nothing
			Exit Sub
		End If

		Dim Row As DataRow = Rows(0)
		Info.Password = Row("Password").ToString
		Info.EAPType = Field(Row, "EAPType", "None")
		Info.CustomerID = Field(Row, "CustomerID", 0)
		Info.Disable = Row("Disable")
		' A login without an end date does not expire.
		Info.EndDate = Field(Row, "EndDate", Date.MaxValue)
		Info.IP = Row("IP").ToString
		Info.MaxConn = Row("MaxConn")
		Info.Connections = Row("Connections")
		Info.Balance = Field(Row, "Balance", 0D)
		If IsDBNull(Row("ServiceID")) Then Exit Sub

		Info.ServiceID = Row("ServiceID")
		Info.ServiceDisable = Row("ServiceDisable")
		Info.StartTime = Row("StartTime")
		Info.EndTime = Row("EndTime")
		Info.MinuteFee = Row("MinuteFee")
		Info.MinuteFee2 = Row("MinuteFee2")
		Info.MinTime = Row("MinTime")
		Info.MinTime2 = Row("MinTime2")
		Info.KByteFee = Row("KByteFee")
		Info.EnableSurcharges = Row("EnableSurcharges")
		Info.BillingModel = Row("BillingModel")

		If Info.VoIP And Info.DialedNumber <> "" Then
			' The prefix is matched here rather than in SQL, where joining strings differs
			' between servers.
			Dim Rate As DataRow = Nothing
			For Each Row In Query("SELECT Prefix, MinuteFee, MinuteFee2 FROM VoIPRates WHERE ServiceID = @ServiceID", "@ServiceID", Info.ServiceID).Rows
				If Info.DialedNumber.StartsWith(Row("Prefix")) And (Rate Is Nothing OrElse CStr(Row("Prefix")).Length > CStr(Rate("Prefix")).Length) Then Rate = Row
			Next
			If Not Rate Is Nothing Then
				Info.MinuteFee = Rate("MinuteFee")
				Info.MinuteFee2 = Rate("MinuteFee2")
			End If
		End If
	End Sub

	' Adds the session of an Accounting-Start to the Connected table. Returns the rows added.
	Function SetConnectedInfo(ByVal Info As AccountingData) As Integer
		Return Execute("INSERT INTO Connected (LoginID, NasIP, NasPort, IP, AcctSessionId, StartTime, LastUpdate) VALUES (@LoginID, @NasIP, @NasPort, @IP, @AcctSessionId, @StartTime, @StartTime)", _
			"@LoginID", Info.LoginID, "@NasIP", Info.NasIP, "@NasPort", Info.NasPort, "@IP", Info.IP, "@AcctSessionId", Info.AcctSessionId, "@StartTime", Info.StartTime)
	End Function

	''' <summary>
	''' Records an Interim-Update: the time of the last sign of life and the octets so far.
	''' Returns the rows updated (0 when the session is not in the Connected table).
	''' </summary>
	Function SetInterim(ByVal Info As AccountingData) As Integer
		Return Execute("UPDATE Connected SET LastUpdate = @Now, InOctets = @InOctets, OutOctets = @OutOctets WHERE LoginID = @LoginID AND NasIP = @NasIP AND AcctSessionId = @AcctSessionId", _
			"@Now", Now, "@InOctets", Info.InOctets, "@OutOctets", Info.OutOctets, "@LoginID", Info.LoginID, "@NasIP", Info.NasIP, "@AcctSessionId", Info.AcctSessionId)
	End Function

	' Removes the session from the Connected table.
	Sub SetDisconnect(ByVal Info As AccountingData)
		Execute("DELETE FROM Connected WHERE LoginID = @LoginID AND NasIP = @NasIP AND AcctSessionId = @AcctSessionId", _
			"@LoginID", Info.LoginID, "@NasIP", Info.NasIP, "@AcctSessionId", Info.AcctSessionId)
	End Sub

	''' <summary>
	''' Fills the charging fields of Info from its login and records the session in UsageLog.
	''' The session ran from Now - TotalTime to Now. Seconds1 is its time inside the service's
	''' period (StartTime to EndTime, EndTime's own second included), Seconds2 the rest. Without
	''' BySeconds both are counted in minutes, each rounded up to a whole minute (90 seconds are
	''' 2 minutes). Bandwidth is in kilobytes, what KByteFee is charged for.
	''' </summary>
	Sub SetStop(ByVal Info As AccountingData)
		Dim User As New LoginInfo
		User.LoginID = Info.LoginID
		User.VoIP = Info.VoIP
		User.DialedNumber = Info.DialedNumber
		GetLoginInfo(User)

		Info.CustomerID = User.CustomerID
		Info.ServiceID = User.ServiceID
		Info.MinuteFee1 = User.MinuteFee
		Info.MinuteFee2 = User.MinuteFee2
		Info.KByteFee = User.KByteFee
		Info.EnableSurcharges = User.EnableSurcharges
		Info.Bandwidth = (Info.InOctets + Info.OutOctets) / 1024D

		Dim StopTime As Date = Now
		Dim StartTime As Date = StopTime.AddSeconds(-Info.TotalTime)
		' A login without a service has no period, and its fees of 0 charge nothing.
		Dim Inside As Double
		If User.ServiceID <> 0 Then
			Dim PeriodStartTime As TimeSpan = DateTime.Parse(User.StartTime).TimeOfDay
			Dim PeriodEndTime As TimeSpan = DateTime.Parse(User.EndTime).TimeOfDay
			Dim Day As Date = StartTime.Date
			Do While Day <= StopTime
				Dim PeriodStart As Date = Day.Add(PeriodStartTime)
				Dim PeriodEnd As Date = Day.Add(PeriodEndTime).AddSeconds(1)
				If PeriodStart < StartTime Then PeriodStart = StartTime
				If PeriodEnd > StopTime Then PeriodEnd = StopTime
				' A period that crosses midnight ends before it starts, and counts nothing, as
				' in Business.
				If PeriodEnd > PeriodStart Then Inside += PeriodEnd.Subtract(PeriodStart).TotalSeconds
				Day = Day.AddDays(1)
			Loop
		End If
		Info.Seconds1 = Math.Round(Inside)
		Info.Seconds2 = Info.TotalTime - Info.Seconds1

		Execute("INSERT INTO UsageLog (LoginID, CustomerID, ServiceID, NasIP, NasPort, AcctSessionId, StartTime, StopTime, Seconds1, Seconds2, InOctets, OutOctets, TerminationCause, CallingStationID, DialedNumber) " & _
			"VALUES (@LoginID, @CustomerID, @ServiceID, @NasIP, @NasPort, @AcctSessionId, @StartTime, @StopTime, @Seconds1, @Seconds2, @InOctets, @OutOctets, @TerminationCause, @CallingStationID, @DialedNumber)", _
			"@LoginID", Info.LoginID, "@CustomerID", Info.CustomerID, "@ServiceID", Info.ServiceID, "@NasIP", Info.NasIP, "@NasPort", Info.NasPort, "@AcctSessionId", Info.AcctSessionId, _
			"@StartTime", StartTime, "@StopTime", StopTime, "@Seconds1", Info.Seconds1, "@Seconds2", Info.Seconds2, "@InOctets", Info.InOctets, "@OutOctets", Info.OutOctets, _
			"@TerminationCause", Info.TerminationCause, "@CallingStationID", Info.CallingStationID, "@DialedNumber", Info.DialedNumber)

		If Not Info.BySeconds Then
			Info.Seconds1 = Math.Ceiling(Info.Seconds1 / 60)
			Info.Seconds2 = Math.Ceiling(Info.Seconds2 / 60)
		End If
	End Sub

	' Takes the credit used off the customer's balance.
	Sub UpdateBalance(ByVal CustomerID As Integer, ByVal Amount As Decimal)
		Execute("UPDATE Customers SET Balance = Balance - @Amount WHERE CustomerID = @CustomerID", "@Amount", Amount, "@CustomerID", CustomerID)
	End Sub

	''' <summary>
	''' Sessions whose last sign of life (start or interim) is older than two interim intervals,
	''' so that one lost update is forgiven. TotalTime runs to that last sign of life. BySeconds
	''' stays off, so SetStop counts their time in minutes, as ScheduledMaintenance charges it.
	''' </summary>
	Function CheckForDisconnectedUsers() As Collection
		Dim Users As New Collection
		Dim Row As DataRow
		For Each Row In Query("SELECT * FROM Connected WHERE LastUpdate < @Limit", "@Limit", Now.AddSeconds(-2 * Settings.Acct_Interim_Interval)).Rows
			Dim Info As New AccountingData(Row("LoginID"), Row("NasIP"), Row("NasPort").ToString, Row("IP").ToString, Row("AcctSessionId"), Row("StartTime"))
			Info.TotalTime = CDate(Row("LastUpdate")).Subtract(Info.StartTime).TotalSeconds
			Info.InOctets = Row("InOctets")
			Info.OutOctets = Row("OutOctets")
			Users.Add(Info)
		Next
		Return Users
	End Function

	' Every connected session with its login's end date, service and balance.
	Function GetConnectedUsersToCheck() As Collection
		Dim Users As New Collection
		Dim Row As DataRow
		For Each Row In Query("SELECT N.AcctSessionId, N.IP, N.LoginID, N.NasIP, N.NasPort, N.StartTime, L.EndDate, S.BillingModel, S.MinuteFee, S.MinuteFee2, " & _
			"S.StartTime AS ServiceStart, S.EndTime AS ServiceEnd, C.Balance FROM Connected N JOIN Logins L ON L.LoginID = N.LoginID " & _
			"JOIN Services S ON S.ServiceID = L.ServiceID JOIN Customers C ON C.CustomerID = L.CustomerID").Rows
			Dim User As New ConnectedInfo
			User.AcctSessionId = Row("AcctSessionId")
			User.IP = Row("IP").ToString
			User.LoginID = Row("LoginID")
			User.NasIP = Row("NasIP")
			User.NASPort = Row("NasPort").ToString
			User.StartTime = Row("StartTime")
			User.ExpirationDate = Field(Row, "EndDate", Date.MaxValue)
			User.BillingModel = Row("BillingModel")
			User.MinuteFee = Row("MinuteFee")
			User.MinuteFee2 = Row("MinuteFee2")
			User.Balance = Row("Balance")
			User.ServiceStart = Row("ServiceStart")
			User.ServiceEnd = Row("ServiceEnd")
			Users.Add(User)
		Next
		Return Users
	End Function

#End Region

#Region " Configuration "

	''' <summary>
	''' Sets the Settings fields from the one row of Config. LogColumns is a comma-separated
	''' list of attribute names.
	''' </summary>
	Sub LoadConfig()
		Dim Row As DataRow = Query("SELECT * FROM Config").Rows(0)
		Settings.BusLayerCode = Row("BusLayerCode")
		Settings.PacketLog = Row("PacketLog")
		Settings.EnableVoIP = Row("EnableVoIP")
		Settings.VoIP_Check_Password = Row("VoIP_Check_Password")
		Settings.BySeconds = Row("BySeconds")
		Settings.Acct_Interim_Interval = Row("Acct_Interim_Interval")
		Settings.LoadCustomAttributes = Row("LoadCustomAttributes")
		Settings.VoIP_Call_Type = Row("VoIP_Call_Type")
		Settings.VoIP_Call_Origin = Row("VoIP_Call_Origin")
		Settings.VoIP_Disconnect_Causes_Charged = Row("VoIP_Disconnect_Causes_Charged")
		Settings.DisconnectMessage = Row("DisconnectMessage")
		Settings.SMTP_Server = Row("SMTP_Server")
		Settings.Notif_Credit_Lessthan = Row("Notif_Credit_Lessthan")
		Settings.Notif_Days_Befor = Row("Notif_Days_Befor")
		Settings.LogColumns.Clear()
		Dim Name As String
		For Each Name In CStr(Row("LogColumns")).Split(",")
			If Name.Trim <> "" Then Settings.LogColumns.Add(Name.Trim)
		Next
	End Sub

	' The RADIUS clients (NAS) by IP address.
	Function LoadClients() As ClientsCollection
		Dim Clients As New ClientsCollection
		Dim Row As DataRow
		For Each Row In Query("SELECT NasIP, Secret, IncomingPort FROM Clients").Rows
			Dim Client As New ClientInfo
			Client.Secret = Row("Secret")
			Client.IncomingPort = Row("IncomingPort")
			Clients(Row("NasIP")) = Client
		Next
		Return Clients
	End Function

	' The service's surcharges by SurchargeID.
	Function LoadSurcharges(ByVal ServiceID As Integer) As HybridDictionary
		Dim Charges As New HybridDictionary
		Dim Row As DataRow
		For Each Row In Query("SELECT * FROM Surcharges WHERE ServiceID = @ServiceID", "@ServiceID", ServiceID).Rows
			Dim Charge As New Surcharge
			Charge.Type = Row("Type")
			Charge.Value = Row("Value")
			Charge.EvalName = Row("EvalName")
			Charge.EvalType = Row("EvalType")
			Charge.EvalValue = Row("EvalValue")
			Charges.Add(Row("SurchargeID"), Charge)
		Next
		Return Charges
	End Function

	''' <summary>
	''' The custom attributes by CustomAttributeID whose ServiceID and CustomerID are each the
	''' one given or 0, which stands for every service or every customer.
	''' </summary>
	Function LoadCustomAttribs(ByVal ServiceID As Integer, ByVal CustomerID As Integer) As HybridDictionary
		Dim Attribs As New HybridDictionary
		Dim Row As DataRow
		For Each Row In Query("SELECT * FROM CustomAttributes WHERE ServiceID IN (0, @ServiceID) AND CustomerID IN (0, @CustomerID)", "@ServiceID", ServiceID, "@CustomerID", CustomerID).Rows
			Dim Attrib As New CustomAttrib
			Attrib.Name = Row("Name")
			Attrib.Value = Row("Value")
			Attrib.EvalName = Row("EvalName")
			Attrib.EvalType = Row("EvalType")
			Attrib.EvalValue = Row("EvalValue")
			Attribs.Add(Row("CustomAttributeID"), Attrib)
		Next
		Return Attribs
	End Function

#End Region

#Region " Logs and notices "

	''' <summary>
	''' With ErrorID 0, starts an error record and returns its id. Otherwise adds Message to the
	''' end of that record's message and returns ErrorID.
	''' </summary>
	Function WriteError(ByVal Message As String, ByVal ErrorID As Long) As Long
		If ErrorID = 0 Then
			Return CLng(Query("INSERT INTO Errors (Message, ErrorDate) VALUES (@Message, @Now); SELECT SCOPE_IDENTITY()", "@Message", Message, "@Now", Now).Rows(0)(0))
		End If
		' The texts are joined here, because joining strings in SQL differs between servers.
		Dim Text As String = Query("SELECT Message FROM Errors WHERE ErrorID = @ErrorID", "@ErrorID", ErrorID).Rows(0)("Message").ToString
		Execute("UPDATE Errors SET Message = @Message WHERE ErrorID = @ErrorID", "@Message", Text & Message, "@ErrorID", ErrorID)
		Return ErrorID
	End Function

	''' <summary>
	''' Kind 1: the addresses of customers whose balance is below Notif_Credit_Lessthan. Kind 2:
	''' those with a login ending within Notif_Days_Befor days. Each only while not yet notified.
	''' </summary>
	Function GetEmailsToNotify(ByVal Kind As Integer) As ArrayList
		Dim Emails As New ArrayList
		Dim Row As DataRow
		For Each Row In Query("SELECT Email FROM Customers WHERE Email <> '' AND " & NotifyCondition(Kind), NotifyParameters).Rows
			Emails.Add(Row("Email"))
		Next
		Return Emails
	End Function

	''' <summary>
	''' Marks the notices sent to the addresses in Emails, each already a quoted SQL string
	''' literal. An address is marked for each kind of notice whose condition it still meets.
	''' </summary>
	Sub MarkEmailsSent(ByVal Emails As ArrayList)
		If Emails.Count = 0 Then Exit Sub
		Dim List As String = String.Join(",", CType(Emails.ToArray(GetType(String)), String()))
		' As in NotifyByEmail, a negative setting means that kind of notice was not sent.
		If Settings.Notif_Credit_Lessthan >= 0 Then Execute("UPDATE Customers SET CreditNotified = 1 WHERE Email IN (" & List & ") AND " & NotifyCondition(1), NotifyParameters)
		If Settings.Notif_Days_Befor >= 0 Then Execute("UPDATE Customers SET EndDateNotified = 1 WHERE Email IN (" & List & ") AND " & NotifyCondition(2), NotifyParameters)
	End Sub

	Private Function NotifyCondition(ByVal Kind As Integer) As String
		If Kind = 1 Then Return "CreditNotified = 0 AND Balance < @Credit"
		Return "EndDateNotified = 0 AND CustomerID IN (SELECT CustomerID FROM Logins WHERE EndDate >= @Now AND EndDate <= @Until)"
	End Function

	Private Function NotifyParameters() As Object()
		Return New Object() {"@Credit", Settings.Notif_Credit_Lessthan, "@Now", Now, "@Until", Now.AddDays(Settings.Notif_Days_Befor)}
	End Function

	' Deletes packet log and error rows older than LogDays days.
	Sub RunMaintenance()
		Dim Before As Date = Now.AddDays(-LogDays)
		Execute("DELETE FROM PacketLog WHERE LogDate < @Before", "@Before", Before)
		Execute("DELETE FROM Errors WHERE ErrorDate < @Before", "@Before", Before)
	End Sub

	''' <summary>
	''' Writes a packet log row. Attributes holds "Name=Value" for each of LogColumns, in that
	''' order and separated by "; "; a missing attribute has an empty value.
	''' </summary>
	Sub WritePacketLog(ByVal Packet As PacketData)
		Dim Parts As New ArrayList
		Dim Item As DictionaryEntry
		For Each Item In Packet.Attribs
			Parts.Add(Item.Key & "=" & Convert.ToString(Item.Value))
		Next
		Execute("INSERT INTO PacketLog (PacketType, TargetIP, LogDate, Attributes) VALUES (@PacketType, @TargetIP, @Now, @Attributes)", _
			"@PacketType", Packet.PacketTypeName, "@TargetIP", Packet.TargetIP, "@Now", Now, "@Attributes", String.Join("; ", CType(Parts.ToArray(GetType(String)), String())))
	End Sub

#End Region

#Region " Private Methods "

	''' <summary>
	''' A command on a new, closed connection. Parameters are name, value pairs; Nothing goes
	''' in as NULL.
	''' </summary>
	Private Function NewCommand(ByVal Sql As String, ByVal Parameters() As Object) As SqlCommand
		Dim Command As New SqlCommand(Sql, New SqlConnection(ConfigurationManager.AppSettings("ConnectionString")))
		For i As Integer = 0 To Parameters.Length - 1 Step 2
			Command.Parameters.AddWithValue(Parameters(i), If(Parameters(i + 1), DBNull.Value))
		Next
		Return Command
	End Function

	' Runs a statement and returns the rows it affected.
	Private Function Execute(ByVal Sql As String, ByVal ParamArray Parameters() As Object) As Integer
		Dim Command As SqlCommand = NewCommand(Sql, Parameters)
		Using Command.Connection
			Command.Connection.Open()
			Return Command.ExecuteNonQuery
		End Using
	End Function

	' Runs a query and returns its rows; the adapter opens and closes the connection.
	Private Function Query(ByVal Sql As String, ByVal ParamArray Parameters() As Object) As DataTable
		Dim Table As New DataTable
		Dim Adapter As New SqlDataAdapter(NewCommand(Sql, Parameters))
		Adapter.Fill(Table)
		Return Table
	End Function

	Private Function Field(ByVal Row As DataRow, ByVal Name As String, ByVal DefaultValue As Object) As Object
		If IsDBNull(Row(Name)) Then Return DefaultValue
		Return Row(Name)
	End Function

#End Region

End Class
