''' <summary>
''' The updater window's commands (issue 5), clicked as a user clicks them, against the stand-in
''' server's updates. Each test puts the shared state back as it found it.
''' </summary>
<Collection("Program")>
Public Class UpdaterCommandTests

    ''' <summary>
    ''' Restore deletes this subkey of the current user's hive, so that an install done by one test
    ''' does not carry over into the next.
    ''' </summary>
    Private Const ToolKey As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\QuaroRioDemoTool"

    ''' <summary>
    ''' Every test drives the one updater window that the shared fixture opened. Changes made here
    ''' outlast the test, which is why each test ends with Restore in a Finally block.
    ''' </summary>
    Private Shared ReadOnly Property Updater As QuaroRio.FormUpdater
        Get
            Return StandInServer.Updater
        End Get
    End Property

    Private Shared ReadOnly Property ViewerDll As String = Path.Combine(StandInServer.InstalledFolder, "Viewer", "Viewer.dll")

    <Fact>
    Public Sub SelectAndUnselectCountInTheStatusBarAndSurviveARefresh()
        Try
            ' The body runs on the UI thread that owns the form's controls, and the test thread
            ' blocks until it ends or times out.
            Ui.Run(Async Function()
                       Await Updater.ShowPage()
                       ' Display mode 2 lists the Viewer, Data and Tool updates. The Viewer starts
                       ' checked, so it alone makes up the counts and the total size.
                       Await ShowDisplay(2)
                       Dim viewer = Item("Demo Viewer"), tool = Item("Demo Tool")
                       Assert.True(viewer.Checked)
                       AssertCounts("1 selected", "1 to download", viewer.SubItems(4).Text)

                       ' PerformClick runs the Click handlers synchronously, so the next
                       ' assertions already see the new state without any waiting.
                       Updater.UnselectAllMenuItem.PerformClick()
                       Assert.False(Updater.lvwUpdates.Items.Cast(Of ListViewItem).Any(Function(i) i.Checked))
                       AssertCounts("0 selected", "0 to download", "0 MB")
                       Assert.False(Updater.ButtonInstall.Enabled)

                       ' Select and Unselect act on the highlighted rows, not on the checked ones,
                       ' so SelectOnly highlights exactly one row first.
                       SelectOnly(tool)
                       Updater.SelectMenuItem.PerformClick()
                       Assert.True(tool.Checked)
                       AssertCounts("1 selected", "1 to download", tool.SubItems(4).Text)

                       ' The user's choices win over the auto-selection of the out-of-date Viewer.
                       Updater.RefreshToolStripMenuItem.PerformClick()
                       ' The refresh reloads the list asynchronously, so the rows are looked up
                       ' again by name after it, not through the old item variables.
                       Await WaitForPage()
                       Assert.True(Item("Demo Tool").Checked)
                       Assert.False(Item("Demo Viewer").Checked)
                       ' The program's selection must match the check boxes, not just the list's
                       ' look.
                       Assert.Equal(New String() {"Demo Tool"}, QuaroRio.My.ProcessManager.SelectedUpdates.Select(Function(u) u.UpdateName))

                       Updater.SelectAllMenuItem.PerformClick()
                       ' None of the three is downloaded yet, so every checked update also counts
                       ' as one to download.
                       AssertCounts("3 selected", "3 to download", Nothing)
                       SelectOnly(Item("Demo Data"))
                       Updater.UnselectMenuItem.PerformClick()
                       Assert.False(Item("Demo Data").Checked)
                       AssertCounts("2 selected", "2 to download", Nothing)
                       Assert.True(Updater.ButtonInstall.Enabled)
                   End Function)
        Finally
            ' Restore runs in its own Ui.Run, so a failed assertion inside the first one still
            ' leaves files, registry, choices and display as the next test expects.
            Ui.Run(AddressOf Restore)
        End Try
    End Sub

    ''' <summary>
    ''' An update listed twice (two packages of one catalogue) is one selection: unchecking either
    ''' copy unselects it.
    ''' </summary>
    <Fact>
    Public Sub UncheckingAnUpdateListedTwiceUnselectsIt()
        ' The link is a program-wide setting, so its value is kept here for the Finally block to
        ' put back.
        Dim link = QuaroRio.My.Settings.PackageListDownloadLink
        ' Builds a second package list next to the served one. The Setups package is duplicated
        ' under another name, so the Tool it holds appears in two packages, and the original list
        ' stays unchanged.
        Dim list = XDocument.Load(Path.Combine(StandInServer.ServedFolder, "PackageList.pkl"))
        Dim setups = list.Root.Elements("Package").Single(Function(p) p.Element("Name").Value = "Setups")
        ' The XElement copy constructor copies the whole subtree, so renaming the copy leaves the
        ' original Setups element as it was.
        Dim again As New XElement(setups)
        again.Element("Name").Value = "Setups again"
        setups.AddAfterSelf(again)
        list.Save(Path.Combine(StandInServer.ServedFolder, "twice.pkl"))
        Try
            QuaroRio.My.Settings.PackageListDownloadLink = StandInServer.BaseUri & "/twice.pkl"
            Ui.Run(Async Function()
                       ' The link is set before these calls, so the mode switch and the ShowPage
                       ' after it both read the list with the duplicated package.
                       Await ShowDisplay(2)
                       Await Updater.ShowPage()
                       Dim tools = Updater.lvwUpdates.Items.Cast(Of ListViewItem).Where(Function(i) i.Text = "Demo Tool").ToList()
                       ' There is one row per package, both with the same name.
                       Assert.Equal(2, tools.Count)
                       For Each tool In tools
                           SelectOnly(tool)
                           Updater.SelectMenuItem.PerformClick()
                       Next
                       ' Selecting both copies still leaves exactly one "Demo Tool" entry in the
                       ' selection.
                       Assert.Single(QuaroRio.My.ProcessManager.SelectedUpdates, Function(u) u.UpdateName = "Demo Tool")
                       ' After the loop only the second copy is highlighted, so the unselect acts
                       ' on that copy alone, yet the shared update still leaves the selection.
                       Updater.UnselectMenuItem.PerformClick()
                       Assert.DoesNotContain(QuaroRio.My.ProcessManager.SelectedUpdates, Function(u) u.UpdateName = "Demo Tool")
                   End Function)
        Finally
            QuaroRio.My.Settings.PackageListDownloadLink = link
            Ui.Run(AddressOf Restore)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadPutsTheSelectedFilesInTheirFolderWithProgress()
        Try
            Ui.Run(Async Function()
                       Await Updater.ShowPage()
                       ' The row's Tag is the update object. Its recorded sizes are the expected
                       ' lengths of the two downloaded files.
                       Dim viewer As Braretix.SmartInstall.Shared.Updates.SingleFileUpdate = Item("Demo Viewer").Tag
                       ' This is the folder the download writes into. Restore deletes it
                       ' afterwards.
                       Dim folder = Await QuaroRio.My.ProcessManager.GetWorkingDir("Demo Viewer")
                       Assert.True(Updater.DownloadToolStripMenuItem.Enabled)

                       ' The click only starts the download. The progress panel and the Cancel
                       ' button show at once, and Install is disabled while it runs.
                       Updater.DownloadToolStripMenuItem.PerformClick()
                       Assert.True(Panel("progressOperation").Visible)
                       Assert.True(Panel("buttonCancel").Visible)
                       Assert.False(Updater.ButtonInstall.Enabled)
                       ' The progress panel hiding is the signal that the download ended.
                       Await Ui.WaitUntil(Function() Not Panel("progressOperation").Visible)

                       Assert.Equal(viewer.UpdateSize, New FileInfo(Path.Combine(folder, "Viewer.dll")).Length)
                       Assert.Equal(viewer.ReadMeFileSize, New FileInfo(Path.Combine(folder, "readme.txt")).Length)
                       ' A value above zero shows that progress was reported during the transfer.
                       Assert.True(Panel("progressOperation").ProgressBarInfo.Value > 0)
                       Assert.False(Panel("buttonCancel").Visible)
                       ' The Viewer stays selected, but now that its files are present nothing is
                       ' left to download.
                       AssertCounts("1 selected", "0 to download", "0 MB")
                       Assert.False(Updater.DownloadToolStripMenuItem.Enabled)
                       Assert.True(Updater.ButtonInstall.Enabled)
                   End Function)
        Finally
            Ui.Run(AddressOf Restore)
        End Try
    End Sub

    <Fact>
    Public Sub CancelStopsADownload()
        ' This is 67,108,864 bytes. At 16,384 bytes per chunk that is 4,096 chunks, and with a 20
        ' ms sleep after each the full send takes over 80 seconds, far longer than the wait before
        ' the cancel.
        Const size As Integer = 64 * 1024 * 1024
        Using server As New SlowServer(size)
            Try
                Ui.Run(Async Function()
                           Await Updater.ShowPage()
                           Dim viewer As Braretix.SmartInstall.Shared.Updates.SingleFileUpdate = Item("Demo Viewer").Tag
                           ' The in-memory update is pointed at the slow server, and its size is
                           ' set to match, so the client asks for the whole 64 MiB from there.
                           viewer.DownloadLocation = server.Uri & "Viewer.dll"
                           viewer.UpdateSize = size
                           Dim file = Path.Combine(Await QuaroRio.My.ProcessManager.GetWorkingDir("Demo Viewer"), "Viewer.dll")

                           Updater.DownloadToolStripMenuItem.PerformClick()
                           ' Waiting for the first chunk makes sure the cancel hits an open
                           ' transfer rather than one not yet started.
                           Await Ui.WaitUntil(Function() server.BytesSent > 0)
                           ClickPanel("buttonCancel")
                           Await Ui.WaitUntil(Function() Not Panel("progressOperation").Visible)

                           ' The client dropped the connection: the server stops short of the size.
                           Assert.True(Await Task.WhenAny(server.Serving, Task.Delay(10000)) Is server.Serving)
                           Assert.True(server.BytesSent < size)
                           ' A partial file may be left behind; only a file of the full size would
                           ' mean the cancel failed.
                           Assert.False(IO.File.Exists(file) AndAlso New FileInfo(file).Length = size)
                           Assert.False(Panel("buttonCancel").Visible)
                           ' The cancelled update still counts as one to download.
                           Assert.Equal("1 to download", Panel("filesDownload").Text)
                       End Function)
            Finally
                Ui.Run(AddressOf Restore)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A Generic (versioned file) update and a Setup update in one batch, behind the accepted EULA.
    ''' </summary>
    <Fact>
    Public Sub InstallBehindTheEulaPutsTheUpdatesInPlace()
        Try
            Ui.Run(Async Function()
                       Await Updater.ShowPage()
                       Await ShowDisplay(2)
                       ' The auto-checked Viewer plus the Tool selected here make a batch of two.
                       SelectOnly(Item("Demo Tool"))
                       Updater.SelectMenuItem.PerformClick()
                       Dim progress As New List(Of String)
                       ' At the start of each update the handler records the progress panel's
                       ' text. The delegate has the event's handler type, so AddHandler accepts
                       ' it.
                       Dim onStarted As QuaroRio.ProcessManager.InstallOneUpdateStartedEventHandler =
                           Sub(s, e) progress.Add(Updater.StatusBarMain.Items("progressOperation").Text)
                       AddHandler QuaroRio.My.ProcessManager.InstallOneUpdateStarted, onStarted
                       Try
                           ' The wait starts before the click because the click shows the EULA
                           ' modally and does not return until the dialog closes. The pending task
                           ' runs inside the dialog's message loop.
                           Dim eula = AnswerEula(True)
                           Updater.ButtonInstall.PerformClick()
                           Assert.True(Await eula)
                           ' Item gives Nothing while the list is being rebuilt, and the ?.
                           ' operator then makes that part of the condition false instead of
                           ' throwing.
                           Await Ui.WaitUntil(Function() Item("Demo Viewer")?.SubItems(1).Text = "Up to date" AndAlso Item("Demo Tool")?.SubItems(1).Text = "Up to date")
                       Finally
                           ' The handler is removed in Finally so that a failed wait does not
                           ' leave it attached to the shared process manager for later tests.
                           RemoveHandler QuaroRio.My.ProcessManager.InstallOneUpdateStarted, onStarted
                       End Try

                       ' Each update's start shows its place in the batch of two.
                       Assert.Equal(New String() {"1 of 2", "2 of 2"}, progress)
                       Assert.Equal("1.1.0.0", FileVersionInfo.GetVersionInfo(ViewerDll).FileVersion)
                       Assert.False(Panel("progressOperation").Visible)
                       Assert.False(Panel("buttonCancelInstall").Visible)
                   End Function)
        Finally
            Ui.Run(AddressOf Restore)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is downloaded or installed when the EULA is rejected or can't be downloaded.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub InstallIsRefusedWithoutAnAcceptedEula(eulaMissing As Boolean)
        Try
            Ui.Run(Async Function()
                       Await Updater.ShowPage()
                       ' When the EULA is missing, its link points at a file the server does not
                       ' have.
                       If eulaMissing Then QuaroRio.My.Settings.EulaDownloadLink = StandInServer.BaseUri & "/missing-eula.rtf"
                       ' The message count is taken beforehand, so only messages logged during
                       ' this test are compared.
                       Dim logged = Braretix.Win.Runtime.HistoryMessageLogger.Messages.Count
                       ' When the EULA download fails no form appears, and the 5-second wait in
                       ' AnswerEula ends with False.
                       Dim eula = AnswerEula(False)
                       Updater.ButtonInstall.PerformClick()
                       ' A form shows and is rejected when the EULA exists, and none shows when it
                       ' is missing.
                       Assert.Equal(Not eulaMissing, Await eula)
                       ' Only the missing EULA adds a log message; a rejection adds none.
                       Assert.Equal(eulaMissing, Braretix.Win.Runtime.HistoryMessageLogger.Messages.Count > logged)

                       Assert.False(Panel("progressOperation").Visible)
                       ' Not even the working folder exists, which shows the download never
                       ' started.
                       Assert.False(Directory.Exists(Await QuaroRio.My.ProcessManager.GetWorkingDir("Demo Viewer")))
                       Assert.Equal("1.0.0.0", FileVersionInfo.GetVersionInfo(ViewerDll).FileVersion)
                       AssertCounts("1 selected", "1 to download", Item("Demo Viewer").SubItems(4).Text)
                   End Function)
        Finally
            ' The EULA link is reset unconditionally. In the False case it was never changed, so
            ' this is harmless there.
            QuaroRio.My.Settings.EulaDownloadLink = StandInServer.BaseUri & "/eula.rtf"
            Ui.Run(AddressOf Restore)
        End Try
    End Sub

    ''' <summary>
    ''' Demo Data installs first (by name); a folder where its file goes makes the copy fail.
    ''' </summary>
    <Fact>
    Public Sub AFailingInstallStopsTheBatchAndLogs()
        ' The installed data file's bytes are kept so that Finally can write them back.
        Dim dataFile = Path.Combine(StandInServer.InstalledFolder, "Data", "Data_2.0.0.txt")
        Dim data = File.ReadAllBytes(dataFile)
        Try
            Ui.Run(Async Function()
                       Await Updater.ShowPage()
                       Await ShowDisplay(2)
                       ' A directory now stands at the file's path, so copying the new data file
                       ' over it fails.
                       File.Delete(dataFile)
                       Directory.CreateDirectory(dataFile)
                       ' All three updates go into the batch.
                       Updater.SelectAllMenuItem.PerformClick()
                       Dim logged = Braretix.Win.Runtime.HistoryMessageLogger.Messages.Count

                       Dim eula = AnswerEula(True)
                       Updater.ButtonInstall.PerformClick()
                       Assert.True(Await eula)
                       ' The batch has ended once the install Cancel button is hidden and the
                       ' status text is empty.
                       Await Ui.WaitUntil(Function() Not Panel("buttonCancelInstall").Visible AndAlso Panel("status").Text = "")

                       ' Skip(logged) looks only at messages from this run. The failure message
                       ' names the update in quotes.
                       Assert.Contains(Braretix.Win.Runtime.HistoryMessageLogger.Messages.Skip(logged), Function(m) m.Contains("""Demo Data"""))
                       Assert.Equal("1.0.0.0", FileVersionInfo.GetVersionInfo(ViewerDll).FileVersion)
                       Assert.Equal("Not installed", Item("Demo Tool").SubItems(1).Text)
                   End Function)
        Finally
            ' The directory may not exist if the test failed before creating it. WriteAllBytes
            ' then simply rewrites the still-present file.
            If Directory.Exists(dataFile) Then Directory.Delete(dataFile)
            File.WriteAllBytes(dataFile, data)
            Ui.Run(AddressOf Restore)
        End Try
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Panels are looked up by key. An unknown key is not handled here.
    ''' </summary>
    Private Shared Function Panel(key As String) As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel
        Return Updater.StatusBarMain.Panels(key)
    End Function

    ''' <summary>
    ''' Clicks a Button panel of the status bar as the user does.
    ''' </summary>
    Private Shared Sub ClickPanel(key As String)
        Updater.StatusBarMain.Items(key).PerformClick()
    End Sub

    Private Shared Function Item(name As String) As ListViewItem
        ' Gives Nothing when no row has the name, for example while the list is being rebuilt.
        Return Updater.lvwUpdates.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.Text = name)
    End Function

    Private Shared Sub SelectOnly(item As ListViewItem)
        For Each other As ListViewItem In Updater.lvwUpdates.Items
            ' Also clears the highlight on every other row, so the menu commands act on this row
            ' alone.
            other.Selected = other Is item
        Next
    End Sub

    ''' <summary>
    ''' Checks the status bar's counts; a size of Nothing is not checked.
    ''' </summary>
    Private Shared Sub AssertCounts(selected As String, toDownload As String, size As String)
        Assert.Equal(selected, Panel("filesSelected").Text)
        Assert.Equal(toDownload, Panel("filesDownload").Text)
        If size IsNot Nothing Then Assert.Equal(size, Panel("totalDownloadSize").Text)
    End Sub

    ''' <summary>
    ''' Picks a display mode as the user does and waits for the list.
    ''' </summary>
    Private Shared Async Function ShowDisplay(index As Integer) As Task
        ' Assigning the index that is already selected changes nothing, so there would be no
        ' reload to wait for.
        If Updater.cboTypeOfDisplay.SelectedIndex = index Then Return
        Updater.cboTypeOfDisplay.SelectedIndex = index
        Await WaitForPage()
    End Function

    Private Shared Async Function WaitForPage() As Task
        ' The status panel is empty once loading has ended. Ui.WaitUntil polls every 50 ms for up
        ' to 60 seconds.
        Await Ui.WaitUntil(Function() Updater.StatusBarMain.Panels("status").Text = "")
    End Function

    ''' <summary>
    ''' Started before the click that shows the EULA: waits (in the dialog's loop) for the EULA
    ''' form, then accepts or rejects it. Gives False when no EULA form showed.
    ''' </summary>
    Private Shared Async Function AnswerEula(accept As Boolean) As Task(Of Boolean)
        Dim eula As QuaroRio.EulaForm = Nothing
        Try
            ' The condition stores the form it finds in eula as it polls. The 5-second limit keeps
            ' the no-EULA case short.
            Await Ui.WaitUntil(Function()
                                   eula = Application.OpenForms.OfType(Of QuaroRio.EulaForm).FirstOrDefault(Function(f) f.Visible)
                                   Return eula IsNot Nothing
                               End Function, 5)
        Catch ex As TimeoutException
            ' The timeout is turned into False, so callers can assert that no EULA form appeared.
            Return False
        End Try
        ' Non-empty text shows the EULA was downloaded and loaded into the form.
        Assert.NotEmpty(eula.rtbEulaContent.Text)
        If accept Then eula.btnAccept.PerformClick() Else eula.btnCancel.PerformClick()
        Return True
    End Function

    ''' <summary>
    ''' Puts back the installed files, removes the downloads and the Setup's key, forgets the user's
    ''' choices, and shows the first display mode and tab afresh.
    ''' </summary>
    Private Shared Async Function Restore() As Task
        File.Copy(Path.Combine(StandInServer.RepositoryRoot, "stubs", "server", "Viewer", "bin", "1.0.0.0", "Viewer.dll"), ViewerDll, True)
        For Each name In {"Demo Viewer", "Demo Data", "Demo Tool"}
            ' Each update's download folder is deleted with its contents when it exists.
            Dim folder = Await QuaroRio.My.ProcessManager.GetWorkingDir(name)
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        ' The False argument means a key that is already absent raises no exception.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(ToolKey, False)
        ' The form's private dictionary of user choices is reached through reflection and cleared,
        ' so the next load applies auto-selection again, with the Viewer checked.
        CType(GetType(QuaroRio.FormUpdater).GetField("m_UserSelections", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Updater), IDictionary).Clear()
        Updater.tabPlugins.SelectedIndex = 0
        ' ShowDisplay returns early when mode 0 is already shown, so the ShowPage after it ensures
        ' a fresh load in every case.
        Await ShowDisplay(0)
        Await Updater.ShowPage()
    End Function

    ''' <summary>
    ''' Serves one file of the given size slowly on 127.0.0.1, so that a download can be cancelled
    ''' midway, and counts the bytes it sent.
    ''' </summary>
    Private NotInheritable Class SlowServer
        Implements IDisposable

        Private ReadOnly m_Listener As New System.Net.HttpListener()
        ''' <summary>
        ''' The serving task writes this count and the test thread reads it, always through
        ''' Interlocked.
        ''' </summary>
        Private m_BytesSent As Long

        Public Sub New(size As Integer)
            ' Binding to port 0 lets the system pick a free loopback port. The probe is stopped so
            ' that the HttpListener can claim that port.
            Dim probe As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
            probe.Start()
            Me.Uri = $"http://127.0.0.1:{CType(probe.LocalEndpoint, System.Net.IPEndPoint).Port}/"
            probe.Stop()
            m_Listener.Prefixes.Add(Me.Uri)
            m_Listener.Start()
            ' GetContext is called once, so the server answers a single request only.
            Me.Serving = Task.Run(Sub()
                         Try
                             Dim context = m_Listener.GetContext()
                             ' The full length is announced up front, so the client expects all of
                             ' it.
                             context.Response.ContentLength64 = size
                             ' Each chunk is 16,384 zero bytes.
                             Dim chunk(16383) As Byte
                             Do While Interlocked.Read(m_BytesSent) < size
                                 context.Response.OutputStream.Write(chunk, 0, chunk.Length)
                                 Interlocked.Add(m_BytesSent, chunk.Length)
                                 ' The sleep throttles the send to at most one chunk every 20 ms.
                                 Thread.Sleep(20)
                             Loop
                             context.Response.Close()
                         Catch ex As Exception
                             ' The client went away (the cancel) or the listener was closed.
                         End Try
                     End Sub)
        End Sub

        Public ReadOnly Property Uri As String

        ''' <summary>
        ''' Ends when the file is sent or the client went away.
        ''' </summary>
        Public ReadOnly Property Serving As Task

        Public ReadOnly Property BytesSent As Long
            Get
                Return Interlocked.Read(m_BytesSent)
            End Get
        End Property

        ''' <summary>
        ''' Closing the listener makes a blocked GetContext or write throw, which the catch absorbs,
        ''' and that ends Serving.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Listener.Close()
        End Sub

    End Class

#End Region

End Class
