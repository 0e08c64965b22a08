Imports System.Net.NetworkInformation
Imports System.Security.Cryptography.Xml
Imports System.Xml

''' <summary>
''' The two hardware codes that registration sends, and the check of a licence's signature.
''' </summary>
Public Class Licensing

    ' The maker's public key (an RSAKeyValue XML string) goes here; this project does not have
    ' it, so every licence is refused.
    Private Const PublicKey As String = ""

    ' Hardware code 1: MD5 of the computer's name and processor count.
    Public Shared Function GetOldHardwareHash() As String
        Return Hash(MD5.Create(), Environment.MachineName & "/" & Environment.ProcessorCount)
    End Function

    ' Hardware code 2: SHA-1 of the computer's name and its network cards' addresses.
    Public Shared Function GetNewHardwareHash() As String
        Dim Identity As String = Environment.MachineName
        For Each Card As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            Identity &= "/" & Card.GetPhysicalAddress().ToString()
        Next
        Return Hash(SHA1.Create(), Identity)
    End Function

    Private Shared Function Hash(ByVal Algorithm As HashAlgorithm, ByVal Value As String) As String
        Return BitConverter.ToString(Algorithm.ComputeHash(Text.Encoding.UTF8.GetBytes(Value))).Replace("-", "")
    End Function

    ' A licence is an XML document carrying an enveloped XML signature made with the maker's
    ' private key; data that is not XML throws.
    Public Shared Function LicenseIsValid(ByVal LicenseData As String) As Boolean
        Dim Doc As New XmlDocument()
        Doc.PreserveWhitespace = True
        Doc.LoadXml(LicenseData)
        Dim Signatures As XmlNodeList = Doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        If Signatures.Count = 0 OrElse PublicKey = "" Then Return False
        Dim Key As New RSACryptoServiceProvider()
        Key.FromXmlString(PublicKey)
        Dim Signed As New SignedXml(Doc)
        Signed.LoadXml(CType(Signatures(0), XmlElement))
        Return Signed.CheckSignature(Key)
    End Function
End Class
