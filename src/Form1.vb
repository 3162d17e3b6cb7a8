Imports System.Net
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Starts by finding or creating the install folder, then a one-shot timer loads the local manifest
''' and downloads the server manifest. The completion handler either launches the installed
''' executable straight away or shows the install controls. Button1 then downloads every entry whose
''' server record is not in the local list, saves the merged list and starts the executable with
''' this process's arguments.
''' </summary>
Public Class Form1

    Private currentFilesStatus As List(Of DependencyInfo)
    Private serverFilesStatus As List(Of DependencyInfo)
    Private currentDirectory As String
    Private currentDependenciesPath As String
    ''' <summary>
    ''' The server manifest is downloaded here first and is only parsed, never kept, so each start
    ''' compares against a fresh copy.
    ''' </summary>
    Private tempDependenciesPath As String = Path.Combine(Path.GetTempPath, "t3cpDependencies.xml")
    Private rootPath As String = "http://t3cp-updates.example/update/"
    ''' <summary>
    ''' One client serves both the asynchronous manifest download and the later synchronous file
    ''' downloads.
    ''' </summary>
    Private myWebClient As WebClient = New WebClient
    ''' <summary>
    ''' Only "de" selects the German texts throughout the form; any other language code gets
    ''' English.
    ''' </summary>
    Private spras As String = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToLower

    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try

            ' GetDirectoryName of the roaming AppData folder yields its parent, so
            ' "...\AppData\Roaming" becomes "...\AppData\Local\T3CP", the default used when the
            ' registry holds no location.
            currentDirectory = Path.Combine(Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)), "Local\T3CP")
            If Not IsNothing(Registry.CurrentUser.OpenSubKey("Software\TELMEDOR\T3CP")) Then
                ' "0" is the sentinel returned when the Location value is absent; the default is
                ' then written back so later starts read the same folder.
                Dim locat As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\TELMEDOR\T3CP", "Location", "0").ToString
                If locat = "0" Then
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\TELMEDOR\T3CP", "Location", currentDirectory)
                Else
                    currentDirectory = locat
                End If
            Else
                Registry.CurrentUser.CreateSubKey("Software\TELMEDOR\T3CP\")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\TELMEDOR\T3CP", "Location", currentDirectory)
            End If
        Catch ex As Exception
        End Try


        ' A missing folder means nothing is installed yet, so the main button is relabelled as an
        ' install action; if the folder cannot be created, End terminates the process after the
        ' message.
        If Not System.IO.Directory.Exists(currentDirectory) Then
            Try
                System.IO.Directory.CreateDirectory(currentDirectory)
                If spras = "de" Then
                    Me.Button1.Text = "Installieren"
                Else
                    Me.Button1.Text = "Install"
                End If
            Catch ex As Exception

                If spras = "de" Then
                    MsgBox("Bitte als Administratr starten! (" & ex.Message & ")")
                Else
                    MsgBox("please run as adminsitrator! (" & ex.Message & ")")
                End If
                End
            End Try
        End If

        lblVersion.Text = "V: " & Application.ProductVersion
        lblPath.Text = currentDirectory
        If spras = "de" Then
            Label1.Text = "T3CP Starter: Prüfe vorhandene Updates"
            chkDesktop.Text = "Verknüpfung auf Desktop anlegen"
            chkStartMenu.Text = "Verknüpfung im Startmenü anlegen"
            btnFolder.Text = "Verzeichnis"
        Else
            Label1.Text = "T3CP Starter: Checking for updates"
            chkDesktop.Text = "Add Application shortcut to desktop"
            chkStartMenu.Text = "Add Application shortcut to start menu"
            btnFolder.Text = "Folder"
        End If
        ' The local manifest lives inside the install folder, so it has to be rebuilt whenever
        ' currentDirectory changes, as btnFolder_Click also does.
        currentDependenciesPath = Path.Combine(currentDirectory, "t3cpDependencies.xml")
        ' Network work waits for the first timer tick, which only fires once the message loop runs
        ' after this handler has returned.
        Timer1.Start()
    End Sub

    Private Sub OnDownloadDependenciesFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' Rethrowing the download error sends failures into the same message-and-exit path as
            ' a corrupt manifest.
            If e.Error IsNot Nothing Then Throw e.Error
            serverFilesStatus = ReadDependenciesFromFile(tempDependenciesPath)
            Dim canUpdate As Boolean = False
            For Each d In serverFilesStatus
                If d.FileName = "t3cp.exe" Then
                    If spras = "de" Then
                        Me.lblt3cpVersion.Text = "Neue Version: " & d.Version
                    Else
                        Me.lblt3cpVersion.Text = "New Version: " & d.Version
                    End If
                End If
                ' Contains relies on how DependencyInfo defines equality; any server entry without
                ' an equal local entry is enough to offer an update.
                If currentFilesStatus.Contains(d) Then
                Else
                    canUpdate = True
                End If
            Next
            If canUpdate Then
                ProgressBar1.Visible = True
                chkDesktop.Visible = True
                chkStartMenu.Visible = True
                Button1.Visible = True
            Else
                ' With nothing to update, the installed executable is started directly and this
                ' form closes without showing the install controls.
                RunApp()
            End If
        Catch ex As Exception
            If spras = "de" Then
                MsgBox("Fehler beim Laden von T3CP: ! (" & tempDependenciesPath & ") " & ex.Message)
            Else
                MsgBox("Error when loading T3CP: ! (" & tempDependenciesPath & ") " & ex.Message)
            End If
            End
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty list when the file does not exist, so a first install compares the server
    ''' manifest against nothing and offers every entry.
    ''' </summary>
    Private Function ReadDependenciesFromFile(ByVal dependenciesPath As String) As List(Of DependencyInfo)
        Dim result As New List(Of DependencyInfo)
        If System.IO.File.Exists(dependenciesPath) Then
            Dim reader As New System.IO.StreamReader(dependenciesPath)

            Dim ser As New System.Xml.Serialization.XmlSerializer(result.GetType)
            Dim settings As New System.Xml.XmlReaderSettings
            ' The reader rejects documents containing a DTD and, with no resolver, fetches no
            ' external resources while parsing.
            settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            settings.XmlResolver = Nothing
            Dim xmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(reader, settings)
            Dim temp = DirectCast(ser.Deserialize(xmlReader), List(Of DependencyInfo))
            reader.Close()
            If temp IsNot Nothing And temp.Count > 0 Then
                result.AddRange(temp)
            End If
        End If

        Return result
    End Function

    Private Sub WriteDependenciesToFile(ByVal dependenciesPath As String, ByVal list As List(Of DependencyInfo))
        If list IsNot Nothing Then
            Dim writer As New System.IO.StreamWriter(dependenciesPath)
            Dim ser As New System.Xml.Serialization.XmlSerializer(list.GetType)
            ser.Serialize(writer, list)
            writer.Close()
        End If
    End Sub

    ''' <summary>
    ''' Replaces every entry with the same FileName by s, so the list keeps one record per file
    ''' carrying the server's data.
    ''' </summary>
    Private Sub UpdateVersion(ByVal currentFilesStatus As List(Of DependencyInfo), ByVal s As DependencyInfo)
        ' Iterating a copy is required because removing from the list being enumerated by For Each
        ' would throw.
        Dim temp As List(Of DependencyInfo) = New List(Of DependencyInfo)(currentFilesStatus)
        For Each t In temp
            If t.FileName = s.FileName Then
                currentFilesStatus.Remove(t)
            End If
        Next
        currentFilesStatus.Add(s)
    End Sub

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes the tick run once, so the completion handler is attached to the
        ' shared client only once.
        Timer1.Stop()
        Try
            currentFilesStatus = ReadDependenciesFromFile(currentDependenciesPath)
            Dim actualServerDependenciesPath As String = rootPath & "dependencies.xml"
            AddHandler myWebClient.DownloadFileCompleted, AddressOf OnDownloadDependenciesFileCompleted
            myWebClient.DownloadFileAsync(New Uri(actualServerDependenciesPath), tempDependenciesPath)
        Catch ex As Exception
            If spras = "de" Then
                MsgBox("Fehler beim Laden von T3CP: ! " & ex.Message)
            Else
                MsgBox("Error when loading T3CP: ! " & ex.Message)
            End If
            End
        End Try
    End Sub

#Region "Shortcut support"
    ''' <summary>
    ''' Both shortcut helpers write a link named T3CP.lnk, overwriting any existing link of that
    ''' name in the target folder.
    ''' </summary>
    Private Sub appShortcutToDesktop(ByVal app As String)
        Dim DesktopFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Dim linkFile = Path.Combine(DesktopFolder, "T3CP.lnk")
        createShortcut(app, linkFile)
    End Sub

    Private Sub appShortcutToStartMenu(ByVal app As String)
        Dim startMenuFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
        Dim linkFile = Path.Combine(startMenuFolder, "T3CP.lnk")
        createShortcut(app, linkFile)
    End Sub

    Private Sub createShortcut(ByVal app As String, ByVal shortcutPath As String)
        Dim link As IShellLink = DirectCast(New ShellLink(), IShellLink)

        ' setup shortcut information
        link.SetDescription("T3CP")
        ' Only description and target are set; working directory, arguments and icon keep the
        ' shell defaults.
        link.SetPath(app)


        ' save it
        DirectCast(link, System.Runtime.InteropServices.ComTypes.IPersistFile).Save(shortcutPath, False)
    End Sub

    ''' <summary>
    ''' ComImport with this CLSID makes New ShellLink create the shell's link object through COM
    ''' rather than a managed class.
    ''' </summary>
    <ComImport(), _
        Guid("00021401-0000-0000-C000-000000000046")> _
    Class ShellLink
    End Class


    ''' <summary>
    ''' The methods must stay in exactly this order because COM calls them by vtable slot, not by
    ''' name; reordering or removing one would call the wrong native method.
    ''' </summary>
    <ComImport(), _
     Guid("000214F9-0000-0000-C000-000000000046"), _
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Friend Interface IShellLink

        Sub GetPath(<Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal pszFile As StringBuilder, _
                    ByVal cchMaxPath As Integer, ByRef pfd As IntPtr, ByVal fFlags As Integer)

        Sub GetIDList(ByRef ppidl As IntPtr)

        Sub SetIDList(ByVal pidl As IntPtr)

        Sub GetDescription(<Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As StringBuilder, _
                           ByVal cchMaxName As Integer)

        Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String)

        Sub GetWorkingDirectory(<Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal pszDir As StringBuilder, _
                                ByVal cchMaxPath As Integer)

        Sub SetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszDir As String)

        Sub GetArguments(<Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal pszArgs As StringBuilder, _
                         ByVal cchMaxPath As Integer)

        Sub SetArguments(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszArgs As String)

        Sub GetHotkey(ByRef pwHotkey As Short)

        Sub SetHotkey(ByVal wHotkey As Short)

        Sub GetShowCmd(ByRef piShowCmd As Integer)

        Sub SetShowCmd(ByVal iShowCmd As Integer)

        Sub GetIconLocation(<Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal pszIconPath As StringBuilder, _
                            ByVal cchIconPath As Integer, ByRef piIcon As Integer)

        Sub SetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszIconPath As String, ByVal iIcon As Integer)

        Sub SetRelativePath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszPathRel As String, ByVal dwReserved As Integer)

        Sub Resolve(ByVal hwnd As IntPtr, ByVal fFlags As Integer)

        Sub SetPath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFile As String)

    End Interface
#End Region

    ''' <summary>
    ''' Starts whatever is installed without updating, then End stops the process.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        RunApp()
        End
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Try
            ' Disabling the controls stops a second click while the loop below blocks the UI
            ' thread with synchronous downloads.
            chkDesktop.Enabled = False
            chkStartMenu.Enabled = False
            Button1.Enabled = False
            Button2.Enabled = False

            ' The division yields a Double that is rounded to Integer: with 3 entries 100 / 3 =
            ' 33.33 becomes 33, the bar reaches 99 after the loop and is set to 100 afterwards.
            Dim percentStep As Integer = 100 / serverFilesStatus.Count
            ' Files in use by a running instance could not be overwritten, so the update is
            ' abandoned and the application exits.
            If ProcessAlreadyRunning("t3cp") Then
                Application.Exit()
                Return
            End If
            For Each s In serverFilesStatus
                Me.Label2.Refresh()
                Me.Label2.Text = "Updating " & s.FileName
                ' The second Refresh paints the new text immediately, since the blocking download
                ' keeps the message loop from repainting.
                Me.Label2.Refresh()
                If currentFilesStatus.Contains(s) Then

                Else
                    ' The server copy is fetched by AliasName but saved under FileName, resolved
                    ' through GetTargetPath so it cannot land outside the install folder.
                    myWebClient.DownloadFile(New Uri(rootPath & s.AliasName), GetTargetPath(s.FileName))
                    UpdateVersion(currentFilesStatus, s)
                End If
                ProgressBar1.Value = Math.Min(Me.ProgressBar1.Value + percentStep, 100)
            Next

            ' The manifest is written only after every download succeeds; if one fails, the saved
            ' list still lacks the finished entries and the next start offers them again.
            WriteDependenciesToFile(currentDependenciesPath, currentFilesStatus)
            ProgressBar1.Value = 100
            Dim argList As String() = Environment.GetCommandLineArgs()
            Dim Args As String = String.Empty
            ' Index 0 is this program's own path; each further argument is wrapped in quotes and
            ' followed by a space, so a and b become "a" "b" with a trailing space.
            For i As Integer = 1 To argList.Length - 1
                Args = Args & """" & argList(i) & """ "
            Next
            Dim t3cpPath = Path.Combine(currentDirectory, "t3cp.exe")

            ' shortcuts
            If (chkDesktop.Checked = True) Then
                appShortcutToDesktop(t3cpPath)
            End If
            If (chkStartMenu.Checked = True) Then
                appShortcutToStartMenu(t3cpPath)
            End If
            Process.Start(t3cpPath, Args)

            Me.Close()
        Catch ex As Exception
            Dim innerE As String
            If ex.InnerException IsNot Nothing Then
                innerE = ex.InnerException.Message
            Else
                innerE = "."
            End If
            If spras = "de" Then
                MsgBox("Fehler beim Laden von T3CP! " & ex.Message & " " & innerE)
            Else
                MsgBox("Error downloadig application T3CP! " & ex.Message & " " & innerE)
            End If

            End
        End Try
    End Sub

    ''' <summary>
    ''' Throws when the combined path escapes the install folder, for example a name of "..\x.dll"
    ''' normalises to a path beside the folder and fails the prefix test.
    ''' </summary>
    Private Function GetTargetPath(ByVal fileName As String) As String
        Dim baseDir As String = Path.GetFullPath(currentDirectory)
        ' The trailing separator keeps a sibling folder such as "T3CP2" from passing the
        ' StartsWith check against "T3CP".
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString) Then
            baseDir &= Path.DirectorySeparatorChar
        End If
        Dim target As String = Path.GetFullPath(Path.Combine(baseDir, fileName))
        If Not target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Invalid file name: " & fileName)
        End If
        Return target
    End Function

    Private Sub RunApp()
        Dim t3cpPath = Path.Combine(currentDirectory, "t3cp.exe")
        ' Without an installed executable nothing is started, but the form still closes.
        If File.Exists(t3cpPath) Then
            Dim argList As String() = Environment.GetCommandLineArgs()
            Dim Args As String = String.Empty
            For i As Integer = 1 To argList.Length - 1
                Args = Args & """" & argList(i) & """ "
            Next
            Process.Start(t3cpPath, Args)
        End If
        Me.Close()
    End Sub

    Private Function ProcessAlreadyRunning(ByVal pName As String) As Boolean
        Dim result As Boolean

        ' GetProcessesByName matches the name without the .exe extension; only the first match's
        ' session and ID are reported.
        Dim pColl As Process() = System.Diagnostics.Process.GetProcessesByName(pName)
        If pColl IsNot Nothing AndAlso pColl.Length > 0 Then
            If spras = "de" Then
                MessageBox.Show("T3CP wird noch ausgeführt, siehe Session:" & pColl(0).SessionId & "/" & pColl(0).Id & "  Bitte schliessen Sie T3CP und probieren Sie es noch einmal.", "T3CP starter", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                MessageBox.Show("T3CP is already running, Session:" & pColl(0).SessionId & "/" & pColl(0).Id & "  Please exit T3CP and retry.", "T3CP starter", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If


            result = True
        Else
            result = False
        End If

        Return result

    End Function

    ''' <summary>
    ''' Choosing a folder rereads the local manifest from there and stores the folder in the
    ''' registry so Form1_Load uses it on later starts.
    ''' </summary>
    Private Sub btnFolder_Click(sender As System.Object, e As System.EventArgs) Handles btnFolder.Click
        Dim fbd As New FolderBrowserDialog
        If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            currentDirectory = fbd.SelectedPath
            If Not System.IO.Directory.Exists(currentDirectory) Then
                System.IO.Directory.CreateDirectory(currentDirectory)
            End If
            lblPath.Text = currentDirectory
            currentDependenciesPath = Path.Combine(currentDirectory, "t3cpDependencies.xml")
            currentFilesStatus = ReadDependenciesFromFile(currentDependenciesPath)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\TELMEDOR\T3CP", "Location", currentDirectory)
        End If

    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' F12 reveals the normally hidden install path and version labels.
        If e.KeyCode = Keys.F12 Then
            lblPath.Visible = True
            lblVersion.Visible = True
        End If
    End Sub
End Class
