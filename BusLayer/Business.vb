' Acts as the RADIUS server's business layer. It decides access requests from account, service and
' tariff data loaded through DataAccess, writes accounting start, interim and stop records, and
' debits customer balances. It also sends Disconnect-Request packets over UDP to a NAS and runs
' periodic e-mail and maintenance jobs. Each RADIUS handler returns at once unless bit 1 of
' Settings.BusLayerCode is set, optionally logs the packet, then works through DataAccess. For
' VoIP, AccountingStart keeps the start packet in Repository.StartPackets keyed by its
' h323-conf-id so Authenticate and AccountingStop can test surcharge rules against it;
' AccountingStop and the 24-hour sweep in ScheduledMaintenance remove it.
Imports Melretro.RADIUS
Imports Melretro.RADIUS.Common
Imports System.Xml
Imports System.Web.Mail
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized

Public Class Business
	Implements IBusiness

	Private Const h323_call_origin As String = "h323-call-origin"
	Private Const h323_call_type As String = "h323-call-type"
	Private Const h323_conf_id As String = "h323-conf-id"
	''' <summary>
	''' One DataAccess per Business instance; every database read and write in this class goes
	''' through it.
	''' </summary>
	Private DAL As New DataAccess
	''' <summary>
	''' Shared by all instances, so Disconnect-Request identifiers keep counting across them;
	''' SendDisconnectMessage cycles it through 0 to 254.
	''' </summary>
	Private Shared PacketID As Integer

