''' <summary>
''' Runs the service as StartService does: create it, then OnStart and OnStop through reflection.
''' </summary>
Public Class GenericServiceTests
    Implements IDisposable

    ''' <summary>
    ''' String the service is expected to report when written into the watched folder; its contents
    ''' are kept exactly as they are.
    ''' </summary>
    Private Const Eicar As String = "X5O!P%@AP[4\PZX54(P^)7CC)7}$EICAR-STANDARD-ANTIVIRUS-TEST-FILE!$H+H*"
    ''' <summary>
    ''' A fresh folder name is built for each test-class instance, and xUnit creates one instance
    ''' per test, so tests never share watched files.
    ''' </summary>
    Private ReadOnly watched As String = Path.Combine(Path.GetTempPath(), "eg-watch-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Creating the "sub" child also creates the watched folder itself, so the nested-folder
        ' test has somewhere to write.
        Directory.CreateDirectory(Path.Combine(watched, "sub"))
        ' Every test builds its service only after this variable points at the new folder.
        Environment.SetEnvironmentVariable("EG_WATCH_PATH", watched)
        ' Under MONO_IOMAP=all the folder C: in the working directory stands in for drive C:.
        Directory.CreateDirectory("C:")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes recursively so leftover files and the "sub" folder do not stop the delete.
        Directory.Delete(watched, True)
    End Sub

    ''' <summary>
    ''' Looks up a non-public instance method by name. A wrong name makes GetMethod return Nothing
    ''' and the call fail, and any exception thrown inside is wrapped by reflection.
    ''' </summary>
    Private Shared Sub Invoke(ByVal service As GenericService, ByVal name As String, ByVal ParamArray args() As Object)
        GetType(GenericService).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(service, args)
    End Sub

    Friend Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        ' Polls every 50 ms for up to 30 seconds; the final call below gives the condition one
        ' last chance after the deadline.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        Do Until condition() OrElse DateTime.Now > deadline
            Threading.Thread.Sleep(50)
        Loop
        Return condition()
    End Function

    Private Shared Sub WithStartedService(ByVal test As Action(Of GenericService))
        Dim service As New GenericService()
        ' The empty String() is wrapped in an Object() so it arrives as OnStart's single argument.
        ' Passed bare, array covariance would spread it into zero arguments.
        Invoke(service, "OnStart", New Object() {New String() {}})
        Try
            test(service)
        Finally
            ' OnStop runs in Finally so the service is stopped even when an assertion inside the
            ' test fails.
            Invoke(service, "OnStop")
        End Try
    End Sub

    Private Shared Function WindowIsShown(ByVal service As GenericService) As Boolean
        ' Visible can be set before a native handle exists, and the handle is needed before
        ' PressDelete can marshal to the form.
        Return service.ETLGuard.Visible AndAlso service.ETLGuard.IsHandleCreated
    End Function

    Private Shared Sub PressDelete(ByVal service As GenericService)
        ' Control.Invoke runs the click on the form's own UI thread rather than the test thread.
        service.ETLGuard.Invoke(New Action(AddressOf service.Button1Delete.PerformClick))
    End Sub

    <Fact>
    Public Sub ListedFileInSubfolderShowsWindowAndDeleteRemovesIt()
        WithStartedService(Sub(service)
            Dim listed As String = Path.Combine(watched, "sub", "eicar.com")
            File.WriteAllText(listed, Eicar)
            Assert.True(WaitFor(Function() WindowIsShown(service)))
            Assert.Equal(listed, service.label2.Text)
            ' The expected value is the uppercase hex that GetMD5 gives for the test string's
            ' bytes.
            Assert.Equal("44D88612FEA8A8F36DE82E1278ABB02F", service.label3.Text)
            PressDelete(service)
            Assert.True(WaitFor(Function() Not File.Exists(listed)))
        End Sub)
    End Sub

    <Fact>
    Public Sub TwoListedFilesAtOnceAreShownAndDeletedInTurn()
        WithStartedService(Sub(service)
            File.WriteAllText(Path.Combine(watched, "one.com"), Eicar)
            File.WriteAllText(Path.Combine(watched, "two.com"), Eicar)
            Assert.True(WaitFor(Function() WindowIsShown(service)))
            Dim shown As String = service.label2.Text
            PressDelete(service)
            ' Waits for three things together: the first file is gone, the label names the other
            ' file, and the window is visible again for it.
            Assert.True(WaitFor(Function() Not File.Exists(shown) AndAlso service.label2.Text <> shown AndAlso WindowIsShown(service)))
            ' Directory.GetFiles is not recursive, so only the two top-level files count here, and
            ' one should remain.
            Assert.Equal(1, Directory.GetFiles(watched).Length)
            PressDelete(service)
            Assert.True(WaitFor(Function() Directory.GetFiles(watched).Length = 0))
        End Sub)
    End Sub

    <Fact>
    Public Sub ListedFileStillBeingWrittenIsCheckedOnceClosed()
        WithStartedService(Sub(service)
            Dim listed As String = Path.Combine(watched, "slow.com")
            ' The file exists but stays empty and open for a second, with readers allowed, before
            ' its contents are written and the handle closes.
            Using writer As New StreamWriter(New FileStream(listed, FileMode.CreateNew, FileAccess.Write, FileShare.Read))
                Threading.Thread.Sleep(1000)
                writer.Write(Eicar)
            End Using
            Assert.True(WaitFor(Function() WindowIsShown(service)))
            Assert.Equal(listed, service.label2.Text)
            PressDelete(service)
            Assert.True(WaitFor(Function() Not File.Exists(listed)))
        End Sub)
    End Sub

    <Fact>
    Public Sub UnlistedFileShowsNoWindowAndStays()
        WithStartedService(Sub(service)
            Dim unlisted As String = Path.Combine(watched, "plain.txt")
            File.WriteAllText(unlisted, "harmless")
            ' A negative test has no condition to wait for, so it waits a fixed two seconds.
            Threading.Thread.Sleep(2000)
            Assert.False(service.ETLGuard.Visible)
            Assert.True(File.Exists(unlisted))
        End Sub)
    End Sub

    <Fact>
    Public Sub StopEndsThreadProcLoop()
        Dim service As New GenericService()
        Invoke(service, "OnStart", New Object() {New String() {}})
        Dim loopThread As Threading.Thread = GetType(GenericService).GetField("thread1", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(service)
        Assert.True(loopThread.IsAlive)
        Invoke(service, "OnStop")
        ' Join returns False if the loop thread is still running after 10 seconds.
        Assert.True(loopThread.Join(10000))
    End Sub

    <Fact>
    Public Sub MissingListMakesConstructorThrow()
        Dim list As String = Path.Combine(Path.GetDirectoryName(GetType(GenericService).Assembly.Location), "Data", "viruslist.txt")
        ' The list beside the assembly is renamed away and restored in Finally so that later tests
        ' still find it.
        File.Move(list, list & ".away")
        Try
            Assert.Throws(Of FileNotFoundException)(Function() New GenericService())
        Finally
            File.Move(list & ".away", list)
        End Try
    End Sub

    <Fact>
    Public Sub LogStringAddsOneLinePerCall()
        ' On Unix this is the relative path "C:/GenericService_Output.log" inside the folder made
        ' in the constructor.
        Dim log As String = Path.Combine("C:", "GenericService_Output.log")
        ' The log can already hold lines from earlier runs, so only the two new lines are counted.
        Dim before As Integer = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        Dim service As New GenericService()
        service.LogString("first")
        service.LogString("second")
        Dim lines As String() = File.ReadAllLines(log)
        Assert.Equal(before + 2, lines.Length)
        Assert.Equal("second", lines(lines.Length - 1))
    End Sub

    <Fact>
    Public Sub GetMD5GivesUppercaseHexOfTheFile()
        Dim file As String = Path.Combine(watched, "abc.txt")
        System.IO.File.WriteAllText(file, "abc")
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", New GenericService().GetMD5(file))
    End Sub

    <Fact>
    Public Sub IsFileLockedSeesAnExclusiveHandle()
        Dim file As String = Path.Combine(watched, "held.txt")
        System.IO.File.WriteAllText(file, "held")
        ' An exclusive handle stays open across the check, so any other open attempt is refused.
        Using held As New FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.True(New GenericService().IsFileLocked(New FileInfo(file)))
        End Using
    End Sub
End Class
