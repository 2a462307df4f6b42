Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.ServiceProcess
Namespace egInstaller
''' <summary>
''' RunInstaller(True) lets InstallUtil find this class and register the service.
''' </summary>
<RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits Installer

    Friend genericProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend genericServiceInstaller As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        genericProcessInstaller = New ServiceProcessInstaller()
        'The service runs under the system 
        genericProcessInstaller.Account = ServiceAccount.LocalSystem
        'Do not prompt for a user account when we install
        genericProcessInstaller.Password = Nothing
        genericProcessInstaller.Username = Nothing

        genericServiceInstaller = New ServiceInstaller()

        'Must match ServiceName property in egGenericService
        genericServiceInstaller.ServiceName = "SelratorEGGuard"

        genericServiceInstaller.DisplayName = "Selrator EG Guard"
        'set the startup type to automatic
        genericServiceInstaller.StartType = ServiceStartMode.Automatic

        'Add the Process and Service Installers to the Installer Collection.
        'Having both Installers in the collection allows them to be
        'installed at the same time.
        Installers.AddRange(New Installer() {genericProcessInstaller, genericServiceInstaller})

    End Sub

    'Start the Service
    Public Sub StartService(ByVal serviceName As String, ByVal timeoutMilliseconds As Integer)
        Dim service As New ServiceController(serviceName)
        Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(timeoutMilliseconds)
        service.Start()
        ' WaitForStatus throws a timeout exception if Running is not reached in time, so the code
        ' below runs only once the service is up.
        service.WaitForStatus(ServiceControllerStatus.Running, timeout)

        'Call OnStart and pass in Command Line Args 
        'to entry point 
        Dim egGuard As New egGenericService.GenericService
        egGuard.init()
        Dim args As String() = System.Environment.GetCommandLineArgs
        ' OnStart is Protected, so it is reached through reflection; the array is wrapped so it
        ' arrives as the single parameter.
        GetType(egGenericService.GenericService).GetMethod("OnStart", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).Invoke(egGuard, New Object() {args})

    End Sub
End Class
End Namespace
