Imports System.Configuration.Install

' Needs the SQL Server stand-in on 127.0.0.1:1433 with no DrariTor database yet, and stubs/ on PATH
' for regsvr32 (.ci/run starts and sets both).
Public Class InstallerTests
    ' The context as the installer host fills it from /db=1 /server=127.0.0.1 /port=.. /uid=sa /pwd=x
    Private Shared Installed As Boolean

    ' Installs DrariTor once a run; the tests of the other parts work on that database.
    Public Shared Sub InstallOnce()
        If Not Installed Then NewInstaller("").Install(New Hashtable)
        Installed = True
    End Sub

    Private Shared Function NewInstaller(ByVal Port As String) As Installer.DBInstaller
        Dim Setup As New Installer.DBInstaller
        Setup.Context = New InstallContext
        Setup.Context.Parameters("db") = "1"
        Setup.Context.Parameters("server") = "127.0.0.1"
        Setup.Context.Parameters("port") = Port
        Setup.Context.Parameters("uid") = "sa"
        Setup.Context.Parameters("pwd") = "x"
        Return Setup
    End Function

    <Fact>
    Public Sub InstallCreatesEveryTable()
        InstallOnce()
        Using Connection As New SqlConnection("Server=127.0.0.1;Database=DrariTor;User ID=sa;Password=x")
            Connection.Open()
            For Each Table As String In New String() {"Config", "Customers", "Services", "Logins", "VoIPRates", "Clients", "Connected", "UsageLog", "Surcharges", "CustomAttributes", "Errors", "PacketLog"}
                ' A missing table throws here; Config starts with one row, its defaults.
                Dim Rows As Integer = New SqlCommand("SELECT COUNT(*) FROM " & Table, Connection).ExecuteScalar
                If Table = "Config" Then Assert.Equal(1, Rows)
            Next
            Assert.Equal(1, CInt(New SqlCommand("SELECT BusLayerCode FROM Config", Connection).ExecuteScalar))
        End Using
    End Sub

    <Fact>
    Public Sub InstallFailsWhenTheServerIsUnreachable()
        Assert.Throws(Of SqlException)(Sub() NewInstaller("1").Install(New Hashtable))
    End Sub
End Class
