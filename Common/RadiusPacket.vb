'Пакет RADIUS (RFC 2865, 2866, 3579)
Public Class RadiusPacket
    Public Code As PacketType
    Public Identifier As Byte
    'Для ответа здесь хранится аутентификатор запроса
    Public Authenticator As Byte()
    Public Secret As Byte()
    Public DateCreated As Date = Now
    'Атрибуты по имени словаря, в порядке поступления
    Public Attribs As New AttribCollection
    Public ReadOnly H323VendorID As Integer = 9

    Public Sub New(ByVal Code As PacketType, ByVal Identifier As Byte, ByVal Authenticator As Byte())
        Me.Code = Code
        Me.Identifier = Identifier
        Me.Authenticator = Authenticator
    End Sub

    'Разбирает принятый пакет; байты после поля Length не читаются
    Public Sub New(ByVal Data As Byte(), ByVal Secret As Byte())
        Dim Length As Integer = 0
        ' Length is the big-endian value of bytes 2 and 3, read only when the 20-byte header is
        ' there; 0, 38 gives 38. Anything under 20 or past the data throws.
        If Data.Length >= 20 Then Length = Data(2) * 256 + Data(3)
        If Length < 20 OrElse Length > Data.Length Then Throw New ArgumentException("Wrong RADIUS packet length")
        Code = Data(0)
        Identifier = Data(1)
        Authenticator = New Byte(15) {}
        Array.Copy(Data, 4, Authenticator, 0, 16)
        ' Stored before ReadAttribs, because AddValue decrypts User-Password only when Secret is
        ' set.
        Me.Secret = Secret
        ReadAttribs(Data, 20, Length, 0)
    End Sub

    ''' <summary>
    ''' Walks type, length, value triples from Pos up to Last. Vendor is 0 at the top level and a
    ''' vendor id inside a Vendor-Specific attribute.
    ''' </summary>
    Private Sub ReadAttribs(ByVal Data As Byte(), ByVal Pos As Integer, ByVal Last As Integer, ByVal Vendor As Integer)
        Do While Pos < Last
            Dim Len As Integer = 0
            If Pos + 2 <= Last Then Len = Data(Pos + 1)
            ' A length under 2, one running past Last, or a Vendor-Specific (26) shorter than its
            ' 2 header and 4 vendor-id bytes is malformed.
            If Len < 2 OrElse Pos + Len > Last OrElse (Vendor = 0 And Data(Pos) = 26 And Len < 6) Then
                'Внутри VSA чужого формата дальше не читаем
                If Vendor <> 0 Then Exit Do
                Throw New ArgumentException("Wrong RADIUS attribute length")
            End If
            ' Holds Len - 2 bytes, the value without type and length: Len 6 gives 4 bytes.
            Dim Value(Len - 3) As Byte
            Array.Copy(Data, Pos + 2, Value, 0, Len - 2)
            If Vendor = 0 And Data(Pos) = 26 Then
                ' Reads the sub-attributes after the 4-byte vendor id, up to this attribute's end,
                ' taking the vendor id from the first four value bytes.
                ReadAttribs(Data, Pos + 6, Pos + Len, ToNumber(Value))
            Else
                Dim Attr As Attribute = If(Vendor = 0, Dictionary.GetAttrib(Data(Pos)), Dictionary.GetVSA(Vendor, Data(Pos)))
                ' Attributes the dictionary does not know are dropped.
                If Attr IsNot Nothing Then AddValue(Attr, Value)
            End If
            Pos += Len
        Loop
    End Sub

    Private Sub AddValue(ByVal Attr As Attribute, ByVal Value As Byte())
        Dim Result As Object = Value
        Select Case Attr.Type
            Case "integer", "date"
                Result = ToNumber(Value)
            Case "ipaddr"
                Result = New IPAddress(Value).ToString
            Case "string"
                Result = Encoding.UTF8.GetString(Value)
        End Select
        ' User-Password is decrypted from the raw bytes and its zero padding trimmed, replacing
        ' the typed value.
        If Attr.Code = 2 AndAlso Secret IsNot Nothing Then
            Result = Encoding.UTF8.GetString(HidePassword(Value, False)).TrimEnd(Chr(0))
        ElseIf Attr.Code = 79 AndAlso Attribs.Contains(Attr.Name) Then
            'Части EAP-Message склеиваются в одно сообщение
            Result = ByteUtils.MergeArrays(Attribs(Attr.Name), Value)
            ' Removed before the Add below, so one merged value remains under the name.
            Attribs.Remove(Attr.Name)
        End If
        Attribs.Add(Attr.Name, Result)
    End Sub

    Private Shared Function ToNumber(ByVal Value As Byte()) As Long
        ' Big-endian from the first four bytes: 0, 0, 1, 2 gives 258.
        Return Value(0) * 16777216L + Value(1) * 65536L + Value(2) * 256L + Value(3)
    End Function

    Private Shared Function NumberBytes(ByVal Value As Long) As Byte()
        ' The reverse for the low 32 bits: 258 gives 0, 0, 1, 2.
        Return New Byte() {(Value >> 24) And 255, (Value >> 16) And 255, (Value >> 8) And 255, Value And 255}
    End Function

    'Возвращает значение атрибута или Nothing
    Public Function GetAttribValue(ByVal Name As String) As Object
        Return Attribs(Name)
    End Function

    Public Sub SetAttrib(ByVal Name As String, ByVal Value As Object, Optional ByVal Replace As Boolean = False)
        If Replace Then Attribs.Remove(Name)
        ' Without Replace, another value joins any earlier ones of that name; with it, they are
        ' all removed first.
        Attribs.Add(Name, Value)
    End Sub

    Public Sub SetAttrib(ByVal Vendor As Integer, ByVal Code As Integer, ByVal Value As Object, ByVal Replace As Boolean)
        SetAttrib(Dictionary.GetVSA(Vendor, Code).Name, Value, Replace)
    End Sub

    'Шифрует или расшифровывает User-Password (RFC 2865, 5.2)
    Private Function HidePassword(ByVal Data As Byte(), ByVal Encrypt As Boolean) As Byte()
        ' Padded with zeros to a multiple of 16, at least 16: 5 bytes give 16, and 17 give 32.
        Dim Result(Math.Max(16, ((Data.Length + 15) \ 16) * 16) - 1) As Byte
        Data.CopyTo(Result, 0)
        Dim Previous As Byte() = Authenticator
        For Pos As Integer = 0 To Result.Length - 1 Step 16
            ' Each block's key is the MD5 of the secret and the previous cipher block, or of the
            ' secret and the request authenticator for the first block.
            Dim Key As Byte() = ByteUtils.MD5(Secret, Previous)
            Previous = New Byte(15) {}
            ' When decrypting, the cipher block is saved before the XOR; when encrypting, after
            ' it. Either way the chain runs on cipher text.
            If Not Encrypt Then Array.Copy(Result, Pos, Previous, 0, 16)
            For i As Integer = 0 To 15
                Result(Pos + i) = Result(Pos + i) Xor Key(i)
            Next
            If Encrypt Then Array.Copy(Result, Pos, Previous, 0, 16)
        Next
        Return Result
    End Function

    'Собирает пакет с аутентификатором и отправляет его
    Public Sub SendPacket(ByVal Socket As Socket, ByVal EndPoint As EndPoint)
        Dim Body As New IO.MemoryStream
        ' The 20 header bytes are reserved here and filled once the length is known.
        Body.Write(New Byte(19) {}, 0, 20)
        For i As Integer = 0 To Attribs.Count - 1
            ' Index access writes every value, repeated names included, in the order added; names
            ' the dictionary lacks are skipped.
            Dim Attr As Attribute = Dictionary.GetAttrib(Attribs.Keys(i))
            'Message-Authenticator считается заново
            If Attr IsNot Nothing AndAlso Attr.Code <> 80 Then WriteAttrib(Body, Attr, Attribs(i))
        Next
        Dim MessageAuth As Integer = 0
        If Attribs.Contains("EAP-Message") Then
            ' MessageAuth is the offset of the value of a zeroed Message-Authenticator, which is
            ' added whenever an EAP-Message is present.
            MessageAuth = Body.Length + 2
            Body.Write(New Byte() {80, 18}, 0, 2)
            Body.Write(New Byte(15) {}, 0, 16)
        End If
        Dim Data As Byte() = Body.ToArray
        Data(0) = Code
        Data(1) = Identifier
        Data(2) = Data.Length >> 8
        Data(3) = Data.Length And 255
        If Code = PacketType.Accounting_Request Or Code = PacketType.DisconnectRequest Then
            'Аутентификатор запроса: MD5 пакета с нулевым аутентификатором и секрета
            ByteUtils.MD5(Data, Secret).CopyTo(Data, 4)
        Else
            ' Replies first carry the request authenticator, so the HMAC-MD5 is computed over it,
            ' and the response authenticator then covers that HMAC.
            Authenticator.CopyTo(Data, 4)
            If MessageAuth > 0 Then
                Dim Hmac As New HMACMD5(Secret)
                Hmac.ComputeHash(Data).CopyTo(Data, MessageAuth)
            End If
            'Аутентификатор ответа считается от аутентификатора запроса
            If Code <> PacketType.Access_Request Then ByteUtils.MD5(Data, Secret).CopyTo(Data, 4)
        End If
        Socket.SendTo(Data, EndPoint)
    End Sub

    Private Sub WriteAttrib(ByVal Body As IO.MemoryStream, ByVal Attr As Attribute, ByVal Value As Object)
        Dim Bytes As Byte()
        ' Integer and date values go as four bytes, ipaddr as address bytes, and anything else as
        ' raw bytes or UTF-8 text.
        Select Case Attr.Type
            Case "integer", "date"
                Bytes = NumberBytes(CLng(Value))
            Case "ipaddr"
                Bytes = IPAddress.Parse(CStr(Value)).GetAddressBytes
            Case Else
                If TypeOf Value Is Byte() Then Bytes = Value Else Bytes = Encoding.UTF8.GetBytes(CStr(Value))
        End Select
        If Attr.Code = 2 Then Bytes = HidePassword(Bytes, True)
        ' A vendor attribute's value becomes the vendor id, the vendor code, and a length counting
        ' those two bytes plus the value.
        If Attr.Vendor <> 0 Then Bytes = ByteUtils.MergeArrays(NumberBytes(Attr.Vendor), New Byte() {Attr.VSACode, Bytes.Length + 2}, Bytes)
        'Длинное значение (EAP-Message) уходит несколькими атрибутами
        For Pos As Integer = 0 To Bytes.Length - 1 Step 253
            ' The length byte also counts the 2 header bytes, so pieces are at most 253 bytes: 600
            ' bytes go as 253, 253 and 94.
            Dim Len As Integer = Math.Min(253, Bytes.Length - Pos)
            Body.WriteByte(Attr.Code)
            Body.WriteByte(Len + 2)
            Body.Write(Bytes, Pos, Len)
        Next
    End Sub
End Class

'Атрибуты пакета: имя без учёта регистра, имя может повторяться
Public Class AttribCollection
    Inherits Specialized.NameObjectCollectionBase

    Public Sub Add(ByVal Name As String, ByVal Value As Object)
        ' BaseAdd keeps earlier entries with the same name, so a name can hold several values.
        BaseAdd(Name, Value)
    End Sub

    'Удаляет все атрибуты с этим именем
    Public Sub Remove(ByVal Name As String)
        BaseRemove(Name)
    End Sub

    Public Function Contains(ByVal Name As String) As Boolean
        ' A name stored with the value Nothing counts as absent.
        Return BaseGet(Name) IsNot Nothing
    End Function

    'Первое значение с этим именем
    Default Public ReadOnly Property Item(ByVal Name As String) As Object
        Get
            Return BaseGet(Name)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
        Get
            Return BaseGet(Index)
        End Get
    End Property
End Class
