Imports System.IO
Imports System.Reflection

Public Class RegWiz

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' The constructor shrinks the form to 392x278 while the designer lays the group boxes out from
    ''' x=400, so only the box that RenderWizardStep moves to (24,72) is seen.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        Me.Size = New Size(392, 278)
    End Sub

#End Region

    Private WizardStep As WizardStepEnum
    Private Enum WizardStepEnum
        LicenseType
        LoginInfo
        Authorizing
        Completed
    End Enum

    Private GroupBoxes As New Collection

#Region " EVENT HANDLERS "
    Private Sub RegWiz_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' This relative path, like the ones for GetAssemblyName and the licence file, resolves
        ' against the current working directory, so the tool must be started with the server's
        ' folder as that directory.
        If Not File.Exists("DrariTor.exe") Then
            MsgBox("This registration tool must be executed from same directory where Melretro RADIUS Server executable exists.")
            End
        End If

        'disable navigational buttons by default
        Me.btnNext.Enabled = False
        Me.btnPrevious.Enabled = False

        'add all GroupBoxes to a collection
        GroupBoxes.Add(Me.grpLicenseType, Me.grpLicenseType.Name)
        GroupBoxes.Add(Me.grpLoginInfo, Me.grpLoginInfo.Name)
        GroupBoxes.Add(Me.grpAuthorizing, Me.grpAuthorizing.Name)
        GroupBoxes.Add(Me.grpCompleted, Me.grpCompleted.Name)

        Me.WizardStep = WizardStepEnum.LicenseType
        RenderWizardStep()
    End Sub

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Select Case Me.WizardStep
            ' Next is enabled only after one of the radio buttons is checked, so one of these
            ' branches normally applies; if neither does, the step stays the same.
            Case WizardStepEnum.LicenseType
                'by this time either radEvaluation or radPurchased is selected
                If Me.radEvaluation.Checked Then
                    'user selected 30 days evaluation license
                    'no extra info contacting web service
                    Me.WizardStep = WizardStepEnum.Authorizing
                    'if user clicks Previous button we return to this step
                ElseIf Me.radPurchased.Checked Then
                    'users selected purchased version
                    'we gather user name and password for authorisation
                    Me.WizardStep = WizardStepEnum.LoginInfo
                    'if user clicks Previous button we return to this step
                End If
            Case WizardStepEnum.LoginInfo
                If Me.txtUserName.Text = "" Or _
                    Me.txtPassword.Text = "" Then
                    MsgBox("Please enter User Name and Password.")
                    Exit Sub
                End If
                'in next step we will be authorizing new license
                Me.WizardStep = WizardStepEnum.Authorizing
        End Select
        RenderWizardStep()
    End Sub

    Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrevious.Click
        Select Case Me.WizardStep
            Case WizardStepEnum.LoginInfo
                'if we came on this page by clicking Next button
                'we will be returning to LicenseType
                WizardStep = WizardStepEnum.LicenseType
            ' After a failed authorization only Previous is enabled, so a retry means going back
            ' with Previous and then pressing Next again.
            Case WizardStepEnum.Authorizing
                'pick a step based on selected license option
                If Me.radEvaluation.Checked Then
                    WizardStep = WizardStepEnum.LicenseType
                ElseIf Me.radPurchased.Checked Then
                    WizardStep = WizardStepEnum.LoginInfo
                End If
        End Select
        RenderWizardStep()
    End Sub

    ''' <summary>
    ''' End stops the process at once, and forms are not closed first.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        End
    End Sub

    Private Sub radEvaluation_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radEvaluation.CheckedChanged
        Me.btnNext.Enabled = True
    End Sub

    Private Sub radPurchased_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radPurchased.CheckedChanged
        Me.btnNext.Enabled = True
    End Sub
#End Region

#Region " PRIVATE HELPER METHODS "
    Private Sub RenderWizardStep()
        'dirty hack, mve all group boxes off the screen
        Dim gb As GroupBox
        For Each gb In GroupBoxes
            ' (1000,1000) lies outside the form, which hides every box before the one for this
            ' step is placed.
            gb.Location = New Point(1000, 1000)
        Next

        'now selecte gb to be displayed according to WizardStep
        Select Case Me.WizardStep
            Case WizardStepEnum.LicenseType
                Me.lblInstructions.Text = "Thank you for registering your copy of Melretro Software. Please select type of license you are requesting, and then click next."
                Me.grpLicenseType.Location = New Point(24, 72)
                Me.btnPrevious.Enabled = False
                Me.btnNext.Enabled = Me.radEvaluation.Checked Or Me.radPurchased.Checked
            Case WizardStepEnum.LoginInfo
                Me.lblInstructions.Text = "Please enter login credentials you have defined on Melretro Web Site:"
                Me.grpLoginInfo.Location = New Point(24, 72)
                Me.btnPrevious.Enabled = True
                Me.btnNext.Enabled = True
            Case WizardStepEnum.Authorizing
                Me.lblInstructions.Text = "Authorization Process status:"
                Me.lblMessage.Text = "Contacting Melretro License Server ..."
                Me.grpAuthorizing.Location = New Point(24, 72)
                'disable all buttons, since they will not be useable during some stages of authorization process
                Me.btnPrevious.Enabled = False
                Me.btnNext.Enabled = False
                ' Cancel is disabled so that End cannot run while the blocking web service call is
                ' in progress.
                Me.btnCancel.Enabled = False
                'wait for lblMessage.Text to update
                Application.DoEvents()
                ' This call runs on the UI thread, and on success it renders the Completed step
                ' itself before control returns here.
                GetLicenseFromWebService()
                ' Cancel is re-enabled after both success and failure; after success its text is
                ' already "Close".
                Me.btnCancel.Enabled = True
            Case WizardStepEnum.Completed
                Me.lblInstructions.Text = "Authorization is complete."
                'one more last update of results label
                If Me.radEvaluation.Checked Then
                    Me.lblResult.Text = "A 30 day trial license file is installed. Please stop-start Melretro RADIUS Service."
                Else
                    Me.lblResult.Text = "Your new license file is installed. Please stop-start Melretro RADIUS Service."
                End If
                Me.grpCompleted.Location = New Point(24, 72)
                Me.btnCancel.Text = "Close"
        End Select

        ' With the trial licence chosen, the user name and password are cleared, so Register
        ' receives empty strings for them.
        If Me.radEvaluation.Checked Then
            Me.txtUserName.Text = ""
            Me.txtPassword.Text = ""
        End If
    End Sub

    Private Sub GetLicenseFromWebService()
        Dim OldHash, NewHash, LicenseData As String
        Dim EvoAsmName As AssemblyName

        'get AssemblyName object for DrariTor.exe
        Try
            ' A missing file, or one that is not a .NET assembly, raises an exception that the
            ' Catch below handles.
            EvoAsmName = AssemblyName.GetAssemblyName("DrariTor.exe")
            If EvoAsmName Is Nothing Then
                Me.lblMessage.Text = "Melretro RADIUS executable was not found."
                Me.btnPrevious.Enabled = True
                Exit Sub
            End If
        Catch ex As Exception
            Me.lblMessage.Text = "Unable to find DrariTor.exe file."
            Me.btnPrevious.Enabled = True
            Exit Sub
        End Try


        'calculate both hardware hashes
        Try
            OldHash = Melretro.RADIUS.Common.Licensing.GetOldHardwareHash()
            NewHash = Melretro.RADIUS.Common.Licensing.GetNewHardwareHash()
        Catch ex2 As Exception
            Me.lblMessage.Text = "Error. Make sure you have Administrator rights."
            Me.btnPrevious.Enabled = True
            Exit Sub
        End Try

        'now contact Melretro License Server and get the license data
        Dim WS As MelretroLicensing.EvoLicWS
        Try
            WS = New MelretroLicensing.EvoLicWS()
            'this is just to make our WS faster
            WS.Url = System.Configuration.ConfigurationManager.AppSettings("LicenseServerUrl")
            LicenseData = WS.Register(OldHash, NewHash, Me.txtUserName.Text, Me.txtPassword.Text, "RADIUSSERVER", EvoAsmName.Version.ToString)
        Catch ex3 As Exception
            Me.lblMessage.Text = "Unable to communicate to Melretro License Server."
            Me.btnPrevious.Enabled = True
            Exit Sub
        End Try

        'check the License Data
        If LicenseData = "" OrElse LicenseData.IndexOf("FAILED") <> -1 Then
            Select Case LicenseData
                Case "PRODUCTFAILED"
                    Me.lblMessage.Text = "Product not found."
                Case "AUTHFAILED"
                    Me.lblMessage.Text = "User Name or Password are not correct."
                Case "TRIALFAILED"
                    Me.lblMessage.Text = "Trial license is no longer available for this computer."
                Case "PAYMENTFAILED"
                    Me.lblMessage.Text = "Cannot verify purchase."
                Case Else
                    Me.lblMessage.Text = "Server error. Please try agian later."
            End Select
            Me.btnPrevious.Enabled = True
            Exit Sub
        End If

        'license data seems OK, lets check license Signature
        Try
            ' The signature is checked before anything is written, so a rejected response never
            ' replaces the licence file already on disk.
            If Not Melretro.RADIUS.Common.Licensing.LicenseIsValid(LicenseData) Then
                Me.lblMessage.Text = "Received License is not valid."
                Me.btnPrevious.Enabled = True
                Exit Sub
            End If
        Catch ex4 As Exception
            Me.lblMessage.Text = "Invalid license data was received from server."
            Me.btnPrevious.Enabled = True
            Exit Sub
        End Try

        'if we got this far, everything should be OK, lets write the license file now
        Try
            ' False overwrites any existing licence file instead of appending to it.
            Dim SW As StreamWriter = New StreamWriter("EvolRad.lic", False)
            SW.Write(LicenseData)
            SW.Flush()
            SW.Close()
            SW = Nothing
        Catch ex5 As Exception
            Me.lblMessage.Text = "Unable to save the license file. Check for access rights."
            Me.btnPrevious.Enabled = True
            Exit Sub
        End Try


        'if we got this far, everything should be OK
        Me.WizardStep = WizardStepEnum.Completed
        RenderWizardStep()
    End Sub
#End Region

    Private Sub WhatInfoLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles WhatInfoLink.LinkClicked
        Dim WIF As New InfoForm()
        WIF.ShowDialog(Me)
    End Sub
End Class
