''' <summary>
''' Issue 4: the program starts, checks the stand-in server and lists its updates in the updater
''' window (display modes, tabs, status bar, badge, maintenance).
''' </summary>
<Collection("Program")>
Public Class UpdaterWindowTests

    ''' <summary>
    ''' This is the same shared window that the command tests use.
    ''' </summary>
    Private Shared ReadOnly Property Updater As QuaroRio.FormUpdater
        Get
            Return StandInServer.Updater
        End Get
    End Property

    ''' <summary>
    ''' Each listed item as "name|status|local|latest|size|readme|colour|checked".
    ''' </summary>
    Private Shared Function Rows() As String()
        ' Joins the texts of all sub-items with "|" and appends the status column's colour name
        ' and the check state. This gives one comparable string per row.
        Return Updater.lvwUpdates.Items.Cast(Of ListViewItem).Select(
            Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text)) &
                        $"|{i.SubItems(1).ForeColor.Name}|{i.Checked}").ToArray()
    End Function

    Private Shared Function Names() As String()
        Return Updater.lvwUpdates.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    Private Shared Function StatusBar() As String
        Dim panels = Updater.StatusBarMain.Panels
        ' The counts and total size are joined with "|", as the tests expect them.
        Return $"{panels("filesSelected").Text}|{panels("filesDownload").Text}|{panels("totalDownloadSize").Text}"
    End Function

    ''' <summary>
    ''' Picks a display mode as the user does, and waits for the list it shows.
    ''' </summary>
    Private Shared Async Function ShowMode(index As Integer) As Task
        ' Selecting the current index raises no change, so the page is reloaded directly instead.
        If Updater.cboTypeOfDisplay.SelectedIndex = index Then
            Await Updater.ShowPage()
        Else
            Updater.cboTypeOfDisplay.SelectedIndex = index
            Await Ui.WaitUntil(Function() Updater.StatusBarMain.Panels("status").Text = "")
        End If
    End Function

    Private Shared Function Length(file As String) As Long
        ' Gives the length of a served file, from which the tests compute the expected sizes.
        Return New FileInfo(Path.Combine(StandInServer.ServedFolder, file)).Length
    End Function

    ''' <summary>
    ''' The red icons carry a red dot in a corner; the plain ones are transparent.
    ''' </summary>
    Private Shared Function RedDot(anIcon As Drawing.Icon) As Boolean
        Using picture = anIcon.ToBitmap()
            ' Walks every pixel by flat index, with x = i Mod width and y = i \ width. On a
            ' 16-pixel-wide icon, i = 17 is (1, 1). A pixel matches only if it is exactly opaque
            ' red.
            Return Enumerable.Range(0, picture.Width * picture.Height).Any(
                Function(i) picture.GetPixel(i Mod picture.Width, i \ picture.Width).ToArgb() = Drawing.Color.Red.ToArgb())
        End Using
    End Function

    <Fact>
    Public Sub StartShowsTheUpdaterWithTheServersUpdates()
        Ui.Run(Async Function()
                   Assert.True(Updater.Visible)
                   Assert.Same(StandInServer.Launcher, Updater.Owner)
                   Assert.Equal(QuaroRio.My.MyExtension.ApplicationName, Updater.Controls.Find("LabelTitle", True).Single().Text)
                   Assert.Equal({"Demo Viewer"}, Names())
                   Assert.True(Updater.lvwUpdates.Items(0).Checked)
               End Function)
    End Sub

    <Fact>
    Public Sub DisplayModesListTheirUpdatesWithStatusVersionsAndSize()
        ' The two files' bytes are summed and divided by 1024, then shown with one decimal and a
        ' group separator. For example, 1,536 bytes gives "1.5 kB".
        Dim viewerSize = String.Format("{0:#,0.0} kB", (Length("files/Viewer.dll") + Length("readme.txt")) / 1024)
        Dim viewer = $"Demo Viewer|Need update|1.0.0.0|1.1.0.0|{viewerSize}|View readme|Red|True"
        ' The Data row shows its size in plain bytes with "B", and its readme column is empty.
        Dim data = $"Demo Data|Up to date|2.0.0|2.0.0|{Length("files/Data_2.0.0.txt")} B||Green|False"
        ' The Tool row has no local version because it is not installed.
        Dim tool = String.Format("Demo Tool|Not installed||2.0.0.0|{0:#,0.0} kB||Black|False", Length("files/Installer.exe") / 1024)
        Try
            Ui.Run(Async Function()
                       Await ShowMode(0)
                       ' Mode 0 lists only the Viewer, mode 1 adds the installed Data, and mode 2
                       ' adds the not-installed Tool.
                       Assert.Equal({viewer}, Rows())
                       Assert.Equal($"1 selected|1 to download|{viewerSize}", StatusBar())
                       Await ShowMode(1)
                       Assert.Equal({viewer, data}, Rows())
                       Await ShowMode(2)
                       Assert.Equal({viewer, data, tool}, Rows())
                   End Function)
        Finally
            ' Mode 0 is put back for the other tests.
            Ui.Run(Function() ShowMode(0))
        End Try
    End Sub

    <Fact>
    Public Sub EachTabListsItsOwnPackage()
        Dim tabs = Updater.tabPlugins
        ' The private Selecting handler is found by name and signature, so the test can raise it
        ' with chosen arguments.
        Dim selecting = GetType(QuaroRio.FormUpdater).GetMethod("tabPlugins_Selecting", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance,
                                                                 Nothing, {GetType(Object), GetType(TabControlCancelEventArgs)}, Nothing)
        Try
            Ui.Run(Async Function()
                       Await ShowMode(2)
                       Assert.Equal({"All", "Tools", "Setups"}, tabs.TabPages.Cast(Of TabPage).Select(Function(t) t.Text))
                       For Each target In {(1, {"Demo Viewer", "Demo Data"}), (2, {"Demo Tool"})}
                           ' Windows raises Selecting while the previous tab is still the selected one.
                           selecting.Invoke(Updater, {tabs, New TabControlCancelEventArgs(tabs.TabPages(target.Item1), target.Item1, False, TabControlAction.Selecting)})
                           ' The list already shows the target tab's package before the tab itself
                           ' is selected.
                           Assert.Equal(target.Item2, Names())
                           ' The selection itself follows, as Windows does once Selecting is not
                           ' cancelled.
                           tabs.SelectedIndex = target.Item1
                       Next
                       ' A refresh on a package's tab rebuilds the tabs and lists all on "All".
                       Await Updater.ShowPage()
                       Assert.Equal(3, tabs.TabPages.Count)
                       ' The list is moved back onto the "All" tab page.
                       Assert.Same(tabs.TabPages(0), Updater.lvwUpdates.Parent)
                       Assert.Equal({"Demo Viewer", "Demo Data", "Demo Tool"}, Names())
                   End Function)
        Finally
            Ui.Run(Function()
                       tabs.SelectedIndex = 0
                       Return ShowMode(0)
                   End Function)
        End Try
    End Sub

    <Fact>
    Public Sub UnselectedPackageIsLeftOutOfShowAllFilesOnly()
        Dim saved = QuaroRio.My.Settings.UnselectedPackages
        Try
            ' With Tools unselected, mode 0 still lists the Viewer from it, while mode 2 leaves
            ' out both Tools updates and lists only the Tool.
            QuaroRio.My.Settings.UnselectedPackages = "Tools"
            Ui.Run(Async Function()
                       Await ShowMode(0)
                       Assert.Equal({"Demo Viewer"}, Names())
                       Await ShowMode(2)
                       Assert.Equal({"Demo Tool"}, Names())
                   End Function)
        Finally
            QuaroRio.My.Settings.UnselectedPackages = saved
            Ui.Run(Function() ShowMode(0))
        End Try
    End Sub

    <Fact>
    Public Sub BadgeIsRedOnlyWhileAnInstalledUpdateIsOutdated()
        Dim installed = Path.Combine(StandInServer.InstalledFolder, "Viewer", "Viewer.dll")
        Dim viewerBuilds = Path.Combine(StandInServer.RepositoryRoot, "stubs", "server", "Viewer", "bin")
        Try
            Ui.Run(Async Function()
                       Await Updater.ShowPage()
                       ' While the installed Viewer is outdated, both the tray icon and the window
                       ' icon carry the red dot.
                       Assert.True(RedDot(StandInServer.Launcher.NotifyIcon1.Icon))
                       Assert.True(RedDot(Updater.Icon))
                       File.Copy(Path.Combine(viewerBuilds, "1.1.0.0", "Viewer.dll"), installed, True)
                       Await Updater.ShowPage()
                       Assert.Empty(Names())
                       Assert.False(RedDot(StandInServer.Launcher.NotifyIcon1.Icon))
                       Assert.False(RedDot(Updater.Icon))
                   End Function)
        Finally
            File.Copy(Path.Combine(viewerBuilds, "1.0.0.0", "Viewer.dll"), installed, True)
            Ui.Run(Function() Updater.ShowPage())
        End Try
    End Sub

    <Fact>
    Public Sub MaintenanceListListsNothingAndSaysWhy()
        Dim link = QuaroRio.My.Settings.PackageListDownloadLink
        ' The copy differs from the served list only in its maintenance attribute, changed from
        ' "False" to "True" by plain text replacement.
        File.WriteAllText(Path.Combine(StandInServer.ServedFolder, "maintenance.pkl"),
                          File.ReadAllText(Path.Combine(StandInServer.ServedFolder, "PackageList.pkl")).Replace("maintenance=""False""", "maintenance=""True"""))
        Try
            QuaroRio.My.Settings.PackageListDownloadLink = StandInServer.BaseUri & "/maintenance.pkl"
            Ui.Run(Async Function()
                       Await Updater.ShowPage()
                       Assert.Empty(Names())
                       ' The maintenance notice reaches the history log rather than the list.
                       Assert.Contains(Braretix.Win.Runtime.HistoryMessageLogger.Messages,
                                       Function(m) m.Contains("Unable to process update while the client application is in maintenance mode"))
                   End Function)
        Finally
            QuaroRio.My.Settings.PackageListDownloadLink = link
            Ui.Run(Function() Updater.ShowPage())
        End Try
    End Sub

    ''' <summary>
    ''' Started with startMinimized, the program keeps the updater window unmapped; a second start
    ''' hands over to the first, which shows it. Seen through the X server (xwininfo).
    ''' </summary>
    <Fact>
    Public Sub StartMinimizedShowsTheWindowOnlyOnASecondStart()
        ' A fresh folder serves as HOME and TMPDIR for both started programs, away from the test
        ' process's own.
        Dim home = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' Lists the root's child windows through xwininfo and keeps the lines naming "Launcher".
        ' Each line's leading window id becomes an "-id" argument.
        Dim launchers = Function() XWinInfo("-root -children").Split(ChrW(10)).Where(Function(l) l.Contains("""Launcher""")).Select(Function(l) "-id " & l.Trim().Split(" "c)(0)).ToArray()
        ' Windows that already exist are excluded, so only the started program's launcher is
        ' watched.
        Dim before = launchers()
        Dim first = StartProgram(home, "startMinimized")
        Dim second As Process = Nothing
        Try
            ' The first output line starts with a decimal number before "|", which is rewritten as
            ' a hex id for xwininfo.
            Dim window = "-id 0x" & CLng(first.StandardOutput.ReadLine().Split("|"c)(0)).ToString("x")
            ' Application.Run maps the launcher's window after its constructor, in the same pass of the
            ' message loop that maps an updater shown by that constructor.
            Ui.Run(Function() Ui.WaitUntil(Function() launchers().Except(before).Any(Function(l) XWinInfo(l).Contains("IsViewable"))))
            ' The launcher is already viewable at this point, yet the updater window stays
            ' unmapped.
            Assert.Contains("IsUnMapped", XWinInfo(window))
            second = StartProgram(home, "")
            ' The second start hands over and exits on its own within 60 seconds.
            Assert.True(second.WaitForExit(60000))
            Ui.Run(Function() Ui.WaitUntil(Function() XWinInfo(window).Contains("IsViewable")))
        Finally
            ' Leftover processes are killed, and the first is awaited, before the home folder is
            ' deleted.
            If Not first.HasExited Then first.Kill()
            If second IsNot Nothing AndAlso Not second.HasExited Then second.Kill()
            first.WaitForExit()
            Directory.Delete(home, True)
        End Try
    End Sub

    Private Shared Function StartProgram(home As String, arguments As String) As Process
        ' The program's assembly is run under mono, with its path quoted and the arguments after
        ' it.
        Dim start As New ProcessStartInfo("mono", $"""{GetType(QuaroRio.FormLauncher).Assembly.Location}"" {arguments}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("HOME") = home
        start.EnvironmentVariables("TMPDIR") = home
        Dim program = Process.Start(start)
        ' Standard error is drained asynchronously so the child does not block on a full pipe.
        ' Standard output is left for the test to read.
        program.BeginErrorReadLine()
        Return program
    End Function

    Private Shared Function XWinInfo(arguments As String) As String
        Using query = Process.Start(New ProcessStartInfo("xwininfo", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' ReadToEnd returns only once xwininfo closes its output.
            Return query.StandardOutput.ReadToEnd()
        End Using
    End Function

End Class
