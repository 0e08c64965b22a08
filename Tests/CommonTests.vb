Imports System.Security.Cryptography

Public Class CommonTests
    ''' <summary>
    ''' UTF-7 bytes, as the service makes from a client's secret.
    ''' </summary>
    Private Shared ReadOnly Secret As Byte() = Encoding.UTF7.GetBytes("testing123")

    'Отправляет пакет через петлевой интерфейс и возвращает принятые байты
    Private Shared Function Send(ByVal Packet As RadiusPacket) As Byte()
        ' The receiver binds to loopback port 0 to get a free port, so Send returns exactly the
        ' bytes that went out.
        Using Receiver As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)), Sender As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Packet.SendPacket(Sender, Receiver.Client.LocalEndPoint)
            Return Receiver.Receive(Nothing)
        End Using
    End Function

    'Аутентификатор пакета равен MD5 пакета с Auth на его месте и секрета
    Private Shared Function Signed(ByVal Data As Byte(), ByVal Auth As Byte(), ByVal Key As Byte()) As Boolean
        ' The check works on a copy so Data stays unchanged: Auth goes into bytes 4 to 19, the key
        ' is appended, and the MD5 must equal the authenticator that was sent.
        Dim Copy As Byte() = Data.Clone
        Auth.CopyTo(Copy, 4)
        Return Convert.ToBase64String(MD5.Create.ComputeHash(ByteUtils.MergeArrays(Copy, Key))) = Convert.ToBase64String(Data, 4, 16)
    End Function

    <Fact>
    Public Sub AttributesOfEveryTypeSurviveSendAndParse()
        Dictionary.Load()
        Dim Packet As New RadiusPacket(PacketType.Accounting_Request, 7, New Byte(15) {})
        Packet.Secret = Secret
        Packet.SetAttrib("User-Name", "alice")
        ' 3000000000 is above Int32's range and checks that the 32-bit value comes back whole.
        Packet.SetAttrib("Acct-Input-Octets", 3000000000L)
        Packet.SetAttrib("NAS-IP-Address", "10.1.2.3")
        ' A vendor-specific attribute with vendor attribute number 24.
        Packet.SetAttrib(Packet.H323VendorID, 24, "h323-conf-id=ABC", False)
        Packet.SetAttrib("Class", New Byte() {1, 2})
        ' A second Class attribute is kept as a separate entry, not merged with the first.
        Packet.SetAttrib("Class", New Byte() {3})
        Dim Data As Byte() = Send(Packet)
        'Accounting-Request подписан аутентификатором запроса
        Assert.True(Signed(Data, New Byte(15) {}, Secret))

        Dim Parsed As New RadiusPacket(Data, Secret)
        Assert.Equal(PacketType.Accounting_Request, Parsed.Code)
        Assert.Equal(7, Parsed.Identifier)
        ' Attribute names are looked up without regard to case.
        Assert.Equal("alice", Parsed.GetAttribValue("user-name"))
        Assert.Equal(3000000000L, Parsed.GetAttribValue("Acct-Input-Octets"))
        Assert.Equal("10.1.2.3", Parsed.GetAttribValue("NAS-IP-Address"))
        Assert.Equal("h323-conf-id=ABC", Parsed.GetAttribValue("h323-conf-id"))
        Assert.True(Parsed.Attribs.Contains("H323-CONF-ID"))
        Assert.Null(Parsed.GetAttribValue("Acct-Session-Id"))
        ' Six entries: User-Name, Acct-Input-Octets, NAS-IP-Address, h323-conf-id and both Class
        ' values, the last being {3}.
        Assert.Equal(6, Parsed.Attribs.Count)
        Assert.Equal(New Byte() {3}, Parsed.Attribs(5))
    End Sub

    <Fact>
    Public Sub ParsingSkipsUnknownAttributesAndRefusesBadLengths()
        Dictionary.Load()
        'Атрибут 200 и VSA производителя 311 словарю неизвестны, за ними User-Name "b"
        Dim Data As Byte() = ByteUtils.MergeArrays(New Byte() {4, 1, 0, 35}, New Byte(15) {}, New Byte() {200, 3, 0, 26, 9, 0, 0, 1, 55, 1, 3, 65, 1, 3, 98})
        Dim Parsed As New RadiusPacket(Data, Secret)
        Assert.Equal(1, Parsed.Attribs.Count)
        Assert.Equal("b", Parsed.GetAttribValue("User-Name"))

        ' Byte 21 is the length of the type-200 attribute, and 30 would run past the end of the
        ' packet.
        Data(21) = 30
        Assert.Throws(Of ArgumentException)(Function() New RadiusPacket(Data, Secret))
    End Sub

    <Fact>
    Public Sub ReplyCarriesResponseAndMessageAuthenticators()
        Dictionary.Load()
        ' A Guid's 16 bytes serve as a random request authenticator.
        Dim RequestAuth As Byte() = Guid.NewGuid.ToByteArray
        Dim Reply As New RadiusPacket(PacketType.Access_Challenge, 9, RequestAuth)
        Reply.Secret = Secret
        'EAP-Message длиннее 253 байт уходит двумя атрибутами
        Dim Eap(299) As Byte
        ' A non-zero last byte shows the tail survives the split into 253 + 47 bytes.
        Eap(299) = 1
        Reply.SetAttrib("EAP-Message", Eap)
        Dim Data As Byte() = Send(Reply)
        ' The response authenticator is an MD5 over the reply with the request authenticator in
        ' place, so another secret fails the check.
        Assert.True(Signed(Data, RequestAuth, Secret))
        Assert.False(Signed(Data, RequestAuth, Encoding.UTF7.GetBytes("other")))
        ' Both EAP-Message attributes are joined back into the original 300 bytes.
        Assert.Equal(Eap, CType(New RadiusPacket(Data, Secret).GetAttribValue("EAP-Message"), Byte()))

        'Message-Authenticator (байты 326-341): HMAC-MD5 пакета с аутентификатором запроса и нулями на своём месте
        Dim Copy As Byte() = Data.Clone
        RequestAuth.CopyTo(Copy, 4)
        ' Offset 326 is the 20-byte header plus 2 + 253 and 2 + 47 bytes of EAP-Message, plus the
        ' Message-Authenticator's own type and length bytes.
        Array.Clear(Copy, 326, 16)
        Assert.Equal(Convert.ToBase64String(New HMACMD5(Secret).ComputeHash(Copy)), Convert.ToBase64String(Data, 326, 16))
    End Sub

    <Fact>
    Public Sub PapComparesTheDecodedUserPassword()
        Dictionary.Load()
        Dim Request As New RadiusPacket(PacketType.Access_Request, 1, Guid.NewGuid.ToByteArray)
        Request.Secret = Secret
        ' The 22-character password fills two 16-byte hiding blocks.
        Request.SetAttrib("User-Password", "a fairly long password")
        Dim Data As Byte() = Send(Request)
        ' The password must not travel in clear text.
        Assert.DoesNotContain("fairly", Encoding.UTF8.GetString(Data))

        Dim Received As New RadiusPacket(Data, Secret)
        Dim Check As New Melretro.RADIUS.Common.Security
        ' Parsing decodes User-Password, so the right password is accepted and one with a
        ' different last letter is refused.
        Assert.Equal(1, Check.CheckPassword(Received, "bob", "a fairly long password", EAPTypes.None))
        Assert.Equal(0, Check.CheckPassword(Received, "bob", "a fairly long passwore", EAPTypes.None))
    End Sub

    <Fact>
    Public Sub ChapUsesTheChallengeOrElseTheAuthenticator()
        Dim Request As New RadiusPacket(PacketType.Access_Request, 1, Guid.NewGuid.ToByteArray)
        ' CHAP-Password is ident 42 followed by MD5(42, "pw", request authenticator), since there
        ' is no CHAP-Challenge yet.
        Request.SetAttrib("CHAP-Password", ByteUtils.MergeArrays(New Byte() {42}, MD5.Create.ComputeHash(ByteUtils.MergeArrays(New Byte() {42}, Encoding.UTF8.GetBytes("pw"), Request.Authenticator))))
        Dim Check As New Melretro.RADIUS.Common.Security
        Assert.Equal(1, Check.CheckPassword(Request, "bob", "pw", EAPTypes.None))
        Assert.Equal(0, Check.CheckPassword(Request, "bob", "px", EAPTypes.None))

        Request.SetAttrib("CHAP-Challenge", New Byte() {5, 6, 7})
        ' With a challenge present the hash must be over the challenge, so the answer made over
        ' the authenticator now fails.
        Assert.Equal(0, Check.CheckPassword(Request, "bob", "pw", EAPTypes.None))
    End Sub

    <Fact>
    Public Sub EapMd5ChallengesThenAcceptsOnlyTheRightAnswer()
        Dim Check As New Melretro.RADIUS.Common.Security
        ' Each round gets a fresh challenge and State; only the answer "pw" matches the stored
        ' password.
        For Each Answer As String In {"pw", "px"}
            'EAP-Response/Identity "bob"
            Dim Request As New RadiusPacket(PacketType.Access_Request, 1, New Byte(15) {})
            ' Code 2 (Response), identifier 7, length 8, type 1 (Identity) and "bob".
            Request.SetAttrib("EAP-Message", New Byte() {2, 7, 0, 8, 1, 98, 111, 98})
            Assert.Equal(2, Check.CheckPassword(Request, "bob", "pw", EAPTypes.MD5))
            Dim Eap As Byte() = Request.GetAttribValue("EAP-Message")
            ' Type 4 is MD5-Challenge.
            Assert.Equal(4, Eap(4))
            Dim Challenge(15) As Byte
            ' The challenge follows the 4-byte header, the type and the value-size byte.
            Array.Copy(Eap, 6, Challenge, 0, 16)

            Dim Response As New RadiusPacket(PacketType.Access_Request, 2, New Byte(15) {})
            ' Echoing State lets CheckPassword find the challenge it issued.
            Response.SetAttrib("State", Request.GetAttribValue("State"))
            ' The hash uses the challenge's identifier, 8 here, one above the Identity response's
            ' 7.
            Response.SetAttrib("EAP-Message", ByteUtils.MergeArrays(New Byte() {2, Eap(1), 0, 22, 4, 16}, MD5.Create.ComputeHash(ByteUtils.MergeArrays(New Byte() {Eap(1)}, Encoding.UTF8.GetBytes(Answer), Challenge))))
            Dim Expected As Integer = If(Answer = "pw", 1, 0)
            Assert.Equal(Expected, Check.CheckPassword(Response, "bob", "pw", EAPTypes.MD5))
            'EAP-Success (3) или EAP-Failure (4)
            Assert.Equal(4 - Expected, CType(Response.GetAttribValue("EAP-Message"), Byte())(0))
        Next
    End Sub
End Class
