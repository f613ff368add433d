Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One test's world: the stand-ins of stubs/ laid out fresh (ApplicationData with .minecraft, the download
' site on 127.0.0.1 as the proxy, a working folder with C:/Minecraft_Backup), and the real Form1 driven as
' a user would: buttons clicked, message boxes read and answered.
Public Class World
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test binaries, then stubs. Every World copies its trees from here.
    ''' </summary>
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
    ''' <summary>
    ''' Answer reads a box's text through this private Mono field of MessageBoxForm.
    ''' </summary>
    Private Shared ReadOnly MessageText As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)

    ''' <summary>
    ''' A fresh folder per World means tests share no files, and Dispose removes it whole.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "lbmi-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AppData As String = Path.Combine(Root, "config")
    Public ReadOnly Minecraft As String = Path.Combine(AppData, ".minecraft")
    Public ReadOnly Site As String = Path.Combine(Root, "site")
    Public ReadOnly WorkDir As String = Path.Combine(Root, "work")
    ''' <summary>
    ''' On Linux C:/Minecraft_Backup is not rooted, so Path.Combine keeps it under WorkDir. The
    ''' installer's Windows-style path lands there once WorkDir is the current directory.
    ''' </summary>
    Public ReadOnly Backups As String = Path.Combine(WorkDir, "C:/Minecraft_Backup")
    ''' <summary>
    ''' The installer's cache locations under the config folder, which tests plant files in or
    ''' check.
    ''' </summary>
    Public ReadOnly ModZip As String = Path.Combine(AppData, "brivanor/mod_temp/LittleBlocks1.3.2.zip")
    Public ReadOnly Forge As String = Path.Combine(AppData, "brivanor/mod_prerequisites/forge-1.3.2.zip")
    ''' <summary>
    ''' Either a free port chosen by the OS or the port of a listener already stopped, whose
    ''' connections are refused.
    ''' </summary>
    Public ReadOnly Port As Integer
    Public Form As Form

    Public Sub New(Optional ByVal siteUp As Boolean = True)
        FileIO.FileSystem.CopyDirectory(Path.Combine(Stubs, "minecraft"), AppData)
        FileIO.FileSystem.CopyDirectory(Path.Combine(Stubs, "site"), Site)
        ' The site serves the test's own SharpZipLib, which install and reset compare byte for
        ' byte.
        File.Copy(GetType(FastZip).Assembly.Location, Path.Combine(Site, "requisites/vital/ICSharpCode.SharpZipLib.dll"))
        Directory.CreateDirectory(Backups)
        ' The current directory and environment are process-wide, so worlds must not overlap,
        ' which the assembly attribute ensures.
        Environment.CurrentDirectory = WorkDir
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", AppData)
        ' Port 0 lets the OS pick a free port, read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        If siteUp Then
            Dim server As New Thread(Sub() DownloadSite.Serve(listener, Site))
            server.IsBackground = True
            server.Start()
        Else
            ' Stopping the listener makes connections to Port fail, as for a site that is down.
            listener.Stop()
        End If
        ' Every WebRequest in this process goes through the site on Port.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", Port)
    End Sub

    'one UI thread for all tests: Mono posts the callbacks of every BackgroundWorker to the first one
    Private Shared ReadOnly Pump As Control = StartPump()

    Private Shared Function StartPump() As Control
        Dim pump As Control = Nothing
        Dim ui As New Thread(Sub()
                                 ' The control and its handle are created on the STA thread that
                                 ' then runs the message loop.
                                 pump = New Control()
                                 pump.CreateControl()
                                 Application.Run()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ' The caller waits for the handle because BeginInvoke on the pump needs one.
        WaitFor(Function() pump IsNot Nothing AndAlso pump.IsHandleCreated)
        Return pump
    End Function

    Public Sub Open()
        ' Form1 is built and shown on the pump thread, the thread its BackgroundWorker callbacks
        ' are posted to.
        Pump.BeginInvoke(New MethodInvoker(Sub()
                                               Form = New Little_Blocks_Mod_Installer.Form1()
                                               Form.Show()
                                           End Sub))
        ' Open returns once the constructor has run, not when the window is visible.
        WaitFor(Function() Form IsNot Nothing)
    End Sub

    Public Function Find(ByVal name As String) As Control
        ' Nested controls are searched too, and a name that matches nothing throws on the index.
        Return Form.Controls.Find(name, True)(0)
    End Function

    Public Sub CacheMod()
        Directory.CreateDirectory(Path.GetDirectoryName(ModZip))
        ' The version written beside the zip is what the installer compares with the site's.
        File.Copy(Path.Combine(Site, "mods/1.3.2/LittleBlocks1.3.2.zip"), ModZip)
        File.WriteAllText(ModZip & ".txt", "1.0")
    End Sub

    Public Sub Type(ByVal name As String, ByVal text As String)
        ' Invoke waits until the text is set, so a following Click sees it.
        Form.Invoke(New MethodInvoker(Sub() Find(name).Text = text))
    End Sub

    'shows the button's tab and clicks the button
    Public Sub Click(ByVal name As String)
        WaitFor(Function() Form.IsHandleCreated)
        ' Only buttons placed directly on a tab page work here, since the parent chain is cast to
        ' TabPage and TabControl.
        Dim button As Button = CType(Find(name), Button)
        Form.BeginInvoke(New MethodInvoker(Sub()
                                               CType(button.Parent.Parent, TabControl).SelectedTab = CType(button.Parent, TabPage)
                                               button.PerformClick()
                                           End Sub))
    End Sub

    'opens the window, waits until the site's answer enables Install Mod, and clicks it
    Public Sub ClickInstall()
        Open()
        WaitFor(Function() Find("Button1").Enabled)
        Click("Button1")
    End Sub

    'waits for a message box whose text starts so, answers it with the button and returns its text
    Public Function Answer(ByVal startsWith As String, ByVal button As String) As String
        Dim box As Form = Nothing
        WaitFor(Function()
                    ' OpenForms is copied with ToArray because boxes open and close on other
                    ' threads. Only visible boxes match, so one already answered but not yet
                    ' closed is skipped.
                    box = Application.OpenForms.Cast(Of Form)().ToArray().FirstOrDefault(Function(f) MessageText.DeclaringType.IsInstanceOfType(f) AndAlso f.Visible AndAlso CStr(MessageText.GetValue(f)).StartsWith(startsWith))
                    Return box IsNot Nothing
                End Function)
        ' The click is posted to the box's thread. Waiting for it to hide keeps the next Answer
        ' from matching the same box.
        box.BeginInvoke(New MethodInvoker(Sub() box.Controls.OfType(Of Button)().First(Function(b) b.Text = button).PerformClick()))
        WaitFor(Function() Not box.Visible)
        Return CStr(MessageText.GetValue(box))
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        ' Polls every 50 ms for up to 60 seconds, then checks once more so a condition met at the
        ' deadline still passes.
        Dim deadline As Date = Now.AddSeconds(60)
        Do Until condition() OrElse Now > deadline
            Thread.Sleep(50)
        Loop
        Assert.True(condition(), "timed out")
    End Sub

    'the zip's files by name, each read as text
    Public Shared Function Unzip(ByVal zip As String) As Dictionary(Of String, String)
        Using file As New ZipFile(zip)
            ' Folder entries are dropped, and each file is read fully as text while the zip is
            ' still open.
            Return file.Cast(Of ZipEntry)().Where(Function(entry) entry.IsFile).ToDictionary(Function(entry) entry.Name, Function(entry) New StreamReader(file.GetInputStream(entry)).ReadToEnd())
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing AndAlso Not Form.IsDisposed Then
            ' Close is posted rather than waited for.
            Form.BeginInvoke(New MethodInvoker(AddressOf Form.Close))
        End If
        ' The current directory is moved off Root before rm -rf deletes the whole tree.
        Environment.CurrentDirectory = Path.GetTempPath()
        Process.Start("rm", "-rf " & Root).WaitForExit()
    End Sub

End Class
