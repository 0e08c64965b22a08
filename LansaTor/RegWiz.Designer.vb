Partial Class RegWiz
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnPrevious As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents grpLicenseType As System.Windows.Forms.GroupBox
    Friend WithEvents radPurchased As System.Windows.Forms.RadioButton
    Friend WithEvents radEvaluation As System.Windows.Forms.RadioButton
    Friend WithEvents grpLoginInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents grpAuthorizing As System.Windows.Forms.GroupBox
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents grpCompleted As System.Windows.Forms.GroupBox
    Friend WithEvents lblResult As System.Windows.Forms.Label
    Friend WithEvents WhatInfoLink As System.Windows.Forms.LinkLabel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblInstructions = New System.Windows.Forms.Label()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnPrevious = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpLicenseType = New System.Windows.Forms.GroupBox()
        Me.radPurchased = New System.Windows.Forms.RadioButton()
        Me.radEvaluation = New System.Windows.Forms.RadioButton()
        Me.grpLoginInfo = New System.Windows.Forms.GroupBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.grpAuthorizing = New System.Windows.Forms.GroupBox()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.grpCompleted = New System.Windows.Forms.GroupBox()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.WhatInfoLink = New System.Windows.Forms.LinkLabel()
        Me.grpLicenseType.SuspendLayout()
        Me.grpLoginInfo.SuspendLayout()
        Me.grpAuthorizing.SuspendLayout()
        Me.grpCompleted.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblInstructions
        '
        Me.lblInstructions.Location = New System.Drawing.Point(8, 8)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(368, 56)
        Me.lblInstructions.TabIndex = 1
        Me.lblInstructions.Text = "Instructions here"
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(200, 208)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(72, 23)
        Me.btnNext.TabIndex = 8
        Me.btnNext.Text = "Next >"
        '
        'btnPrevious
        '
        Me.btnPrevious.Location = New System.Drawing.Point(112, 208)
        Me.btnPrevious.Name = "btnPrevious"
        Me.btnPrevious.Size = New System.Drawing.Size(72, 23)
        Me.btnPrevious.TabIndex = 9
        Me.btnPrevious.Text = "< Previous"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(288, 208)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        '
        'grpLicenseType
        '
        Me.grpLicenseType.Controls.Add(Me.WhatInfoLink)
        Me.grpLicenseType.Controls.Add(Me.radPurchased)
        Me.grpLicenseType.Controls.Add(Me.radEvaluation)
        Me.grpLicenseType.Location = New System.Drawing.Point(400, 8)
        Me.grpLicenseType.Name = "grpLicenseType"
        Me.grpLicenseType.Size = New System.Drawing.Size(336, 104)
        Me.grpLicenseType.TabIndex = 12
        Me.grpLicenseType.TabStop = False
        Me.grpLicenseType.Text = "License Type"
        '
        'radPurchased
        '
        Me.radPurchased.Location = New System.Drawing.Point(32, 48)
        Me.radPurchased.Name = "radPurchased"
        Me.radPurchased.Size = New System.Drawing.Size(136, 24)
        Me.radPurchased.TabIndex = 11
        Me.radPurchased.Text = "Purchased Version"
        '
        'radEvaluation
        '
        Me.radEvaluation.Location = New System.Drawing.Point(32, 24)
        Me.radEvaluation.Name = "radEvaluation"
        Me.radEvaluation.Size = New System.Drawing.Size(136, 24)
        Me.radEvaluation.TabIndex = 12
        Me.radEvaluation.Text = "30 Days Evaluation"
        '
        'grpLoginInfo
        '
        Me.grpLoginInfo.Controls.Add(Me.txtPassword)
        Me.grpLoginInfo.Controls.Add(Me.txtUserName)
        Me.grpLoginInfo.Controls.Add(Me.Label1)
        Me.grpLoginInfo.Controls.Add(Me.lblUserName)
        Me.grpLoginInfo.Location = New System.Drawing.Point(400, 128)
        Me.grpLoginInfo.Name = "grpLoginInfo"
        Me.grpLoginInfo.Size = New System.Drawing.Size(336, 104)
        Me.grpLoginInfo.TabIndex = 13
        Me.grpLoginInfo.TabStop = False
        Me.grpLoginInfo.Text = "Login Information"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(104, 64)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(160, 20)
        Me.txtPassword.TabIndex = 3
        Me.txtPassword.Text = ""
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(104, 32)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(160, 20)
        Me.txtUserName.TabIndex = 2
        Me.txtUserName.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(32, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Password:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUserName
        '
        Me.lblUserName.Location = New System.Drawing.Point(32, 32)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(64, 16)
        Me.lblUserName.TabIndex = 0
        Me.lblUserName.Text = "User Name:"
        Me.lblUserName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'grpAuthorizing
        '
        Me.grpAuthorizing.Controls.Add(Me.lblMessage)
        Me.grpAuthorizing.Location = New System.Drawing.Point(400, 248)
        Me.grpAuthorizing.Name = "grpAuthorizing"
        Me.grpAuthorizing.Size = New System.Drawing.Size(336, 104)
        Me.grpAuthorizing.TabIndex = 14
        Me.grpAuthorizing.TabStop = False
        Me.grpAuthorizing.Text = "Authorizing"
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(32, 40)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(280, 40)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "Please wait ..."
        '
        'grpCompleted
        '
        Me.grpCompleted.Controls.Add(Me.lblResult)
        Me.grpCompleted.Location = New System.Drawing.Point(400, 368)
        Me.grpCompleted.Name = "grpCompleted"
        Me.grpCompleted.Size = New System.Drawing.Size(336, 104)
        Me.grpCompleted.TabIndex = 15
        Me.grpCompleted.TabStop = False
        Me.grpCompleted.Text = "Completed"
        '
        'lblResult
        '
        Me.lblResult.Location = New System.Drawing.Point(32, 40)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(280, 40)
        Me.lblResult.TabIndex = 0
        Me.lblResult.Text = "Please wait ..."
        '
        'WhatInfoLink
        '
        Me.WhatInfoLink.Location = New System.Drawing.Point(32, 80)
        Me.WhatInfoLink.Name = "WhatInfoLink"
        Me.WhatInfoLink.Size = New System.Drawing.Size(192, 16)
        Me.WhatInfoLink.TabIndex = 17
        Me.WhatInfoLink.TabStop = True
        Me.WhatInfoLink.Text = "What information is sent?"
        '
        'RegWiz
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(770, 488)
        Me.Controls.Add(Me.grpCompleted)
        Me.Controls.Add(Me.grpAuthorizing)
        Me.Controls.Add(Me.grpLoginInfo)
        Me.Controls.Add(Me.grpLicenseType)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnPrevious)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.lblInstructions)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RegWiz"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LansaTor"
        Me.grpLicenseType.ResumeLayout(False)
        Me.grpLoginInfo.ResumeLayout(False)
        Me.grpAuthorizing.ResumeLayout(False)
        Me.grpCompleted.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
