Namespace egSrpr
Public Class Program

#Region "User Access Control"

    Public Shared Sub Main(ByVal args() As String)
        If Not IsUserAdmin() Then
            RestartIfRequired(args)
            Return
        End If
        If Not Environment.UserInteractive Then
            ServiceProcess.ServiceBase.Run(New egGenericService.GenericService())
        Else
            Dim installer As New egInstaller.ProjectInstaller()
            installer.StartService(installer.genericServiceInstaller.ServiceName, 30000)
        End If
    End Sub

    Public Shared Function IsUserAdmin() As Boolean
        'return true if the current user is an administrator'
        Dim userIdentity As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent
        If userIdentity IsNot Nothing Then
            Dim userPrincipal As New Security.Principal.WindowsPrincipal(userIdentity)
            ' Under UAC a non-elevated administrator token is not in this role, so this returns
            ' False until elevated.
            Return userPrincipal.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
        Else
            Return False
        End If
    End Function
    Public Shared Function RestartIfRequired(ByVal args() As String) As Boolean

        Try
            Dim startInfo As New ProcessStartInfo()
            startInfo.FileName = System.Reflection.Assembly.GetExecutingAssembly().Location
            ' Each argument is quoted; its quotes, and the backslashes before a quote or at its end, are
            ' escaped.
            startInfo.Arguments = String.Join(" ", Array.ConvertAll(args, Function(a) """" & Text.RegularExpressions.Regex.Replace(Text.RegularExpressions.Regex.Replace(a, "(\\*)""", "$1$1\"""), "(\\+)$", "$1$1") & """"))
            startInfo.UseShellExecute = True
            ' The runas verb works only with UseShellExecute True.
            startInfo.Verb = "runas" 'indicates to elevate privileges
            ' Set before Start, so the result is True even when Start throws, e.g. when the prompt
            ' is declined.
            RestartIfRequired = True
            Using p As New Process()
                p.StartInfo = startInfo
                p.Start()
            End Using
        Catch
            'If we are this far we can't elevate privileges and therefore cannot sensibly continue'
        End Try
    End Function

#End Region

End Class
End Namespace
