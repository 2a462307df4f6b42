Public Class ProgramTests

    <Fact>
    Public Sub RootIsAdministratorAndRestartReportsTrue()
        Assert.True(egSrpr.Program.IsUserAdmin())
        Assert.True(egSrpr.Program.RestartIfRequired(New String() {}))
    End Sub

    <Fact>
    Public Sub InstallerRegistersAutomaticLocalSystemServiceUnderTheServiceName()
        Dim installer As New egInstaller.ProjectInstaller()
        Dim processInstaller As ServiceProcessInstaller = installer.Installers.OfType(Of ServiceProcessInstaller)().Single()
        Dim serviceInstaller As ServiceInstaller = installer.Installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal(ServiceAccount.LocalSystem, processInstaller.Account)
        Assert.Equal("SelratorEGGuard", serviceInstaller.ServiceName)
        Assert.Equal("Selrator EG Guard", serviceInstaller.DisplayName)
        Assert.Equal(ServiceStartMode.Automatic, serviceInstaller.StartType)
        Environment.SetEnvironmentVariable("EG_WATCH_PATH", Path.GetTempPath())
        Assert.Equal(serviceInstaller.ServiceName, New GenericService().ServiceName)
    End Sub
End Class
