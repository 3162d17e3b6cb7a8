Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports Xunit

' Runs against the stand-ins of stubs/ (stubs/run): the update server with stubs/update, t3cp.exe and libole32.so.
Public Class Form1Tests

    ''' <summary>
    ''' Climbs four folders up from the test binaries to stubs/update, whose dependencies.xml and
    ''' aliased files are what the tests compare an install against.
    ''' </summary>
    Private Shared ReadOnly served As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "update")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder under
    ''' temp; nothing here creates it.
    ''' </summary>
    Private ReadOnly installFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' Invariant culture keeps formatted text independent of the machine's settings.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ' With this context, continuations the form posts run on the test thread when WaitFor
        ' pumps messages with Application.DoEvents.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' Points the form at this test's folder, as the assertions on lblPath and on the files
        ' show.
        Registry.SetValue("HKEY_CURRENT_USER\Software\TELMEDOR\T3CP", "Location", installFolder)
    End Sub

    <Fact>
    Public Sub StartCreatesTheInstallFolderAndShowsIt()
        Dim form = ShownWithoutUpdateCheck()
        Assert.True(Directory.Exists(installFolder))
        Assert.Equal(installFolder, form.lblPath.Text)
        Assert.Equal("Install", form.Button1.Text)
        Assert.Equal("T3CP Starter: Checking for updates", form.Label1.Text)
        Assert.NotNull(form.PictureBox1.Image)
        form.Close()
    End Sub

    <Fact>
    Public Sub F12ShowsPathAndVersion()
        Dim form = ShownWithoutUpdateCheck()
        ' OnKeyDown is protected, so it is invoked through reflection to raise the form's key
        ' handling for F12 without a real keystroke.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {New KeyEventArgs(Keys.F12)})
        Assert.True(form.lblPath.Visible)
        Assert.True(form.lblVersion.Visible)
        form.Close()
    End Sub

    <Fact>
    Public Sub CheckWithoutLocalListShowsTheUpdateScreen()
        Dim form As New Form1()
        form.Show()
        ' Button1 becomes visible once the check has finished and found something to install;
        ' 1.2.0 is the version the served list carries for t3cp.exe.
        WaitFor(Function() form.Button1.Visible)
        Assert.Equal("New Version: 1.2.0", form.lblt3cpVersion.Text)
        Assert.True(form.ProgressBar1.Visible)
        Assert.True(form.chkDesktop.Visible)
        form.Close()
    End Sub

    <Fact>
    Public Sub InstallDownloadsTheFilesWritesListAndLinkAndStartsT3CP()
        Dim link = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "T3CP.lnk")
        File.Delete(link)
        Dim form As New Form1()
        form.Show()
        WaitFor(Function() form.Button1.Visible)
        ' The assertions that follow run straight after the click, so the downloads and list are
        ' expected to be done by the time PerformClick returns.
        form.Button1.PerformClick()

        Dim serverList = ReadList(Path.Combine(served, "dependencies.xml"))
        For Each d In serverList
            ' The server holds each file under its AliasName, and the install must hold it under
            ' its FileName.
            Assert.Equal(File.ReadAllBytes(Path.Combine(served, d.AliasName)), File.ReadAllBytes(Path.Combine(installFolder, d.FileName)))
        Next
        ' List equality uses DependencyInfo.Equals, so FileName and Version must match in the same
        ' order, and AliasName is not compared.
        Assert.Equal(serverList, ReadList(Path.Combine(installFolder, "t3cpDependencies.xml")))
        Assert.Contains("Target=" & Path.Combine(installFolder, "t3cp.exe"), File.ReadAllText(link))
        AssertT3CPGotTheArguments(installFolder)
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub UpdateDownloadsOnlyChangedFilesAndReplacesTheirEntries()
        InstallWithAnOldT3CP()
        Dim form As New Form1()
        form.Show()
        WaitFor(Function() form.Button1.Visible)
        form.chkDesktop.Checked = False
        form.Button1.PerformClick()

        ' t3cp.ini keeps the text InstallWithAnOldT3CP wrote, so the update leaves that file
        ' unrewritten.
        Assert.Equal("current", File.ReadAllText(Path.Combine(installFolder, "t3cp.ini")))
        ' Replacing an entry may move it, so both lists are sorted by FileName before comparing.
        Assert.Equal(ReadList(Path.Combine(served, "dependencies.xml")).OrderBy(Function(d) d.FileName),
                     ReadList(Path.Combine(installFolder, "t3cpDependencies.xml")).OrderBy(Function(d) d.FileName))
        AssertT3CPGotTheArguments(installFolder)
    End Sub

    <Fact>
    Public Sub UpdateAfterAFolderPickFillsTheNewFolder()
        InstallWithAnOldT3CP()
        ' The dialog's tree reaches the home folder, not /tmp.
        Dim newFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Path.GetRandomFileName())
        Directory.CreateDirectory(newFolder)
        Dim form As New Form1()
        form.Show()
        WaitFor(Function() form.Button1.Visible)
        PickFolder(form, newFolder)
        Assert.Equal(newFolder, form.lblPath.Text)
        form.chkDesktop.Checked = False
        form.Button1.PerformClick()

        Dim serverList = ReadList(Path.Combine(served, "dependencies.xml"))
        For Each d In serverList
            ' The new folder starts empty, so every server file must arrive there, not only the
            ' one whose version changed.
            Assert.True(File.Exists(Path.Combine(newFolder, d.FileName)), d.FileName)
        Next
        Assert.Equal(serverList.OrderBy(Function(d) d.FileName), ReadList(Path.Combine(newFolder, "t3cpDependencies.xml")).OrderBy(Function(d) d.FileName))
        AssertT3CPGotTheArguments(newFolder)
        Directory.Delete(newFolder, True)
    End Sub

    <Fact>
    Public Sub CheckWithCurrentListStartsT3CPAndCloses()
        InstallCurrentFiles(installFolder)
        Dim form As New Form1()
        form.Show()
        ' With a local list equal to the server's, the form must start T3CP and dispose itself
        ' without any click.
        WaitFor(Function() form.IsDisposed)
        Assert.False(form.Button1.Visible)
        AssertT3CPGotTheArguments(installFolder)
    End Sub

    <Fact>
    Public Sub ArgumentsWithSpacesReachT3CPWhole()
        Dim home = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim folder = Path.Combine(home, "Local", "T3CP")
        InstallCurrentFiles(folder)
        Dim document = Path.Combine(home, "My Files", "a b.txt")
        ' The starter path and the document are quoted, so the spaces in "My Files" and "a b.txt"
        ' must not split them into several arguments.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "T3CPStarter.exe") & """ """ & document & """ -x") With {.UseShellExecute = False}
        start.EnvironmentVariables("HOME") = home
        ' HOME points at a fresh folder, and XDG_CONFIG_HOME is dropped, so the started process
        ' resolves its per-user folders under home, where the test expects it to find the install
        ' at Local/T3CP.
        start.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        Assert.True(Process.Start(start).WaitForExit(30000))

        ' The started t3cp.exe writes one argument per line, so two whole arguments give exactly
        ' the document path, a line feed, then -x.
        Assert.Equal(document & vbLf & "-x", ArgumentsT3CPGot(folder))
    End Sub

    <Fact>
    Public Sub TargetPathsStayInTheInstallFolder()
        Dim form = ShownWithoutUpdateCheck()
        Dim getTargetPath = GetType(Form1).GetMethod("GetTargetPath", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal(Path.Combine(installFolder, "lib", "a.dll"), getTargetPath.Invoke(form, {Path.Combine("lib", "a.dll")}))
        ' Reflection wraps the method's exception in TargetInvocationException, so a path that
        ' climbs out with ".." must surface as an InvalidOperationException inside it.
        Dim refused = Assert.Throws(Of TargetInvocationException)(Function() getTargetPath.Invoke(form, {Path.Combine("..", "evil.exe")}))
        Assert.IsType(Of InvalidOperationException)(refused.InnerException)
        form.Close()
    End Sub

    ' Form1 as the program shows it, with the update check that follows the start held back.
    Private Shared Function ShownWithoutUpdateCheck() As Form1
        Dim form As New Form1()
        form.Show()
        ' Stopping Timer1 straight after Show holds back the check, so Label1 still reads
        ' "Checking for updates".
        form.Timer1.Stop()
        Return form
    End Function

    ' An install whose list names the server's current files, with the T3CP stand-in as t3cp.exe.
    Private Shared Sub InstallCurrentFiles(folder As String)
        Directory.CreateDirectory(folder)
        ' A local list identical to the served one leaves nothing to update.
        File.Copy(Path.Combine(served, "dependencies.xml"), Path.Combine(folder, "t3cpDependencies.xml"))
        File.Copy(Path.Combine(served, "t3cp_1.2.0.exe"), Path.Combine(folder, "t3cp.exe"))
    End Sub

    ' An install of the server's files whose list names an older t3cp.exe.
    Private Sub InstallWithAnOldT3CP()
        Directory.CreateDirectory(installFolder)
        Dim localList = ReadList(Path.Combine(served, "dependencies.xml"))
        ' Overwriting entry 0 gives the local list a t3cp.exe at 1.1.0, which by Equals matches no
        ' served entry, so the form has an update to offer.
        localList(0) = New DependencyInfo With {.FileName = "t3cp.exe", .Version = "1.1.0", .AliasName = "t3cp_1.1.0.exe"}
        Using writer As New StreamWriter(Path.Combine(installFolder, "t3cpDependencies.xml"))
            Dim ser As New XmlSerializer(GetType(List(Of DependencyInfo)))
            ser.Serialize(writer, localList)
        End Using
        File.WriteAllText(Path.Combine(installFolder, "t3cp.ini"), "current")
    End Sub

    ' Clicks Folder and answers the folder dialog as a user does: selects the folder in its tree, then OK.
    Private Shared Sub PickFolder(form As Form1, folder As String)
        ' btnFolder.PerformClick shows a modal dialog and does not return until it closes, so a
        ' timer ticking inside the dialog's message loop answers it.
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick,
            Sub()
                Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form)
                ' Before the dialog opens, the timer keeps polling.
                If dialog Is Nothing Then Return
                ' Stopping first keeps later ticks from acting on the dialog again while it
                ' closes.
                answer.Stop()
                Dim tree = dialog.Controls.OfType(Of TreeView)().Single()
                tree.GetType().GetProperty("SelectedPath").SetValue(tree, folder)
                dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
            End Sub
        answer.Start()
        form.btnFolder.PerformClick()
    End Sub

    Private Shared Sub AssertT3CPGotTheArguments(folder As String)
        ' The form runs inside the test process, so T3CP must receive this process's own
        ' arguments, without the program path in slot 0.
        Assert.Equal(String.Join(vbLf, Environment.GetCommandLineArgs().Skip(1)), ArgumentsT3CPGot(folder))
    End Sub

    ' Waits for the T3CP stand-in in the folder to record its arguments and end, and gives them.
    Private Shared Function ArgumentsT3CPGot(folder As String) As String
        Dim record = Path.Combine(folder, "t3cp-args.txt")
        ' Waiting until no t3cp process is left makes sure the record is fully written before it
        ' is read.
        WaitFor(Function() File.Exists(record) AndAlso Process.GetProcessesByName("t3cp").Length = 0)
        Return File.ReadAllText(record)
    End Function

    Private Shared Function ReadList(file As String) As List(Of DependencyInfo)
        Using reader As New StreamReader(file)
            Return DirectCast(New XmlSerializer(GetType(List(Of DependencyInfo))).Deserialize(reader), List(Of DependencyInfo))
        End Using
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = Date.Now.AddSeconds(30)
        Do Until condition()
            Assert.True(Date.Now < deadline, "timed out")
            ' DoEvents lets timers, paint and posted continuations run on this thread between
            ' checks, and the 30-second deadline fails the test rather than hanging it.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub
End Class
