Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Windows.Forms
Imports System.Xml

Public Class LansaTorTests
    ' The wizard runs as its user runs it: from bin/, where DrariTor.exe is, with the licence server
    ' setting pointed at the stand-in, which refuses every request.
    <Fact>
    Public Sub RegWizShowsEachRefusalOfTheLicenceServer()
        Dim Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
        Dim Start As New ProcessStartInfo("python3", Path.Combine(Root, "stubs", "licenseserver.py") & " 0")
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Dim Server As Process = Process.Start(Start)
        ' Once a SOAP client is made, Mono reads appSettings through System.Web, which in a domain with
        ' no entry assembly takes them from System.Web.dll.config in the domain's base folder and keeps
        ' them; a domain of its own keeps that from the other tests.
        Dim Config As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System.Web.dll.config")
        File.WriteAllText(Config, "<configuration><appSettings><add key=""LicenseServerUrl"" value=""http://127.0.0.1:" & Server.StandardOutput.ReadLine() & "/licensews.asmx"" /></appSettings></configuration>")
        Dim Folder As String = Environment.CurrentDirectory
        Dim Domain As AppDomain = AppDomain.CreateDomain("RegWiz", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Environment.CurrentDirectory = Path.Combine(Root, "bin")
            Assert.True(File.Exists("DrariTor.exe"), "Without bin/DrariTor.exe the wizard ends the process.")
            Domain.DoCallBack(AddressOf DriveWizard)
            Assert.Equal("Trial license is no longer available for this computer.", CStr(Domain.GetData("Evaluation")))
            Assert.Equal("User Name or Password are not correct.", CStr(Domain.GetData("Purchased")))
        Finally
            AppDomain.Unload(Domain)
            Environment.CurrentDirectory = Folder
            File.Delete(Config)
            Server.Kill()
        End Try
    End Sub

    Private Shared Sub DriveWizard()
        Dim Wizard As New LansaTor.RegWiz()
        Wizard.Show()
        CType(Find(Wizard, "radEvaluation"), RadioButton).Checked = True
        Click(Wizard, "btnNext")
        AppDomain.CurrentDomain.SetData("Evaluation", Find(Wizard, "lblMessage").Text)
        Click(Wizard, "btnPrevious")
        CType(Find(Wizard, "radPurchased"), RadioButton).Checked = True
        Click(Wizard, "btnNext")
        Find(Wizard, "txtUserName").Text = "alice"
        Find(Wizard, "txtPassword").Text = "secret"
        Click(Wizard, "btnNext")
        AppDomain.CurrentDomain.SetData("Purchased", Find(Wizard, "lblMessage").Text)
        Wizard.Dispose()
    End Sub

    Private Shared Function Find(ByVal Wizard As Form, ByVal Name As String) As Control
        Return Wizard.Controls.Find(Name, True)(0)
    End Function

    Private Shared Sub Click(ByVal Wizard As Form, ByVal Name As String)
        CType(Find(Wizard, Name), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub LicenseIsValidRefusesUnsignedOrAlteredLicences()
        Dim Licence As New XmlDocument()
        Licence.LoadXml("<License><Product>RADIUSSERVER</Product><Expires>2099-12-31</Expires></License>")
        Assert.False(Melretro.RADIUS.Common.Licensing.LicenseIsValid(Licence.OuterXml))
        Dim Signer As New SignedXml(Licence)
        Signer.SigningKey = New RSACryptoServiceProvider()
        Dim Whole As New Reference("")
        Whole.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        Signer.AddReference(Whole)
        Signer.ComputeSignature()
        Licence.DocumentElement.AppendChild(Licence.ImportNode(Signer.GetXml(), True))
        ' Signed, but with a key that is not the maker's.
        Assert.False(Melretro.RADIUS.Common.Licensing.LicenseIsValid(Licence.OuterXml))
        Assert.False(Melretro.RADIUS.Common.Licensing.LicenseIsValid(Licence.OuterXml.Replace("2099", "2999")))
    End Sub
End Class
