''' <summary>
''' Read-only form showing the server version and the two hardware codes that registration
''' sends, so the user can see exactly what leaves the computer.
''' </summary>
Public Class InfoForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub InfoForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim nh As String, oh As String
        Dim info As System.Reflection.AssemblyName
        Dim cur As Cursor

        ' Be friendly
        cur = Me.Cursor
        ' The original cursor is saved and put back before every exit path below, so the wait
        ' cursor never outlives the load.
        Me.Cursor = Cursors.WaitCursor

        ' The relative file name resolves against the current working directory, and a missing
        ' or unreadable file throws into the handler below.
        Try
            ' Get our RADIUS version
            info = System.Reflection.AssemblyName.GetAssemblyName("DrariTor.exe")

            If info Is Nothing Then

                ' Again, be friendly
                Me.Cursor = cur

                MsgBox("Melretro RADIUS executable was not found.")
                Exit Sub

            End If

        Catch ex As Exception

            ' Again, be friendly
            Me.Cursor = cur

            ' Display the error message, but do not crash.
            Me.txtInfo.Text = "Error:" & System.Environment.NewLine & ex.ToString

            ' Display a helpful message
            MsgBox("Make sure you have Administrator rights.")
            Exit Sub

        End Try

        ' Both codes are read in one block, so if either call fails neither code is shown.
        Try
            ' Get our two hardware codes
            oh = Melretro.RADIUS.Common.Licensing.GetOldHardwareHash()
            nh = Melretro.RADIUS.Common.Licensing.GetNewHardwareHash()

        Catch ex As Exception

            ' Again, be friendly
            Me.Cursor = cur

            ' Display the error message, but do not crash.
            Me.txtInfo.Text = "Error:" & System.Environment.NewLine & ex.ToString

            ' Display a helpful message
            MsgBox("Make sure you have Administrator rights.")
            Exit Sub

        End Try

        ' Be friendly
        Me.Cursor = cur

        ' Display the information
        Me.txtInfo.Text = "Melretro RADIUS Server Version: " & info.Version.ToString & System.Environment.NewLine & _
            "Hardware Code 1: " & oh & System.Environment.NewLine & "Hardware Code 2: " & nh & _
            System.Environment.NewLine & System.Environment.NewLine & _
            "Hardware Code 1 and 2 are random codes generated to uniqly identify this computer."

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Hiding keeps this instance so it can be shown again.
        Me.Hide()
    End Sub
End Class
