'Типы EAP: значение - номер типа EAP (RFC 3748)
Public Enum EAPTypes
    None = 0
    MD5 = 4
End Enum

Public Class Security
    'Выданные вызовы EAP-MD5 по значению State
    Private Shared Challenges As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private Shared Random As New RNGCryptoServiceProvider

    'Проверяет пароль: 1 - принять, 0 - отказать, 2 - вызов (EAP)
    Public Function CheckPassword(ByVal Packet As RadiusPacket, ByVal Login As String, ByVal Password As String, ByVal EAPType As EAPTypes) As Integer
        ' With no EAP-Message the request is checked as CHAP when CHAP-Password is present,
        ' otherwise as PAP against the User-Password value.
        Dim Eap As Byte() = Packet.GetAttribValue("EAP-Message")
        If Eap Is Nothing Then
            Dim Chap As Byte() = Packet.GetAttribValue("CHAP-Password")
            If Chap Is Nothing Then Return If(String.Equals(Packet.GetAttribValue("User-Password"), Password), 1, 0)
            Dim Challenge As Byte() = Packet.GetAttribValue("CHAP-Challenge")
            ' Without a CHAP-Challenge attribute the request authenticator serves as the
            ' challenge, so a hash made over the authenticator fails once a challenge is added.
            If Challenge Is Nothing Then Challenge = Packet.Authenticator
            ' CHAP-Password is the ident byte followed by MD5(ident, password, challenge), so the
            ' hash is compared from offset 1.
            Return If(Matches(ByteUtils.MD5(New Byte() {Chap(0)}, Encoding.UTF8.GetBytes(Password), Challenge), Chap, 1), 1, 0)
        End If

        Dim Id As Byte = Eap(1)
        ' Eap(4) is the EAP type: 1 is an Identity response, which starts a new MD5 challenge.
        If EAPType = EAPTypes.MD5 And Eap(4) = 1 Then
            'Ответ Identity: посылаем EAP-Request MD5-Challenge
            Dim NewChallenge(15) As Byte, State(15) As Byte
            Random.GetBytes(NewChallenge)
            Random.GetBytes(State)
            Challenges(Convert.ToBase64String(State)) = NewChallenge
            Packet.SetAttrib("State", State, True)
            ' Code 1 (Request), identifier one above the response's and wrapping 255 to 0, and
            ' length 22 (4-byte header, type, value size, 16-byte challenge).
            Packet.SetAttrib("EAP-Message", ByteUtils.MergeArrays(New Byte() {1, (Id + 1) And 255, 0, 22, 4, 16}, NewChallenge), True)
            Return 2
        End If

        Dim Result As Integer = 0
        Dim Key As String = Convert.ToBase64String(If(Packet.GetAttribValue("State"), New Byte() {}))
        Dim Sent As Byte() = Challenges(Key)
        ' Removing the entry before the check lets each challenge be answered once; a missing or
        ' unknown State gives no entry, so the request is rejected.
        Challenges.Remove(Key)
        If EAPType = EAPTypes.MD5 And Eap(4) = EAPTypes.MD5 And Sent IsNot Nothing Then
            If Matches(ByteUtils.MD5(New Byte() {Id}, Encoding.UTF8.GetBytes(Password), Sent), Eap, 6) Then Result = 1
        End If
        'EAP-Success (3) или EAP-Failure (4)
        Packet.SetAttrib("EAP-Message", New Byte() {If(Result = 1, 3, 4), Id, 0, 4}, True)
        Return Result
    End Function

    Private Shared Function Matches(ByVal Hash As Byte(), ByVal Data As Byte(), ByVal Pos As Integer) As Boolean
        ' Data too short to hold 16 bytes from Pos gives False instead of an index error.
        If Data.Length < Pos + 16 Then Return False
        For i As Integer = 0 To 15
            If Hash(i) <> Data(Pos + i) Then Return False
        Next
        Return True
    End Function
End Class
