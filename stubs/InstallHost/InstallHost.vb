' Stand-in for InstallUtil.exe: Mono's installutil neither passes /name=value arguments nor sets the
' installer's Context. Usage: mono InstallHost.exe <assembly> /name=value ...
' Runs Install on each public installer marked RunInstaller(True) in the assembly.
Module Program
    Function Main(ByVal Args() As String) As Integer
        ' Mono's InstallContext(Nothing, args) keeps the slash in the name and turns 1 into "true",
        ' so the parameters are filled the way InstallUtil's context has them: "/db=1" gives db = 1.
        Dim Context As New InstallContext
        For i As Integer = 1 To Args.Length - 1
            Dim Pair() As String = Args(i).TrimStart("/"c, "-"c).Split(New Char() {"="c}, 2)
            Context.Parameters(Pair(0)) = If(Pair.Length = 2, Pair(1), "true")
        Next
        Try
            For Each InstallerType As Type In [Assembly].LoadFrom(Args(0)).GetExportedTypes
                If InstallerType.IsSubclassOf(GetType(Installer)) AndAlso RunInstallerAttribute.Yes.Equals(System.Attribute.GetCustomAttribute(InstallerType, GetType(RunInstallerAttribute))) Then
                    Dim Host As Installer = CType(Activator.CreateInstance(InstallerType), Installer)
                    Host.Context = Context
                    Host.Install(New Hashtable)
                End If
            Next
        Catch e As Exception
            Console.Error.WriteLine(e.Message)
            Return 1
        End Try
        Return 0
    End Function
End Module
