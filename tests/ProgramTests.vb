''' <summary>
''' Checks the program's admin check and restart, and the installer's service settings. The restart
''' is confirmed by finding a running process whose /proc command line, with NUL-separated
''' arguments, ends with the same arguments.
''' </summary>
Public Class ProgramTests

    <Fact>
    Public Sub RootIsAdministratorAndRestartPassesTheArgumentsOn()
        Assert.True(egSrpr.Program.IsUserAdmin())
        Assert.True(egSrpr.Program.RestartIfRequired(New String() {"first", "second arg"}))
        ' The new process's command line, read from /proc, ends with the arguments as given.
        Dim expected As String = "App.exe" & vbNullChar & "first" & vbNullChar & "second arg" & vbNullChar
        ' Any process can qualify, so the check passes as soon as one cmdline ends with the
        ' expected arguments.
        Assert.True(GenericServiceTests.WaitFor(Function() Directory.GetDirectories("/proc").Any(Function(d) CommandLineOf(d).EndsWith(expected))))
    End Sub

    Private Shared Function CommandLineOf(ByVal processFolder As String) As String
        Try
            Return File.ReadAllText(Path.Combine(processFolder, "cmdline"))
        Catch
            Return ""
        End Try
    End Function

    <Fact>
    Public Sub InstallerRegistersAutomaticLocalSystemServiceUnderTheServiceName()
        Dim installer As New egInstaller.ProjectInstaller()
        Dim processInstaller As ServiceProcessInstaller = installer.Installers.OfType(Of ServiceProcessInstaller)().Single()
        Dim serviceInstaller As ServiceInstaller = installer.Installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal(ServiceAccount.LocalSystem, processInstaller.Account)
        Assert.Equal("SelratorEGGuard", serviceInstaller.ServiceName)
        Assert.Equal("Selrator EG Guard", serviceInstaller.DisplayName)
        Assert.Equal(ServiceStartMode.Automatic, serviceInstaller.StartType)
        ' This class makes no watched folder, so the variable is pointed at the existing temp
        ' folder before GenericService is built.
        Environment.SetEnvironmentVariable("EG_WATCH_PATH", Path.GetTempPath())
        Assert.Equal(serviceInstaller.ServiceName, New GenericService().ServiceName)
    End Sub
End Class
