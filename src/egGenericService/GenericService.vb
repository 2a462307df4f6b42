' Runs as a Windows service that watches a drive for newly created files and hashes each with MD5.
' When the hash appears in a list loaded from Data\viruslist.txt beside the assembly, it shows a
' borderless topmost window offering to delete the file. The constructor builds the window and the
' watcher, then loads the list. OnStart enables watcher events and starts a worker thread that
' loops until OnStop clears continueRunning. Failures inside an event are appended to a fixed log
' file rather than stopping the service.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Threading

Imports System.ServiceProcess
Namespace egGenericService
Public Class GenericService
    Inherits ServiceBase

    Friend WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents Button1Delete As System.Windows.Forms.Button
    ''' <summary>
    ''' This is the alert window; WatcherCreated also locks on it, so only one event at a time fills
    ''' its labels.
    ''' </summary>
    Friend WithEvents ETLGuard As System.Windows.Forms.Form
    Friend WithEvents label2 As System.Windows.Forms.Label
    Friend WithEvents label3 As System.Windows.Forms.Label
    Friend WithEvents label4 As System.Windows.Forms.Label

    Friend components As System.ComponentModel.IContainer

    Friend Watcher As FileSystemWatcher
    ''' <summary>
    ''' Holds the whole text of the hash list; it is never added to a form, and only its Text is
    ''' searched.
    ''' </summary>
    Friend Box As New System.Windows.Forms.TextBox
    ''' <summary>
    ''' Shared between the service thread and the worker thread; the worker loop ends once this is
    ''' False.
    ''' </summary>
    Friend continueRunning As Boolean = False

    ''' <summary>
    ''' init must run first, because it creates the watcher that OnStart enables; the list is then
    ''' read into Box.
    ''' </summary>
    Public Sub New()
        init()
        LoadDbfile()
    End Sub

    Protected Overrides Sub OnStart(ByVal arg() As String)
        ' Set before the thread starts, because ThreadProc tests it at the top of its loop and
        ' would exit at once if it were still False.
        continueRunning = True
        ' Events start only here, since init leaves EnableRaisingEvents at its default; a
        ' constructed but unstarted service reacts to nothing.
        Watcher.EnableRaisingEvents = True
        thread1 = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.ThreadProc))
        thread1.Priority = System.Threading.ThreadPriority.Normal
        thread1.Start()

    End Sub

    ''' <summary>
    ''' Reads the list only while Box is empty, so a later call keeps the text already loaded. A
    ''' missing list file throws from the StreamReader constructor, which runs inside the service
    ''' constructor.
    ''' </summary>
    Sub LoadDbfile()
        If Box.Lines.Length = 0 Then
            Dim executingAssemblyLocation As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim assemblyFolder As String = System.IO.Path.GetDirectoryName(executingAssemblyLocation)
            Dim listPath As String = assemblyFolder & "\Data\viruslist.txt"
            Dim readFile As StreamReader = New StreamReader(listPath)
            Box.Text = readFile.ReadToEnd
            readFile.Close()
        End If

    End Sub
    Protected Overrides Sub OnStop()
        continueRunning = False
        ' Waiting for the loop to end keeps it from enabling the watcher again after this.
        thread1.Join()
        Watcher.EnableRaisingEvents = False

    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing And Not components Is Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' Opens, appends one line and closes on every call; FileMode.Append creates the log file if it
    ''' does not exist yet.
    ''' </summary>
    Sub LogString(ByVal line As String)
        Dim fs As New FileStream("C:\GenericService_Output.log", FileMode.Append)
        Dim sw As New StreamWriter(fs)
        sw.WriteLine(line)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Finds running processes by name and, for any found process whose upper-cased name differs
    ''' from the searched name, starts Antivirus EG.exe from this assembly's folder.
    ''' </summary>
    Sub procetl()
        Dim ProcessName As String = "Antivirus EG"
        Dim uruchomionyProces As Diagnostics.Process()
        uruchomionyProces = Diagnostics.Process.GetProcessesByName(ProcessName)
        'Wyciagniecie sciezki do programu
        Dim wyciagniecieScierzki As String
        wyciagniecieScierzki = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim p As Diagnostics.Process
        For Each p In uruchomionyProces
            If p.ProcessName.ToUpper() <> ProcessName.ToUpper() Then
                Diagnostics.Process.Start(wyciagniecieScierzki & "\" & "Antivirus EG.exe")
            End If
        Next
    End Sub


    Dim thread1 As System.Threading.Thread
    ''' <summary>
    ''' Runs on thread1, repeating procetl and the watcher enable with no pause until
    ''' continueRunning is False; OnStop joins it.
    ''' </summary>
    Friend Sub ThreadProc()

        Do Until continueRunning = False
            procetl()
            Watcher.EnableRaisingEvents = True
        Loop


    End Sub

    Sub init()
        label1 = New System.Windows.Forms.Label
        label2 = New System.Windows.Forms.Label
        label3 = New System.Windows.Forms.Label
        label4 = New System.Windows.Forms.Label
        Button1Delete = New System.Windows.Forms.Button
        ETLGuard = New System.Windows.Forms.Form
        ' The installer registers the service under this same name.
        ServiceName = "SelratorEGGuard"
        label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        label1.ForeColor = System.Drawing.Color.Gainsboro
        label1.BackColor = System.Drawing.Color.Crimson

        label1.Dock = System.Windows.Forms.DockStyle.Top
        label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        label1.Location = New System.Drawing.Point(38, 9)
        label1.Name = "label1"
        label1.Size = New System.Drawing.Size(288, 40)
        label1.TabIndex = 0
        label1.Text = "SELRATOR S7 Guard Threat Detected"
        ' 
        ' label2
        ' 

        label2.Text = "SELRATOR S7 Guard"
        label2.ForeColor = System.Drawing.Color.Red
        label2.Location = New System.Drawing.Point(38, 82)
        label2.Name = "label2"
        label2.Size = New System.Drawing.Size(381, 40)
        label2.TabIndex = 1
        ' label3
        ' 
        label3.AutoSize = True
        label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        label3.ForeColor = System.Drawing.Color.Black
        label3.Location = New System.Drawing.Point(86, 133)
        label3.Name = "label3"
        ' Width 0 with AutoSize lets the label grow to fit the 32-character hash written into it
        ' when a match is found.
        label3.Size = New System.Drawing.Size(0, 15)
        label3.TabIndex = 2
        ' 
        ' label4
        ' 
        label4.AutoSize = True
        ' label4 is the fixed caption; the hash itself goes into label3 beside it.
        label4.Text = "MD5 : "
        label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        label3.ForeColor = System.Drawing.Color.Black
        label4.Location = New System.Drawing.Point(38, 133)
        label4.Name = "label4"

        label4.TabIndex = 3
        ' 
        ' Button1Delete
        ' 
        Button1Delete.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Button1Delete.FlatAppearance.BorderColor = System.Drawing.Color.White
        Button1Delete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Button1Delete.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Button1Delete.ForeColor = System.Drawing.Color.White
        Button1Delete.Location = New System.Drawing.Point(329, 167)
        Button1Delete.Name = "Button1Delete"
        Button1Delete.Size = New System.Drawing.Size(131, 28)
        Button1Delete.TabIndex = 3
        Button1Delete.Text = "Delete"
        Button1Delete.UseVisualStyleBackColor = False
        ' Clicking Delete sets the form's DialogResult to OK, which makes ShowDialog in
        ' WatcherCreated return OK.
        AddHandler Button1Delete.Click, AddressOf Me.Button1Delete_Click
        ' 
        ' ETLGuard
        ' 
        ETLGuard.BackColor = System.Drawing.Color.White
        ETLGuard.ClientSize = New System.Drawing.Size(472, 207)
        ETLGuard.Controls.Add(label1)
        ETLGuard.Controls.Add(label2)
        ETLGuard.Controls.Add(label3)
        ETLGuard.Controls.Add(label4)
        ETLGuard.Controls.Add(Button1Delete)
        ETLGuard.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        ETLGuard.Name = "GuardForm"
        ETLGuard.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        ETLGuard.Text = "Selrator EG Protection"
        ETLGuard.TopMost = True
        ETLGuard.ShowInTaskbar = False
        ' frmWatchLoad runs each time ShowDialog loads the form and slides it into the bottom
        ' right corner.
        AddHandler ETLGuard.Load, AddressOf Me.frmWatchLoad
        ' 
        ' Watcher
        ' 
        Watcher = New System.IO.FileSystemWatcher()
        Watcher.Filter = "*.*"
        Watcher.IncludeSubdirectories = True
        ' EG_WATCH_PATH points the watcher at another root, e.g. a folder of a host with no C:\.
        Watcher.Path = If(Environment.GetEnvironmentVariable("EG_WATCH_PATH"), "C:\")
        ' Only Created is handled, so renamed or modified files are never checked.
        AddHandler Watcher.Created, AddressOf Me.WatcherCreated
    End Sub

    ''' <summary>
    ''' Returns the digest as 32 uppercase hex characters, two per byte; for example, byte 10
    ''' becomes "0A".
    ''' </summary>
    Function GetMD5(ByVal filePath As String) As String

        Dim hasher As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
        Dim stream As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
        hasher.ComputeHash(stream)
        stream.Close()

        Dim bytes As Byte() = hasher.Hash
        Dim sb As Text.StringBuilder = New Text.StringBuilder

        Dim b As Byte
        For Each b In bytes
            sb.Append(String.Format("{0:X2}", b))
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' An exclusive open is the test. Any exception, including one for a missing file, counts as
    ''' locked, and a successful open is closed again in Finally.
    ''' </summary>
    Function IsFileLocked(ByVal file As IO.FileInfo) As Boolean
        Dim stream As FileStream = Nothing
        IsFileLocked = False
        Try
            stream = file.Open(FileMode.Open, FileAccess.Read, FileShare.None)
        Catch
            ' The file is locked
            IsFileLocked = True
        Finally
            If stream IsNot Nothing Then stream.Close()
        End Try
    End Function
    Sub WatcherCreated(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        Try
            ' The short pause gives the creating process time to finish writing before the file is
            ' hashed; a file its writer still holds is waited for, up to 10 seconds.
            Dim waited As Integer = 0
            ' Always sleeps at least once. It stops when 10000 ms have passed, the file is gone,
            ' or an exclusive open succeeds, so it runs at most 100 times.
            Do
                System.Threading.Thread.Sleep(100)
                waited += 100
            Loop While waited < 10000 AndAlso System.IO.File.Exists(e.FullPath) AndAlso IsFileLocked(New System.IO.FileInfo(e.FullPath))
            ' One event at a time uses the window and its labels; another waits until it closes.
            SyncLock ETLGuard
                ' This is a substring search over the whole list text, so the file matches if its
                ' hash appears anywhere in it, whatever separates the entries.
                If InStr(Box.Text, GetMD5(e.FullPath)) > 0 Then

                    ' The path replaces label2's caption, and label3 gets a second computation of
                    ' the same hash.
                    label2.Text = e.FullPath
                    label3.Text = Me.GetMD5(e.FullPath)
                    Beep()

                    ' ShowDialog blocks this event's thread until the window closes; only an OK
                    ' from the Delete button leads to deletion.
                    If ETLGuard.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        Dim file As New System.IO.FileInfo(e.FullPath)

                        Try
                            file.Delete()
                        Catch
                            ' A failed first delete is retried once, and only while the file is
                            ' still held; a failure on that retry is ignored.
                            If IsFileLocked(file) Then
                                Try
                                    file.Delete()

                                Catch

                                End Try
                            End If
                        End Try
                        ' An exception from this last delete is not caught here, so it reaches the
                        ' outer handler and is logged.
                        If file.Exists Then
                            file.Delete()

                        End If

                    End If

                End If
            End SyncLock
            GC.Collect()
        Catch ex As Exception
            ' Any failure, such as a file already gone or still locked, is logged with the file's path.
            LogString(e.FullPath & ": " & ex.Message)
        End Try
    End Sub
    Sub Button1Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ETLGuard.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub
    Sub frmWatchLoad(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ETLGuard.Visible = True
        Dim width As Integer = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
        ' Keeps the bottom edge on the working area's bottom. For example, with a working area
        ' 1920 wide and the form 472 wide, width counts down from 1920 to 1448 in 472 steps of at
        ' least 1 ms each.
        Dim height As Integer = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - ETLGuard.Height
        Do While width <> System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - ETLGuard.Width
            Threading.Thread.Sleep(1)
            width -= 1
            Dim p As New System.Drawing.Point(width, height)
            ETLGuard.Location = p
        Loop
    End Sub

End Class
End Namespace
