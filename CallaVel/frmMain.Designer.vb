Partial Class frmMain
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents butChangeComputer As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents txtComputerName As System.Windows.Forms.TextBox
    Friend WithEvents grpCommands As System.Windows.Forms.GroupBox
    Friend WithEvents butStop As System.Windows.Forms.Button
    Friend WithEvents butStart As System.Windows.Forms.Button
    Friend WithEvents butReloadClients As System.Windows.Forms.Button
    Friend WithEvents butReloadProxy As System.Windows.Forms.Button
    Friend WithEvents butReloadDictionary As System.Windows.Forms.Button
    Friend WithEvents butReloadConfig As System.Windows.Forms.Button
    Friend WithEvents butTest As System.Windows.Forms.Button
    Friend WithEvents butClearLogFile As System.Windows.Forms.Button
    Friend WithEvents ButNotifications As System.Windows.Forms.Button
    Friend WithEvents btnMaintenance As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.butChangeComputer = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.txtComputerName = New System.Windows.Forms.TextBox()
        Me.grpCommands = New System.Windows.Forms.GroupBox()
        Me.btnMaintenance = New System.Windows.Forms.Button()
        Me.ButNotifications = New System.Windows.Forms.Button()
        Me.butClearLogFile = New System.Windows.Forms.Button()
        Me.butReloadConfig = New System.Windows.Forms.Button()
        Me.butReloadDictionary = New System.Windows.Forms.Button()
        Me.butReloadProxy = New System.Windows.Forms.Button()
        Me.butReloadClients = New System.Windows.Forms.Button()
        Me.butTest = New System.Windows.Forms.Button()
        Me.butStop = New System.Windows.Forms.Button()
        Me.butStart = New System.Windows.Forms.Button()
        Me.grpCommands.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Computer Name:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(56, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Status:"
        '
        'butChangeComputer
        '
        Me.butChangeComputer.Location = New System.Drawing.Point(248, 16)
        Me.butChangeComputer.Name = "butChangeComputer"
        Me.butChangeComputer.Size = New System.Drawing.Size(136, 24)
        Me.butChangeComputer.TabIndex = 1
        Me.butChangeComputer.Text = "Change Computer"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'txtStatus
        '
        Me.txtStatus.BackColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.txtStatus.Location = New System.Drawing.Point(96, 48)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(136, 20)
        Me.txtStatus.TabIndex = 3
        Me.txtStatus.Text = ""
        '
        'txtComputerName
        '
        Me.txtComputerName.Location = New System.Drawing.Point(96, 16)
        Me.txtComputerName.Name = "txtComputerName"
        Me.txtComputerName.ReadOnly = True
        Me.txtComputerName.Size = New System.Drawing.Size(136, 20)
        Me.txtComputerName.TabIndex = 0
        Me.txtComputerName.Text = ""
        '
        'grpCommands
        '
        Me.grpCommands.Controls.Add(Me.btnMaintenance)
        Me.grpCommands.Controls.Add(Me.ButNotifications)
        Me.grpCommands.Controls.Add(Me.butClearLogFile)
        Me.grpCommands.Controls.Add(Me.butReloadConfig)
        Me.grpCommands.Controls.Add(Me.butReloadDictionary)
        Me.grpCommands.Controls.Add(Me.butReloadProxy)
        Me.grpCommands.Controls.Add(Me.butReloadClients)
        Me.grpCommands.Location = New System.Drawing.Point(8, 80)
        Me.grpCommands.Name = "grpCommands"
        Me.grpCommands.Size = New System.Drawing.Size(376, 112)
        Me.grpCommands.TabIndex = 17
        Me.grpCommands.TabStop = False
        '
        'btnMaintenance
        '
        Me.btnMaintenance.Location = New System.Drawing.Point(152, 80)
        Me.btnMaintenance.Name = "btnMaintenance"
        Me.btnMaintenance.Size = New System.Drawing.Size(112, 23)
        Me.btnMaintenance.TabIndex = 5
        Me.btnMaintenance.Text = "Run Maintenance"
        '
        'ButNotifications
        '
        Me.ButNotifications.Location = New System.Drawing.Point(152, 48)
        Me.ButNotifications.Name = "ButNotifications"
        Me.ButNotifications.Size = New System.Drawing.Size(112, 23)
        Me.ButNotifications.TabIndex = 4
        Me.ButNotifications.Text = "Send Notifications"
        '
        'butClearLogFile
        '
        Me.butClearLogFile.Location = New System.Drawing.Point(280, 16)
        Me.butClearLogFile.Name = "butClearLogFile"
        Me.butClearLogFile.Size = New System.Drawing.Size(80, 23)
        Me.butClearLogFile.TabIndex = 6
        Me.butClearLogFile.Text = "Clear Log"
        '
        'butReloadConfig
        '
        Me.butReloadConfig.Location = New System.Drawing.Point(16, 16)
        Me.butReloadConfig.Name = "butReloadConfig"
        Me.butReloadConfig.Size = New System.Drawing.Size(120, 24)
        Me.butReloadConfig.TabIndex = 0
        Me.butReloadConfig.Text = "Reload Configuration"
        '
        'butReloadDictionary
        '
        Me.butReloadDictionary.Location = New System.Drawing.Point(16, 80)
        Me.butReloadDictionary.Name = "butReloadDictionary"
        Me.butReloadDictionary.Size = New System.Drawing.Size(120, 24)
        Me.butReloadDictionary.TabIndex = 2
        Me.butReloadDictionary.Text = "Reload Dictionary"
        '
        'butReloadProxy
        '
        Me.butReloadProxy.Location = New System.Drawing.Point(152, 16)
        Me.butReloadProxy.Name = "butReloadProxy"
        Me.butReloadProxy.Size = New System.Drawing.Size(112, 24)
        Me.butReloadProxy.TabIndex = 3
        Me.butReloadProxy.Text = "Reload Proxy File"
        '
        'butReloadClients
        '
        Me.butReloadClients.Location = New System.Drawing.Point(16, 48)
        Me.butReloadClients.Name = "butReloadClients"
        Me.butReloadClients.Size = New System.Drawing.Size(120, 24)
        Me.butReloadClients.TabIndex = 1
        Me.butReloadClients.Text = "Reload Clients"
        '
        'butTest
        '
        Me.butTest.Location = New System.Drawing.Point(8, 40)
        Me.butTest.Name = "butTest"
        Me.butTest.Size = New System.Drawing.Size(40, 24)
        Me.butTest.TabIndex = 2
        Me.butTest.Text = "Test"
        Me.butTest.Visible = False
        '
        'butStop
        '
        Me.butStop.Enabled = False
        Me.butStop.Location = New System.Drawing.Point(320, 48)
        Me.butStop.Name = "butStop"
        Me.butStop.Size = New System.Drawing.Size(64, 23)
        Me.butStop.TabIndex = 5
        Me.butStop.Text = "Stop"
        '
        'butStart
        '
        Me.butStart.Enabled = False
        Me.butStart.Location = New System.Drawing.Point(248, 48)
        Me.butStart.Name = "butStart"
        Me.butStart.Size = New System.Drawing.Size(64, 23)
        Me.butStart.TabIndex = 4
        Me.butStart.Text = "Start"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(400, 200)
        Me.Controls.Add(Me.butStop)
        Me.Controls.Add(Me.butStart)
        Me.Controls.Add(Me.grpCommands)
        Me.Controls.Add(Me.txtComputerName)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.butChangeComputer)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.butTest)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Melretro RADIUS Controller"
        Me.grpCommands.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
