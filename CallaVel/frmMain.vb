' Connects to the Windows service named "DrariTor" on the local or a chosen computer and gives it
' a small control panel. ConnectToService enumerates that machine's services, keeps the matching
' ServiceController in myService and starts Timer1. Each tick refreshes the status and enables
' Start, Stop and the command group to match. ShowErrorStatus is the shared reset: it stops the
' timer, clears myService and disables the controls. The buttons then start or stop the service or
' send it numeric custom commands.
Imports System.ServiceProcess

Public Class frmMain

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " Startup form code"

    ''' <summary>
    ''' Holds the controller for the found service; it is replaced by ConnectToService and reset by
    ''' ShowErrorStatus.
    ''' </summary>
    Private myService As New ServiceController
    Private NewMachineName As String

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' "." tells ServiceController.GetServices to use the local computer, so the form first
        ' connects locally.
        NewMachineName = "."
        ConnectToService()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' ServiceController caches Status, so without Refresh the display would never change after
        ' connecting.
        myService.Refresh()
        txtComputerName.Text = myService.MachineName
        txtStatus.Text = myService.Status.ToString()
        ' Only Running enables the command group. Pending states such as StartPending fall to Case
        ' Else, which disables both Start and Stop until a later tick sees a settled state.
        Select Case myService.Status
            Case ServiceControllerStatus.Running
                butStop.Enabled = True
                butStart.Enabled = False
                grpCommands.Enabled = True
                txtStatus.ForeColor = Color.Green
            Case ServiceControllerStatus.Stopped
                butStart.Enabled = True
                butStop.Enabled = False
                grpCommands.Enabled = False
                txtStatus.ForeColor = Color.Red
            Case Else
                butStart.Enabled = False
                butStop.Enabled = False
                grpCommands.Enabled = False
                txtStatus.ForeColor = Color.Red
        End Select
    End Sub

    Private Sub butChangeComputer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butChangeComputer.Click
        ' The typed name goes through the same connect path as the startup connection.
        NewMachineName = InputBox("Enter computer Name to connect:")
        ConnectToService()
    End Sub

    Public Sub ConnectToService()
        Dim Found As Boolean
        Dim Services() As ServiceController
        Dim Serv As ServiceController

        ' Resets the form before the slow lookup, so a failed connection never leaves the old
        ' service's controls active.
        ShowErrorStatus("Connecting ...")
        ' Lets the "Connecting ..." text paint before GetServices blocks, which can take a while
        ' for a remote machine.
        Application.DoEvents()
        Try
            ' Any exception, such as an unreachable machine or denied access, ends in the "Not
            ' Connected" state.
            Services = ServiceController.GetServices(NewMachineName)
        Catch
            MsgBox("Unable to access services on computer " & NewMachineName)
            ShowErrorStatus("Not Connected")
            Exit Sub
        End Try

        ' The first service whose ServiceName equals "DrariTor" is kept; Found stays False, its
        ' default, if none matches.
        For Each Serv In Services
            If Serv.ServiceName = "DrariTor" Then
                myService = Serv
                Found = True
                Exit For
            End If
        Next Serv

        If Not Found Then
            ShowErrorStatus("Not Installed")
            Exit Sub
        End If

        ' The timer starts only after a successful match, and its first tick fills in the name and
        ' status.
        Timer1.Enabled = True
    End Sub

    Public Sub ShowErrorStatus(ByVal Message As String)
        Timer1.Enabled = False
        txtComputerName.Text = NewMachineName
        txtStatus.ForeColor = Color.Red
        txtStatus.Text = Message
        myService = New ServiceController
        butStart.Enabled = False
        butStop.Enabled = False
        grpCommands.Enabled = False
    End Sub

#End Region

    Private Sub butStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStart.Click
        If myService.Status = ServiceControllerStatus.Stopped Then
            ' Checks Status as it was at the last refresh, so a click between ticks can act on a
            ' status that is up to a tick old.
            myService.Start()
        End If
    End Sub

    Private Sub butStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStop.Click
        If myService.CanStop Then
            myService.Stop()
        End If
    End Sub

    Private Sub butReloadClients_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadClients.Click
        ' ExecuteCommand sends a custom control code, which Windows accepts only from 128 to 255;
        ' what each number does depends on how the service handles it.
        myService.ExecuteCommand(131)
    End Sub

    Private Sub butReloadProxy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadProxy.Click
        myService.ExecuteCommand(132)
    End Sub

    Private Sub butReloadDictionary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadDictionary.Click
        myService.ExecuteCommand(133)
    End Sub

    Private Sub butReloadConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadConfig.Click
        myService.ExecuteCommand(130)
    End Sub

    Private Sub butTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butTest.Click
        myService.ExecuteCommand(145)
    End Sub

    Private Sub butClearLogFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClearLogFile.Click
        ' Command 134 is sent only after the user confirms with Yes.
        If MsgBox("This will permanently delete RADIUS.LOG file. Continue?", MsgBoxStyle.YesNo, "Clear Log File") = MsgBoxResult.Yes Then
            myService.ExecuteCommand(134)
        End If
    End Sub

    Private Sub ButNotifications_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButNotifications.Click
        myService.ExecuteCommand(135)
    End Sub

    Private Sub btnMaintenance_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMaintenance.Click
        myService.ExecuteCommand(136)
    End Sub
End Class