#Region " IBusiness Members "

	''' <summary>
	''' Returns 1 to accept, 0 to reject with a Reply-Message giving the reason, or any
	''' CheckPassword result other than 1 unchanged; on accept it adds Session-Timeout,
	''' Acct-Interim-Interval, H.323 credit, Framed-IP-Address and custom attributes to Packet.
	''' </summary>
	Function Authenticate(ByVal Packet As Common.RadiusPacket) As Integer Implements Common.IBusiness.Authenticate
		' With bit 1 of BusLayerCode clear, Exit Function yields the Integer default 0, which the
		' caller sees as a reject.
		If (Settings.BusLayerCode And 1) <> 1 Then Exit Function

		If Settings.PacketLog Then LogPacket(Packet, "")

		Dim UserInfo As New LoginInfo
		UserInfo.LoginID = CType(Packet.GetAttribValue("User-Name"), String)
		If Settings.EnableVoIP Then
			UserInfo.VoIP = Settings.EnableVoIP
			UserInfo.DialedNumber = CType(Packet.GetAttribValue("Called-Station-Id"), String)
		End If
		' DataAccess fills UserInfo from the login ID, plus the dialed number when VoIP is
		' enabled.
		DAL.GetLoginInfo(UserInfo)

		' A LoginID that no longer equals the packet's User-Name after the lookup is treated as an
		' unknown user.
		If UserInfo.LoginID <> CType(Packet.GetAttribValue("User-Name"), String) Then
			Packet.SetAttrib("Reply-Message", "Invalid User")
			Return 0
		End If

		If UserInfo.ServiceID = 0 Then
			Packet.SetAttrib("Reply-Message", "No Service Assigned")
			Return 0
		End If

		' Not binds tighter than Or, so the password is checked unless VoIP is enabled and
		' VoIP_Check_Password is off.
		If Not Settings.EnableVoIP Or Settings.VoIP_Check_Password Then
			Dim Sec As New Security
			Dim Res As Integer = Sec.CheckPassword(Packet, UserInfo.LoginID, UserInfo.Password, [Enum].Parse(GetType(Common.EAPTypes), UserInfo.EAPType))
			If Res <> 1 Then Return Res
		End If

		If UserInfo.Disable Then
			Packet.SetAttrib("Reply-Message", "Account Disabled")
			Return 0
		End If

		If Now > UserInfo.EndDate Then
			Packet.SetAttrib("Reply-Message", "Account Expired")
			Return 0
		End If

		If UserInfo.ServiceDisable Then
			Packet.SetAttrib("Reply-Message", "Service is Disabled")
			Return 0
		End If

		' Service-Type 8 is Authenticate-Only in RADIUS, so such requests skip the
		' concurrent-session limit; a missing Service-Type converts to 0 and is checked.
		If CType(Packet.GetAttribValue("Service-Type"), Integer) <> 8 Then
			If UserInfo.Connections >= UserInfo.MaxConn Then
				Packet.SetAttrib("Reply-Message", "Exceeding Concurrent Connections")
				Return 0
			End If
		End If

		'Get Time Limits
		Dim CurrentTime As TimeSpan = Now.TimeOfDay
		Dim StartTime As TimeSpan = DateTime.Parse(UserInfo.StartTime).TimeOfDay
		Dim EndTime As TimeSpan = DateTime.Parse(UserInfo.EndTime).TimeOfDay

		' The day splits into period 1, from StartTime to EndTime inclusive, and period 2, the
		' rest; with 08:00–18:00, a request at 20:00 falls in period 2. A window whose StartTime
		' is after EndTime has no period 1 at all.
		Dim Period As Byte = 2
		'If the current time is between start and end 
		If StartTime <= CurrentTime And CurrentTime <= EndTime Then
			Period = 1
		End If

		Select Case Period
			Case 1
				' A negative minute fee marks the period as closed to this service.
				If UserInfo.MinuteFee < 0 Then
					Packet.SetAttrib("Reply-Message", "Service not allowed in this Period.")
					Return 0
				End If
			Case 2
				If UserInfo.MinuteFee2 < 0 Then
					Packet.SetAttrib("Reply-Message", "Service not allowed in this Period.")
					Return 0
				End If
		End Select

		Dim TotalSurcharges As Decimal
		If UserInfo.EnableSurcharges Then
			' Per-minute surcharges raise both minute fees in UserInfo through the ByRef
			' arguments; per-call ones add to TotalSurcharges.
			CheckSurcharges(Packet, UserInfo.ServiceID, UserInfo.MinuteFee, UserInfo.MinuteFee2, TotalSurcharges)

			' The stored VoIP start packet of the same call is tested too, so a rule matching
			' either packet applies, and one matching both is counted twice.
			If Packet.Attribs.Contains(h323_conf_id) Then
				Dim StartPacket As RadiusPacket = CType(Repository.StartPackets(CStr(Packet.GetAttribValue(h323_conf_id))), RadiusPacket)
				If Not StartPacket Is Nothing Then CheckSurcharges(StartPacket, UserInfo.ServiceID, UserInfo.MinuteFee, UserInfo.MinuteFee2, TotalSurcharges)
			End If
		End If

		'Check if User has Enough Money
		If UserInfo.BillingModel = 1 Then 'Prepaid
			' With BySeconds the minute fee is divided by 60 before it is multiplied by MinTime.
			Dim DividedBy As Decimal = 1
			If Settings.BySeconds Then
				 DividedBy = 60
			End If

			Dim PrepaidAmount As Decimal

			Select Case Period
				Case 1
					' Example with BySeconds: MinuteFee 0.60 and MinTime 30 give 0.01 × 30 = 0.30;
					' with KByteFee 0.05 and surcharges 0.10 the balance must reach 0.45.
					PrepaidAmount = UserInfo.MinuteFee / DividedBy * UserInfo.MinTime + UserInfo.KByteFee + TotalSurcharges
				Case 2
					PrepaidAmount = UserInfo.MinuteFee2 / DividedBy * UserInfo.MinTime2 + UserInfo.KByteFee + TotalSurcharges
			End Select

			' Authenticate-Only requests (Service-Type 8) are not refused for low credit.
			If UserInfo.Balance < PrepaidAmount And CType(Packet.GetAttribValue("Service-Type"), Integer) <> 8 Then
				Packet.SetAttrib("Reply-Message", "Insufficient Credit")
				Return 0
			End If
		End If

		' Per-call surcharges are set aside first and the remainder is floored at zero; this
		' figure drives Session-Timeout and the H.323 credit.
		Dim TotalBalance As Decimal = UserInfo.Balance - TotalSurcharges
		If TotalBalance < 0 Then TotalBalance = 0

		' A timeout is set for prepaid accounts and for any service with a closed period, as long
		' as one fee is non-zero. AllowedSeconds advances CurrentTime, which is not read again
		' here.
		If UserInfo.BillingModel = 1 Or UserInfo.MinuteFee < 0 Or UserInfo.MinuteFee2 < 0 Then
			If UserInfo.MinuteFee <> 0 Or UserInfo.MinuteFee2 <> 0 Then
				Packet.SetAttrib("Session-Timeout", AllowedSeconds(TotalBalance, CurrentTime, StartTime, EndTime, UserInfo.MinuteFee, UserInfo.MinuteFee2), True)
			End If
		End If

		If Settings.Acct_Interim_Interval >= 60 Then ' If Interim Interval < 60 => Interim Accounting is disabled
			Packet.SetAttrib("Acct-Interim-Interval", Settings.Acct_Interim_Interval, True)
		End If

		' With no dialed number the remaining credit goes out as money in H.323 attribute 101;
		' otherwise the time it buys, Balance / MinuteFee × 60, goes in attribute 102, so 3.00 at
		' 0.60 gives 300.
		If Settings.EnableVoIP And UserInfo.BillingModel = 1 Then
			Dim DialedNumber As String = CType(Packet.GetAttribValue("Called-Station-Id"), String)
			If DialedNumber = "" Then
				Packet.SetAttrib(Packet.H323VendorID, 101, "h323-credit-amount=" & TotalBalance.ToString("####.00"), True)
			ElseIf UserInfo.MinuteFee > 0 Then
				Packet.SetAttrib(Packet.H323VendorID, 102, "h323-credit-time=" & (TotalBalance / UserInfo.MinuteFee * 60).ToString("####"), True)
			End If
		End If

		If UserInfo.IP <> "" Then Packet.SetAttrib("Framed-IP-Address", UserInfo.IP, True)
		If Not Settings.LoadCustomAttributes Then Return 1

		Dim CAttrib As CustomAttrib
		' Each custom attribute loaded for the service and customer is added only if the
		' dictionary knows its name and its condition holds for this request; unknown names are
		' traced and skipped.
		For Each CAttrib In DAL.LoadCustomAttribs(UserInfo.ServiceID, UserInfo.CustomerID).Values
			Dim DictAttrib As Attribute = Dictionary.GetAttrib(CAttrib.Name)
			If Not DictAttrib Is Nothing Then
				If EvaluateAttribute(Packet, CAttrib.EvalName, CAttrib.EvalType, CAttrib.EvalValue) Then
					Packet.SetAttrib(CAttrib.Name, CAttrib.Value, True)
				End If
			Else
				Trace.WriteLineIf(Settings.LogMode.TraceError, vbNewLine & Now & " : Attribute (" & CAttrib.Name & ") is not defined in Dictionary.")
			End If
		Next

		Return 1 ' Accept
	End Function

	''' <summary>
	''' Records a new session through SetConnectedInfo; for VoIP it first keeps the start packet for
	''' later surcharge checks and only records calls whose type and origin match the settings.
	''' </summary>
	Sub AccountingStart(ByVal Packet As Common.RadiusPacket) Implements Common.IBusiness.AccountingStart
		If (Settings.BusLayerCode And 1) <> 1 Then Exit Sub

		If Settings.PacketLog Then LogPacket(Packet, "")

		If Packet.GetAttribValue("User-Name") Is Nothing Then ' Make sure Packet is proper
			Trace.WriteLineIf(Settings.LogMode.TraceError, vbNewLine & Now & " : UserID not present in packet.")
			Exit Sub
		End If

		If Settings.EnableVoIP Then
			' The packet is stored before the type and origin filters, so even ignored calls leave
			' an entry for AccountingStop or the 24-hour sweep to remove; a repeated conf ID
			' replaces the older packet.
			If Not Packet.GetAttribValue(h323_conf_id) Is Nothing Then
				Dim SessionID As String = CStr(Packet.GetAttribValue(h323_conf_id))
				If Repository.StartPackets.Contains(SessionID) Then Repository.StartPackets.Remove(SessionID)
				Repository.StartPackets.Add(SessionID, Packet)
			End If

			Dim CallType As String = LCase(CStr(Packet.GetAttribValue(h323_call_type)))
			Dim CallOrigin As String = LCase(CStr(Packet.GetAttribValue(h323_call_origin)))

			' The attribute value carries its own name prefix, so the match is against
			' "h323-call-type=" plus the configured type, in lower case; a missing attribute
			' becomes an empty string and never matches.
			If CallType <> "h323-call-type=" & Settings.VoIP_Call_Type.ToLower Then
				Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbNewLine & Now & " --> VoIP: Stop Packet was ignored. " & CStr(Packet.GetAttribValue(h323_call_type)))
				Exit Sub
			End If

			If CallOrigin <> "h323-call-origin=" & Settings.VoIP_Call_Origin.ToLower Then
				Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbNewLine & Now & " --> VoIP: Stop Packet was ignored. " & CStr(Packet.GetAttribValue(h323_call_origin)))
				Exit Sub
			End If
		End If

		Dim Info As AccountingData = CreateAccountingInfo(Packet)
		DAL.SetConnectedInfo(Info)
	End Sub

	''' <summary>
	''' Handles accounting packets other than start and stop; beyond logging and building the
	''' record, only Acct-Status-Type 3 (Interim-Update in RADIUS) is acted on.
	''' </summary>
	Sub AccountingOther(ByVal Packet As Common.RadiusPacket) Implements Common.IBusiness.AccountingOther
		If (Settings.BusLayerCode And 1) <> 1 Then Exit Sub
		If Settings.PacketLog Then LogPacket(Packet, "")

		Dim Info As AccountingData = CreateAccountingInfo(Packet)
		AddUsageInfo(Packet, Info)

		Select Case CType(Packet.GetAttribValue("Acct-Status-Type"), Integer)
			Case 3
				DAL.SetInterim(Info)

				' The interim packet also serves to check whether the session has passed its
				' account's end date or run out of credit.
				If Settings.DisconnectMessage Then
					'Check if the user is exceeding Credit/Time Limit
					Dim ClientInfo As ClientInfo = Settings.Clients.GetClient(Info.NasIP)
					' A NAS that is not a client, or an IncomingPort of 0, cannot take disconnect
					' requests.
					If ClientInfo Is Nothing OrElse ClientInfo.IncomingPort = 0 Then Exit Select

					' Repeats the lookup made in Authenticate, so the same fees, balance and end
					' date apply.
					Dim UserInfo As New LoginInfo
					UserInfo.LoginID = CType(Packet.GetAttribValue("User-Name"), String)
					If Settings.EnableVoIP Then
						UserInfo.VoIP = Settings.EnableVoIP
						UserInfo.DialedNumber = CType(Packet.GetAttribValue("Called-Station-Id"), String)
					End If
					DAL.GetLoginInfo(UserInfo)

					Dim User As New ConnectedInfo
					User.AcctSessionId = Info.AcctSessionId
					User.IP = Info.IP
					User.LoginID = Info.LoginID
					User.NasIP = Info.NasIP
					User.NASPort = Info.NasPort
					User.StartTime = Info.StartTime

					If UserInfo.EndDate <= Now Then
						SendDisconnectMessage(User, ClientInfo)
					Else
						If UserInfo.BillingModel = 1 Or UserInfo.MinuteFee < 0 Or UserInfo.MinuteFee2 < 0 Then
							If UserInfo.MinuteFee <> 0 Or UserInfo.MinuteFee2 <> 0 Then
								' The session start is rebuilt from Acct-Session-Time so
								' AllowedSeconds walks the tariff periods from the time of day the
								' session began; TimeOfDay is read-only, so the advance
								' AllowedSeconds makes does not reach Info.
								Info.StartTime = Now.AddSeconds(-Info.TotalTime)
								' The full balance is used here, without the per-call surcharges
								' that Authenticate sets aside.
								Dim AllowedTime As Long = AllowedSeconds(UserInfo.Balance, Info.StartTime.TimeOfDay, DateTime.Parse(UserInfo.StartTime).TimeOfDay, DateTime.Parse(UserInfo.EndTime).TimeOfDay, UserInfo.MinuteFee, UserInfo.MinuteFee2)
								If Info.TotalTime > AllowedTime Then
									SendDisconnectMessage(User, ClientInfo)
								End If
							End If
						End If
					End If
				End If
		End Select
	End Sub

	''' <summary>
	''' Closes a session: writes the disconnect record, applies the VoIP filters and charged-cause
	''' list, records the stop, debits the customer and drops the stored start packet.
	''' </summary>
	Sub AccountingStop(ByVal Packet As Common.RadiusPacket) Implements Common.IBusiness.AccountingStop
		If (Settings.BusLayerCode And 1) <> 1 Then Exit Sub

		If Settings.PacketLog Then LogPacket(Packet, "")

		If Packet.GetAttribValue("User-Name") Is Nothing Then ' Make sure Packet is proper
			Trace.WriteLineIf(Settings.LogMode.TraceError, vbNewLine & Now & " : UserID not present in packet.")
			' The start packet is dropped even for a malformed stop, so it does not wait for the
			' 24-hour sweep.
			RemoveStartPacketFromRepository(Packet.GetAttribValue(h323_conf_id))
			Exit Sub
		End If

		Dim Info As AccountingData = CreateAccountingInfo(Packet)
		AddUsageInfo(Packet, Info)

		Info.CallingStationID = CType(Packet.GetAttribValue("Calling-Station-Id"), String)
		Info.DialedNumber = CType(Packet.GetAttribValue("Called-Station-Id"), String)
		' SetDisconnect runs before the VoIP filters, so calls they ignore still get a disconnect
		' record; those early exits leave the start packet for the sweep.
		DAL.SetDisconnect(Info)

		If Settings.EnableVoIP Then
			Dim CallType As String = LCase(CStr(Packet.GetAttribValue(h323_call_type)))
			Dim CallOrigin As String = LCase(CStr(Packet.GetAttribValue(h323_call_origin)))

			If CallType <> "h323-call-type=" & Settings.VoIP_Call_Type.ToLower Then
				Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbNewLine & Now & " --> VoIP: Stop Packet was ignored. " & CStr(Packet.GetAttribValue(h323_call_type)))
				Exit Sub
			End If

			If CallOrigin <> "h323-call-origin=" & Settings.VoIP_Call_Origin.ToLower Then
				Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbNewLine & Now & " --> VoIP: Stop Packet was ignored. " & CStr(Packet.GetAttribValue(h323_call_origin)))
				Exit Sub
			End If

			Info.VoIP = Settings.EnableVoIP
		End If

		' Only calls whose cause is in the comma-separated list are charged; with "10, 1F", a
		' cause of "h323-disconnect-cause=1F" is charged. A packet with no cause attribute goes on
		' and is charged.
		If Settings.EnableVoIP And Settings.VoIP_Disconnect_Causes_Charged <> "" Then
			Dim CauseValue As String = CStr(Packet.GetAttribValue("h323-disconnect-cause"))

			Dim Charged As Boolean = False
			If CauseValue <> "" Then
				Dim Cause As String
				For Each Cause In Settings.VoIP_Disconnect_Causes_Charged.Split(",")
					If CauseValue = "h323-disconnect-cause=" & Cause.Trim Then Charged = True
				Next

				If Not Charged Then
					Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbNewLine & Now & " --> VoIP: Stop Packet not logged. " & CauseValue)
					RemoveStartPacketFromRepository(Packet.GetAttribValue(h323_conf_id))
					Exit Sub
				End If
			End If
		End If

		' The fields read below are those Info holds after SetStop. A zero TotalTime or CustomerID
		' ends the handler before charging and before the start packet is dropped.
		DAL.SetStop(Info)
		If Info.TotalTime = 0 Then Exit Sub
		If Info.CustomerID = 0 Then Exit Sub

		' Surcharges alone can make a free service chargeable, hence the second condition.
		If Info.MinuteFee1 + Info.MinuteFee2 + Info.KByteFee > 0 Or Info.EnableSurcharges Then
			Dim TotalSurcharges As Decimal
			If Info.EnableSurcharges Then
				' Per-minute surcharges are folded into Info.MinuteFee1 and MinuteFee2 through
				' ByRef, so CreditUsed below already includes them.
				CheckSurcharges(Packet, Info.ServiceID, Info.MinuteFee1, Info.MinuteFee2, TotalSurcharges)

				If Packet.Attribs.Contains(h323_conf_id) Then
					Dim StartPacket As RadiusPacket = CType(Repository.StartPackets(CStr(Packet.GetAttribValue(h323_conf_id))), RadiusPacket)
					If Not StartPacket Is Nothing Then CheckSurcharges(StartPacket, Info.ServiceID, Info.MinuteFee1, Info.MinuteFee2, TotalSurcharges)
				End If
			End If

			Dim DividedBy As Decimal = 1
			If Settings.BySeconds Then
				 DividedBy = 60
			End If

			' Example with BySeconds: MinuteFee1 0.60 over Seconds1 90 is 0.90, MinuteFee2 0.30
			' over Seconds2 30 is 0.15, KByteFee 0.001 × Bandwidth 200 is 0.20, and a 0.10
			' per-call surcharge makes 1.35.
			Dim CreditUsed As Decimal = TotalSurcharges + Info.MinuteFee1 / DividedBy * Info.Seconds1 + Info.MinuteFee2 / DividedBy * Info.Seconds2 + Info.KByteFee * Info.Bandwidth
			DAL.UpdateBalance(Info.CustomerID, CreditUsed)
		End If

		RemoveStartPacketFromRepository(Packet.GetAttribValue(h323_conf_id))
	End Sub

	''' <summary>
	''' The three forwarding hooks only log the packet together with the address it is forwarded to.
	''' </summary>
	Sub OnForwardRequest(ByVal Packet As Common.RadiusPacket, ByVal TargetIP As String) Implements Common.IBusiness.OnForwardRequest
		If (Settings.BusLayerCode And 1) <> 1 Then Exit Sub
		If Settings.PacketLog Then LogPacket(Packet, TargetIP)
	End Sub

	Sub OnForwardAccounting(ByVal Packet As Common.RadiusPacket, ByVal TargetIP As String) Implements Common.IBusiness.OnForwardAccounting
		If (Settings.BusLayerCode And 1) <> 1 Then Exit Sub
		If Settings.PacketLog Then LogPacket(Packet, TargetIP)
	End Sub

	Sub OnForwardToNAS(ByVal Packet As Common.RadiusPacket, ByVal TargetIP As String) Implements Common.IBusiness.OnForwardToNAS
		If (Settings.BusLayerCode And 1) <> 1 Then Exit Sub
		If Settings.PacketLog Then LogPacket(Packet, TargetIP)
	End Sub

	Sub LoadConfig() Implements Common.IBusiness.LoadConfig
		DAL.LoadConfig()
	End Sub

	Function LoadClients() As Common.ClientsCollection Implements Common.IBusiness.LoadClients
		Return DAL.LoadClients
	End Function

	Function WriteError(ByVal Message As String, Optional ByVal ErrorID As Long = 0) As Long Implements Common.IBusiness.WriteError
		Return DAL.WriteError(Message, ErrorID)
	End Function

	''' <summary>
	''' Sends balance and service-end notices to the addresses DataAccess returns, then hands every
	''' notified address to MarkEmailsSent; a threshold below zero turns its notice off.
	''' </summary>
	Sub NotifyByEmail(ByVal State As Object) Implements Common.IBusiness.NotifyByEmail
		If Settings.SMTP_Server <> "" Then SmtpMail.SmtpServer = Settings.SMTP_Server

		Dim List As ArrayList
		Dim Email As String

		Dim Reset As New ArrayList()

		If Settings.Notif_Credit_Lessthan >= 0 Then
			List = DAL.GetEmailsToNotify(1)
			' One MailMessage is reused, with To replaced for each recipient.
			Dim NewMailMsg As MailMessage = LoadMessage("Notify_Balance.xml")
			' A template that does not load (LoadMessage returns Nothing) sends no notice.
			If Not NewMailMsg Is Nothing Then
				For Each Email In List
					NewMailMsg.To = Email
					SmtpMail.Send(NewMailMsg)
					Trace.WriteLineIf(Settings.LogMode.TraceVerbose, "Email Sent to :" & Email)
					' Addresses are quoted as SQL string literals with single quotes doubled; if
					' Send throws, the loop ends and MarkEmailsSent is not reached.
					Reset.Add("'" & Replace(Email, "'", "''") & "'")
				Next
			End If
		End If

		If Settings.Notif_Days_Befor >= 0 Then
			List = DAL.GetEmailsToNotify(2)
			Dim NewMailMsg As MailMessage = LoadMessage("Notify_ServiceEnd.xml")
			If Not NewMailMsg Is Nothing Then
				For Each Email In List
					NewMailMsg.To = Email
					SmtpMail.Send(NewMailMsg)
					Trace.WriteLineIf(Settings.LogMode.TraceVerbose, "Email Sent to :" & Email)
					Reset.Add("'" & Replace(Email, "'", "''") & "'")
				Next
			End If
		End If

		' Called even when nothing was sent, with an empty list.
		DAL.MarkEmailsSent(Reset)

	End Sub

	''' <summary>
	''' Closes sessions that stopped reporting, disconnects sessions past their limits, runs
	''' database maintenance and sweeps old VoIP start packets, then flushes the trace.
	''' </summary>
	Sub ScheduledMaintenance(ByVal State As Object) Implements Common.IBusiness.ScheduledMaintenance
		If Settings.Acct_Interim_Interval >= 60 Then 'If Interim is disabled by "0" or if value is too low

			'Monitor users disconnected WITHOUT receiving Stop packets ---------------------------------------------
			'Check for users to be disconnected and save InOctets of evey user (also its required in DB maintenance)
			Dim Info As AccountingData
			' Each session DataAccess reports as gone without a stop packet gets a disconnect
			' record, a stop record and a debit.
			Dim UsersToDisconnect As Collection = DAL.CheckForDisconnectedUsers

			For Each Info In UsersToDisconnect
				DAL.SetDisconnect(Info) ' save In/Out to Audit table

				DAL.SetStop(Info) ' Get Charging info from Config.

				If Info.MinuteFee1 + Info.MinuteFee2 + Info.KByteFee > 0 Then
					Dim CreditUsed As Decimal
					' The charge here is each minute fee times its seconds plus KByteFee times
					' Bandwidth, with no BySeconds divisor and no surcharges.
					CreditUsed = Info.MinuteFee1 * Info.Seconds1 + Info.MinuteFee2 * Info.Seconds2 + Info.KByteFee * Info.Bandwidth
					DAL.UpdateBalance(Info.CustomerID, CreditUsed)
				End If
				Trace.WriteLineIf(Settings.LogMode.TraceError, vbNewLine & Now & ": User """ & Info.LoginID & """ was removed from Connected table.")
			Next
		End If
		'-------------------------------------------------------------------------------------------------------------

		If Settings.DisconnectMessage Then
			'Check if Connected users had reached their Credit/Time Limit
			Dim UsersToCheck As Collection = DAL.GetConnectedUsersToCheck

			Dim User As ConnectedInfo
			For Each User In UsersToCheck
				Dim ClientInfo As ClientInfo = Settings.Clients.GetClient(User.NasIP)
				' Users whose NAS is not a known client, or whose client has no incoming port,
				' cannot be sent a disconnect request and are skipped.
				If Not ClientInfo Is Nothing AndAlso ClientInfo.IncomingPort <> 0 Then
					If User.ExpirationDate <= Now Then
						SendDisconnectMessage(User, ClientInfo)
					Else
						If User.BillingModel = 1 Or User.MinuteFee < 0 Or User.MinuteFee2 < 0 Then
							If User.MinuteFee <> 0 Or User.MinuteFee2 <> 0 Then
								' AllowedSeconds starts at the session's time of day and UsedTime
								' runs from that StartTime to now; 500 allowed seconds against a
								' session started 600 seconds ago triggers a disconnect.
								Dim AllowedTime As Long = AllowedSeconds(User.Balance, User.StartTime.TimeOfDay, DateTime.Parse(User.ServiceStart).TimeOfDay, DateTime.Parse(User.ServiceEnd).TimeOfDay, User.MinuteFee, User.MinuteFee2)
								Dim UsedTime As Double = Now.Subtract(User.StartTime).TotalSeconds
								If UsedTime > AllowedTime Then
									SendDisconnectMessage(User, ClientInfo)
								End If
							End If
						End If
					End If
				End If
			Next
		End If

		DAL.RunMaintenance()

		If Repository.StartPackets.Count > 0 Then
			Dim TotalBefore As Integer = Repository.StartPackets.Count

			' Conf IDs are collected first and removed after the loop, because changing the
			' collection while enumerating its Values invalidates the enumerator.
			Dim Removed As New StringCollection
			Dim StartPacket As RadiusPacket
			For Each StartPacket In Repository.StartPackets.Values
				' A start packet older than 24 hours counts as abandoned; its key is re-read from
				' h323-conf-id, the attribute AccountingStart stored it under.
				If StartPacket.DateCreated < Now.AddHours(-24) Then
					Removed.Add(CStr(StartPacket.GetAttribValue(h323_conf_id)))
				End If
			Next

			Dim SessionID As String
			For Each SessionID In Removed
				Repository.StartPackets.Remove(SessionID)
			Next

			Trace.WriteLine(vbNewLine & String.Format("{0}: Removed {1} out of {2} StartPackets from Repository.", Now, Removed.Count, TotalBefore))
		End If

		Trace.WriteLineIf(Settings.LogMode.TraceVerbose, vbNewLine & Now & ": Scheduled Maintenance Process Completed.")
		Trace.Flush()
	End Sub
#End Region

#Region " Private Methods "

	''' <summary>
	''' Builds one RADIUS attribute as a type byte, a length byte (value length plus the two header
	''' bytes) and the value; a value over 253 bytes cannot fit the length byte, and the conversion
	''' fails.
	''' </summary>
	Private Function AttributeBytes(ByVal Code As Integer, ByVal Value() As Byte) As Byte()
		Dim res(1) As Byte
		res(0) = CType(Code, Byte)
		res(1) = CType(Value.Length + 2, Byte)
		Return ByteUtils.MergeArrays(res, Value)
	End Function

	Private Sub RemoveStartPacketFromRepository(ByVal SessionID As Object)
		' When the packet has no conf ID there is nothing to remove.
		If SessionID Is Nothing Then Exit Sub

		Repository.StartPackets.Remove(CStr(SessionID))
	End Sub

	''' <summary>
	''' The start time is stamped as Now; AddUsageInfo and AccountingOther overwrite it later.
	''' </summary>
	Private Function CreateAccountingInfo(ByRef Packet As RadiusPacket) As AccountingData
		Return New AccountingData(CStr(Packet.GetAttribValue("User-Name")), CStr(Packet.GetAttribValue("NAS-IP-Address")), CStr(Packet.GetAttribValue("NAS-Port")), CType(Packet.GetAttribValue("Framed-IP-Address"), String), CType(Packet.GetAttribValue("Acct-Session-Id"), String), Now)
	End Function

	''' <summary>
	''' ByRef lets the caller's record receive session time, octet counts and termination cause.
	''' </summary>
	Private Sub AddUsageInfo(ByRef Packet As RadiusPacket, ByRef Info As AccountingData)
		Info.BySeconds = Settings.BySeconds

		'Calculate Total
		Info.TotalTime = CInt(Packet.GetAttribValue("Acct-Session-Time"))

		' Missing attributes convert to 0. Each gigaword adds 2^32 octets: Input-Octets 100 with
		' Input-Gigawords 2 gives 2 × 4294967296 + 100 = 8589934692.
		Info.InOctets = CLng(Packet.GetAttribValue("Acct-Input-Octets"))
		If Not Packet.GetAttribValue("Acct-Input-Gigawords") Is Nothing Then
			Info.InOctets += CLng(Packet.GetAttribValue("Acct-Input-Gigawords")) * 4294967296
		End If

		Info.OutOctets = CLng(Packet.GetAttribValue("Acct-Output-Octets"))
		If Not Packet.GetAttribValue("Acct-Output-Gigawords") Is Nothing Then
			Info.OutOctets += CLng(Packet.GetAttribValue("Acct-Output-Gigawords")) * 4294967296
		End If

		Info.TerminationCause = CType(Packet.GetAttribValue("Acct-Terminate-Cause"), Integer)
		Info.StartTime = Now
	End Sub

	''' <summary>
	''' Computes how many seconds Balance buys from CurrentTime, walking tariff periods forward.
	''' Balance is reduced as the recursion goes, in a copy; CurrentTime is ByRef and is advanced, so
	''' a variable passed for it changes in the caller. Example: fee 0.60/min, window 08:00–18:00,
	''' time 08:00:00, balance 5 gives 0.01 per second and 500 seconds.
	''' </summary>
	Private Function AllowedSeconds(ByVal Balance As Decimal, ByRef CurrentTime As TimeSpan, ByVal StartTime As TimeSpan, ByVal EndTime As TimeSpan, ByVal Fee1 As Decimal, ByVal Fee2 As Decimal) As Long
		Dim SelectedMinuteFee As Decimal
		Dim SelectedEndTime As TimeSpan

		' Inside the window the period-1 fee applies up to EndTime; before it, the period-2 fee
		' applies up to StartTime; after it, up to 23:59:59, and the next call goes on from
		' midnight.
		If StartTime <= CurrentTime And CurrentTime <= EndTime Then
			SelectedMinuteFee = Fee1
			SelectedEndTime = EndTime
		Else
			SelectedMinuteFee = Fee2
			If StartTime > CurrentTime Then
				SelectedEndTime = StartTime
			Else
				SelectedEndTime = New TimeSpan(23, 59, 59)
			End If
		End If

		' A fee of zero or less for the current period reaches End Function without a Return, so
		' the Long default 0 comes back and adds nothing.
		If SelectedMinuteFee > 0 Then
			SelectedMinuteFee = SelectedMinuteFee / 60

			' The +1 counts the end second itself, so 20:00:00 to 23:59:59 gives 14400; fractional
			' seconds from Now are rounded when stored in the Long.
			Dim Seconds As Long = SelectedEndTime.Subtract(CurrentTime).TotalSeconds + 1
			If Seconds * SelectedMinuteFee > Balance Then
				' Partly affordable segment: the balance converts to seconds at the per-second
				' rate, rounded to a whole Long, and the walk stops.
				Seconds = Balance / SelectedMinuteFee
				Return Seconds
			Else
				Balance = Balance - Seconds * SelectedMinuteFee
				' Fully affordable segment: the cost is deducted and the walk resumes one second
				' after its end; 23:59:59 plus one second is 1.00:00:00, which the Days check
				' brings back to 00:00:00.
				CurrentTime = SelectedEndTime.Add(TimeSpan.FromSeconds(1))
				If CurrentTime.Days > 0 Then
					CurrentTime = CurrentTime.Subtract(TimeSpan.FromDays(CurrentTime.Days))
				End If

				Seconds += AllowedSeconds(Balance, CurrentTime, StartTime, EndTime, Fee1, Fee2)

				Return Seconds
			End If
		End If
	End Function

	''' <summary>
	''' Adds each surcharge of the service whose condition holds for Packet: Type 0 values go onto
	''' both minute fees, other types onto PerCall. The ByRef arguments carry the totals back, so
	''' repeated calls accumulate.
	''' </summary>
	Private Sub CheckSurcharges(ByVal Packet As RadiusPacket, ByRef ServiceID As Integer, ByRef Fee1 As Decimal, ByRef Fee2 As Decimal, ByRef PerCall As Decimal)
		Dim Charge As Surcharge
		For Each Charge In DAL.LoadSurcharges(ServiceID).Values
			If EvaluateAttribute(Packet, Charge.EvalName, Charge.EvalType, Charge.EvalValue) Then
				If Charge.Type = 0 Then
					Fee1 += Charge.Value
					Fee2 += Charge.Value
				Else
					PerCall += Charge.Value
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' An empty AttribName matches any packet, a named attribute missing from the packet never
	''' matches, and otherwise the packet's value is compared with Value as strings.
	''' </summary>
	Private Function EvaluateAttribute(ByVal Packet As RadiusPacket, ByVal AttribName As String, ByVal EvalType As EvaluationType, ByVal Value As String) As Boolean
		Dim matched As Boolean = True

		If AttribName <> "" Then
			Dim ValueToEvaluate As String = CStr(Packet.GetAttribValue(AttribName))

			If Not IsNothing(ValueToEvaluate) Then
				Select Case EvalType
					Case EvaluationType.EqualTo
						' Each test reads as (comparison) = False, clearing matched when the
						' comparison fails. Ordering tests compare text, not numbers, so "9" is
						' greater than "10". An EvalType not listed leaves matched True.
						If ValueToEvaluate = Value = False Then matched = False
					Case EvaluationType.NotEqualTo
						If ValueToEvaluate <> Value = False Then matched = False
					Case EvaluationType.LessThan
						If ValueToEvaluate < Value = False Then matched = False
					Case EvaluationType.LessThanOrEqual
						If ValueToEvaluate <= Value = False Then matched = False
					Case EvaluationType.GreaterThan
						If ValueToEvaluate > Value = False Then matched = False
					Case EvaluationType.GreaterThanOrEqual
						If ValueToEvaluate >= Value = False Then matched = False
					Case EvaluationType.Contains
						If ValueToEvaluate.IndexOf(Value) <> -1 = False Then matched = False
					Case EvaluationType.StartsWith
						If ValueToEvaluate.StartsWith(Value) = False Then matched = False
					Case EvaluationType.EndsWith
						If ValueToEvaluate.EndsWith(Value) = False Then matched = False
				End Select
			Else
				matched = False
			End If
		Else
			matched = True
		End If

		Return matched
	End Function

	Private Sub LogPacket(ByVal Packet As RadiusPacket, ByVal TargetIP As String)
		' TargetIP is empty for received packets and holds the target address for forwarded ones;
		' each column named in Settings.LogColumns is recorded with the packet's value for it.
		Dim Entry As New PacketData([Enum].GetName(GetType(PacketType), Packet.Code), TargetIP)

		Dim name As String
		For Each name In Settings.LogColumns
			Entry.Attribs.Add(name, Packet.GetAttribValue(name))
		Next

		DAL.WritePacketLog(Entry)
	End Sub

	Private Sub SendDisconnectMessage(ByVal User As ConnectedInfo, ByVal Client As ClientInfo)
		' The identifier goes from 254 to 0, so values run 0 to 254.
		PacketID += 1
		If PacketID > 254 Then PacketID = 0

		' Buffer for the 16-byte authenticator field of the RADIUS header.
		Dim Auth(15) As Byte

		Dim Packet As New RadiusPacket(PacketType.DisconnectRequest, CType(PacketID, Byte), Auth)
		' The client's shared secret is turned into bytes with UTF-7.
		Packet.Secret = System.Text.Encoding.UTF7.GetBytes(Client.Secret)
		Packet.SetAttrib("NAS-IP-Address", User.NasIP)
		Packet.SetAttrib("User-Name", User.LoginID)
		If User.IP <> "" Then Packet.SetAttrib("Framed-IP-Address", User.IP)
		If User.AcctSessionId <> "" Then Packet.SetAttrib("Acct-Session-Id", User.AcctSessionId)

		' The request goes to the session's NAS address at the client's IncomingPort over a fresh
		' UDP socket, which Finally closes even when the Catch exits.
		Dim Target As New IPEndPoint(IPAddress.Parse(User.NasIP), Client.IncomingPort)
		Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

		Try
			Packet.SendPacket(s, Target)
		Catch e As SocketException
			Trace.WriteLineIf(Settings.LogMode.TraceError, "Error sending the Disconnect-Message: " & e.Message)
			' On a socket error no disconnect record is written; other exceptions propagate.
			Exit Sub
		Finally
			s.Close()
		End Try

		' The disconnect record keeps the session's original start time.
		DAL.SetDisconnect(New AccountingData(User.LoginID, User.NasIP, User.NASPort, User.IP, User.AcctSessionId, User.StartTime))

		Trace.WriteLineIf(Settings.LogMode.TraceError, vbNewLine & Now & ": Disconnect-Message was sent for user """ & User.LoginID & """")
	End Sub

	''' <summary>
	''' Builds a MailMessage from an XML template in the application base directory: root children
	''' named from, subject and body in any letter case, each child of body adding one line. Only
	''' XmlException is caught, logged and answered with Nothing; other load failures such as a
	''' missing file propagate.
	''' </summary>
	Private Function LoadMessage(ByVal FileName As String) As MailMessage
		Dim xmldoc As New XmlDocument
		Try
			xmldoc.Load(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, FileName))
		Catch e As XmlException
			Settings.RadiusLog.WriteEntry(vbNewLine & "Error in LoadMessage: (" & FileName & ")" & Tools.GetAllErrorMessages(e), EventLogEntryType.Error)
			Return Nothing
		End Try

		Dim Message As New MailMessage
		Dim Node As XmlNode ' Level 1
		Dim ChildNode As XmlNode ' Level 2
		Dim NodeName As String
		For Each Node In xmldoc.DocumentElement.ChildNodes
			NodeName = Node.Name.ToLower
			If NodeName = "from" Then
				Message.From = Node.InnerText
			ElseIf NodeName = "subject" Then
				Message.Subject = Node.InnerText
			ElseIf NodeName = "body" Then
				For Each ChildNode In Node.ChildNodes
					Message.Body &= ChildNode.InnerText & System.Environment.NewLine
				Next
			End If
		Next

		Return Message
	End Function

#End Region

End Class
