''' <summary>
''' The tray's jobs (issue 6): the scheduled check and its notifications, the network rules, the
''' settings dialog with autostart, the settings migration and the clean-up at quit.
''' </summary>
<Collection("Program")>
Public Class TrayTests

    ''' <summary>
    ''' Instance, NonPublic and Public together let the reflection helpers reach the private
    ''' handlers, fields and methods of the program's forms and managers. Shared is not included, so
    ''' these lookups never find static members.
    ''' </summary>
    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
    ''' <summary>
    ''' The autostart test deletes the scheduler task with this name before and after it runs. A
    ''' task left over from an earlier run therefore can't make its first "Nothing" assertion fail.
    ''' </summary>
    Private Const TaskName As String = "Braretix Controls Software Center"

#Region "Helpers"

    ''' <summary>
    ''' Every test reads and writes this one shared settings instance. That is why each test saves
    ''' the values first and puts them back in its Finally block.
    ''' </summary>
    Private Shared ReadOnly Property Settings As QuaroRio.My.MySettings
        Get
            Return QuaroRio.My.Settings
        End Get
    End Property

    Private Shared ReadOnly Property Manager As QuaroRio.ProcessManager
        Get
            Return QuaroRio.My.ProcessManager
        End Get
    End Property

    ''' <summary>
    ''' The tests reuse this single dialog instance. Anything left on it, such as visibility or
    ''' checked boxes, carries into later tests unless a Finally block hides it or reloads it.
    ''' </summary>
    Private Shared ReadOnly Property SettingsForm As QuaroRio.FormSettings
        Get
            Return QuaroRio.My.MyExtension.FormSettings
        End Get
    End Property

    Private Shared Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        ' GetMethod finds the member by name with Flags and Invoke calls it on target. An unknown
        ' name gives Nothing and then a NullReferenceException, and an overloaded name makes
        ' GetMethod throw. For an Async method the result is its Task, which callers cast and
        ' await.
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    ''' <summary>
    ''' The program's record of today's check (a check sets it, and no second one runs that day).
    ''' </summary>
    Private Shared ReadOnly Property CheckedDays As HashSet(Of String)
        Get
            ' Reads the private field through reflection and returns the live set, so Clear and
            ' Add here change the program's own state. Its entries are day strings in the form
            ' DateTime.Now.ToShortDateString() gives, as ScheduledCheck_Skipped relies on.
            Return GetType(QuaroRio.ProcessManager).GetField("m_NotificationDailyCounter", Flags).GetValue(Manager)
        End Get
    End Property

    ''' <summary>
    ''' The text of the balloon the tray shows (Mono draws it as a form of its own), or Nothing.
    ''' </summary>
    Private Shared Function BalloonText() As String
        ' Only a visible form counts, so balloons hidden by CloseBalloons read as Nothing. The ?.
        ' operator turns "no such form" into Nothing instead of throwing.
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "BalloonWindow" AndAlso f.Visible)?.Text
    End Function

    ''' <summary>
    ''' Whether the icon has the red badge in its top right corner.
    ''' </summary>
    Private Shared Function IsRed(anIcon As Drawing.Icon) As Boolean
        ' Samples the pixel two in from the right edge and one down from the top. For a
        ' 16-pixel-wide icon that is (14, 1).
        Dim pixel = anIcon.ToBitmap().GetPixel(anIcon.Width - 2, 1)
        ' A reddish pixel such as (200, 40, 40) passes. White (255, 255, 255) fails on green, and
        ' blue is not checked.
        Return pixel.R > 128 AndAlso pixel.G < 128
    End Function

    ''' <summary>
    ''' Every setting's value, to put back after a test.
    ''' </summary>
    Private Shared Function SaveSettings() As Dictionary(Of String, Object)
        ' Takes the in-memory values, keyed by property name through the settings indexer. Nothing
        ' is read from or written to disk here.
        Return Settings.Properties.Cast(Of Configuration.SettingsProperty)().ToDictionary(Function(p) p.Name, Function(p) Settings(p.Name))
    End Function

    ''' <summary>
    ''' Writes each value back through the indexer without calling Save. Tests that saved during
    ''' their run therefore call Settings.Save again after this.
    ''' </summary>
    Private Shared Sub RestoreSettings(values As Dictionary(Of String, Object))
        For Each value In values
            Settings(value.Key) = value.Value
        Next
    End Sub

    ''' <summary>
    ''' Hides the updater window with its own close, clears today's check and the balloons, and sets
    ''' a network with internet access.
    ''' </summary>
    Private Shared Async Function PrepareScheduledCheck() As Task
        StandInServer.Updater.Close()
        ' Waiting until the window is hidden makes RestoreUpdater later take its ShowForm branch,
        ' which reloads the list from scratch.
        Await Ui.WaitUntil(Function() Not StandInServer.Updater.Visible)
        ' Emptying today's record lets the program run a check again on the same day.
        CheckedDays.Clear()
        ' Balloons left by an earlier case are hidden, so BalloonText only sees one raised by this
        ' case.
        CloseBalloons()
        ' An unrestricted profile with internet access makes the network permission checks pass,
        ' whatever the test machine's real connection is.
        SetNetwork(Windows.Networking.Connectivity.NetworkConnectivityLevel.InternetAccess, Windows.Networking.Connectivity.NetworkCostType.Unrestricted)
    End Function

    ''' <summary>
    ''' Runs a scheduled-check case on the UI thread after PrepareScheduledCheck, then puts the
    ''' settings and the updater window back.
    ''' </summary>
    Private Shared Sub RunScheduledCheck(work As Func(Of Task))
        ' The snapshot is taken before PrepareScheduledCheck and the case change anything, so
        ' every setting they touch goes back afterwards.
        Dim before = SaveSettings()
        Try
            ' Preparation always comes first, so each case starts with the window hidden, no day
            ' recorded, no balloons and a permitted network.
            Ui.Run(Async Function()
                       Await PrepareScheduledCheck()
                       Await work()
                   End Function)
        Finally
            ' This runs in Finally even when an assertion throws, so the next test in the
            ' "Program" collection finds the settings, the profile and the updater window as
            ' before.
            Ui.Run(Function() RestoreUpdater(before))
        End Try
    End Sub

    Private Shared Sub SetNetwork(level As Windows.Networking.Connectivity.NetworkConnectivityLevel, cost As Windows.Networking.Connectivity.NetworkCostType)
        ' Builds a profile with the given level and cost and hands it to WinApiGateway, where
        ' IsCheckingPermitted and IsDownloadPermitted read it.
        QuaroRio.WinApiGateway.SetCurrentConnectionProfile(New Windows.Networking.Connectivity.ConnectionProfile(level, cost))
    End Sub

    Private Shared Sub CloseBalloons()
        ' ToList collects the matching forms before any is hidden. A hidden balloon then no longer
        ' passes the Visible test in BalloonText.
        For Each balloon In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "BalloonWindow").ToList()
            balloon.Hide()
        Next
    End Sub

    ''' <summary>
    ''' Shows the updater window again as the program does, with the list as after a fresh start.
    ''' </summary>
    Private Shared Async Function RestoreUpdater(values As Dictionary(Of String, Object)) As Task
        ' Settings go back first, so the refresh below uses the restored values.
        ' UseHttpsConnectionOnly, for one, decides whether the server can be reached.
        RestoreSettings(values)
        CloseBalloons()
        ' Hands the gateway the machine's real internet profile again, undoing SetNetwork or a
        ' Nothing profile.
        QuaroRio.WinApiGateway.SetCurrentConnectionProfile(Windows.Networking.Connectivity.NetworkInformation.GetInternetConnectionProfile())
        ' A visible window only needs its page reloaded. A hidden one is shown again and then
        ' watched until its status panel clears.
        If StandInServer.Updater.Visible Then
            Await StandInServer.Updater.ShowPage()
        Else
            QuaroRio.My.MyExtension.ShowForm(StandInServer.Updater)
            ' An empty "status" panel is the sign, used here and in the package-group test, that
            ' loading has finished.
            Await Ui.WaitUntil(Function() StandInServer.Updater.StatusBarMain.Panels("status").Text = "")
        End If
    End Function

    ''' <summary>
    ''' Opens the settings dialog from the tray menu, with the settings as they are now.
    ''' </summary>
    Private Shared Async Function OpenSettings() As Task
        ' Clicking the tray menu item opens the dialog the way a user would.
        StandInServer.Launcher.ShowSettingsToolStripMenuItem.PerformClick()
        ' Waiting for the package list to fill makes sure the dialog's own loading is over before
        ' LoadSettings runs a second time.
        Await Ui.WaitUntil(Function() SettingsForm.Visible AndAlso SettingsForm.chklstPackages.Items.Count > 0)
        ' Calls the dialog's private LoadSettings and awaits it, so the controls show settings a
        ' test changed just before opening. The dialog test sets seven values and then opens the
        ' dialog this way.
        Await CType(CallPrivate(SettingsForm, "LoadSettings"), Task)
    End Function

    ''' <summary>
    ''' Answers the next message box with that caption from the UI thread's loop.
    ''' </summary>
    Private Shared Async Function AnswerMessageBox(caption As String, answer As DialogResult) As Task
        ' Callers start this before the click that opens the modal box and await it only after the
        ' click. The polling is what finds the box while it is up.
        Dim box As Form = Nothing
        Await Ui.WaitUntil(Function()
                               box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = caption AndAlso f.Visible)
                               Return box IsNot Nothing
                           End Function)
        ' Setting DialogResult on a form shown modally closes it and returns that result to the
        ' code that showed it.
        box.DialogResult = answer
    End Function

    Private Shared Function RunSchtasks(arguments As String) As Integer
        ' Output is redirected and not shown, and UseShellExecute must be False for redirection to
        ' work.
        Using schtasks = Process.Start(New ProcessStartInfo("schtasks.exe", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading the output to the end before WaitForExit keeps schtasks from blocking on a
            ' full output pipe.
            schtasks.StandardOutput.ReadToEnd()
            schtasks.WaitForExit()
            ' Callers ignore the exit code, so deleting a task that doesn't exist does not fail a
            ' test.
            Return schtasks.ExitCode
        End Using
    End Function

#End Region

#Region "Scheduled check"

    ''' <summary>
    ''' "Only show notification": a timer tick checks the server, shows the "new updates" balloon,
    ''' records the update as shown and turns the tray and window icons red.
    ''' </summary>
    <Fact>
    Public Sub TimerTick_OnlyNotify_ShowsBalloonAndBadge()
        RunScheduledCheck(Async Function()
                              ' Automatic together with AskBeforeInstall is the mode this case
                              ' exercises.
                              Settings.CheckUpdates = Braretix.SmartInstall.Shared.BraretixSetting.CheckUpdateMode.Automatic
                              Settings.AutomaticUpdateMode = Braretix.SmartInstall.Shared.BraretixSetting.AutomaticUpdateMode.AskBeforeInstall
                              ' This value matches no update, so the update counts as not yet
                              ' shown.
                              Settings.ShownNotifications = "stale"
                              ' The badge is cleared first, so the red-icon assertions prove that
                              ' this tick set it.
                              QuaroRio.My.MyExtension.SetBadgeOnIcon(False)

                              ' The handler is invoked directly with a Nothing sender and is not
                              ' awaited. The wait that follows polls until the balloon appears.
                              CallPrivate(StandInServer.Launcher, "TimerCheckUpdates_Tick", Nothing, EventArgs.Empty)
                              Await Ui.WaitUntil(Function() BalloonText() IsNot Nothing)

                              Assert.StartsWith("New updates are available for downloading and installation.", BalloonText())
                              Dim viewer = Manager.SelectedUpdates.Single()
                              Assert.Equal("Demo Viewer", viewer.UpdateName)
                              ' After the notification, ShownNotifications holds exactly the
                              ' single update's versioned hash; "stale" is replaced, not kept.
                              Assert.Equal(viewer.GetVersionedHash(), Settings.ShownNotifications)
                              ' Both the tray icon and the updater window's icon must carry the
                              ' badge.
                              Assert.True(IsRed(StandInServer.Launcher.NotifyIcon1.Icon))
                              Assert.True(IsRed(StandInServer.Updater.Icon))
                          End Function)
    End Sub

    ''' <summary>
    ''' "Download and show notification": the tick downloads the update in the background, then
    ''' tells that it is ready to be installed.
    ''' </summary>
    <Fact>
    Public Sub TimerTick_DownloadAndNotify_DownloadsThenShowsBalloon()
        ' This case does its own save and restore instead of using RunScheduledCheck, because its
        ' Finally block must also delete the download folder.
        Dim before = SaveSettings()
        ' Declared outside the lambda so the Finally block can see the folder found inside it.
        Dim folder As String = Nothing
        Try
            Ui.Run(Async Function()
                       Await PrepareScheduledCheck()
                       Settings.CheckUpdates = Braretix.SmartInstall.Shared.BraretixSetting.CheckUpdateMode.Automatic
                       Settings.AutomaticUpdateMode = Braretix.SmartInstall.Shared.BraretixSetting.AutomaticUpdateMode.DownloadAndNotify

                       CallPrivate(StandInServer.Launcher, "TimerCheckUpdates_Tick", Nothing, EventArgs.Empty)
                       Await Ui.WaitUntil(Function() BalloonText() IsNot Nothing)

                       Assert.StartsWith("New updates were downloaded and are ready to be installed.", BalloonText())
                       Dim viewer = Manager.SelectedUpdates.Single()
                       ' The folder is fetched before the file assertions, so cleanup still
                       ' happens if one of them fails.
                       folder = Await Manager.GetWorkingDir(viewer.UpdateName)
                       Assert.True(File.Exists(Path.Combine(folder, "Viewer.dll")))
                       Assert.True(Await Manager.IsUpdateDownloaded(viewer))
                   End Function)
        Finally
            Ui.Run(Async Function()
                       ' The download is removed recursively before the updater window is
                       ' restored.
                       If folder IsNot Nothing AndAlso Directory.Exists(folder) Then Directory.Delete(folder, True)
                       Await RestoreUpdater(before)
                   End Function)
        End Try
    End Sub

    ''' <summary>
    ''' With "Do not repeat notifications", an update already shown gives no second balloon;
    ''' without it, it does.
    ''' </summary>
    <Fact>
    Public Sub ScheduledCheck_DoNotRepeat_ShowsUpdateOnce()
        RunScheduledCheck(Async Function()
                              Settings.AutomaticUpdateMode = Braretix.SmartInstall.Shared.BraretixSetting.AutomaticUpdateMode.AskBeforeInstall
                              Settings.ShownNotifications = ""
                              Settings.DoNotRemindForDeferredUpdates = True
                              ' A first check with an empty ShownNotifications shows a balloon and
                              ' records the update as shown.
                              Await CType(CallPrivate(StandInServer.Launcher, "CheckUpdates"), Task)
                              Assert.NotNull(BalloonText())

                              ' True runs first, then False. With True the already shown update
                              ' gives no balloon; with False the same update gives one again.
                              For Each doNotRepeat In {True, False}
                                  Settings.DoNotRemindForDeferredUpdates = doNotRepeat
                                  ' Clearing the day record and the balloons each pass lets the
                                  ' check run again. Assert.Single then confirms the check did
                                  ' run, so a missing balloon means it was suppressed, not
                                  ' skipped.
                                  CheckedDays.Clear()
                                  CloseBalloons()
                                  Await CType(CallPrivate(StandInServer.Launcher, "CheckUpdates"), Task)
                                  Assert.Single(CheckedDays)
                                  Assert.Equal(Not doNotRepeat, BalloonText() IsNot Nothing)
                              Next
                          End Function)
    End Sub

    ''' <summary>
    ''' No check at all: on a tick in Manually mode, with no network, or when today's check is done.
    ''' </summary>
    <Fact>
    Public Sub ScheduledCheck_Skipped()
        RunScheduledCheck(Async Function()
                              ' With CheckUpdates set to Disabled, the tick records no day, so no
                              ' check took place.
                              Settings.CheckUpdates = Braretix.SmartInstall.Shared.BraretixSetting.CheckUpdateMode.Disabled
                              CallPrivate(StandInServer.Launcher, "TimerCheckUpdates_Tick", Nothing, EventArgs.Empty)
                              Assert.Empty(CheckedDays)

                              Settings.CheckUpdates = Braretix.SmartInstall.Shared.BraretixSetting.CheckUpdateMode.Automatic
                              Settings.AutomaticUpdateMode = Braretix.SmartInstall.Shared.BraretixSetting.AutomaticUpdateMode.AskBeforeInstall
                              ' A Nothing profile means no network, so the awaited check returns
                              ' without recording the day.
                              QuaroRio.WinApiGateway.SetCurrentConnectionProfile(Nothing)
                              Await CType(CallPrivate(StandInServer.Launcher, "CheckUpdates"), Task)
                              Assert.Empty(CheckedDays)

                              ' Adding today's key in the same format the check uses marks today
                              ' as done. Even with the network back, no balloon appears.
                              CheckedDays.Add(DateTime.Now.ToShortDateString())
                              SetNetwork(Windows.Networking.Connectivity.NetworkConnectivityLevel.InternetAccess, Windows.Networking.Connectivity.NetworkCostType.Unrestricted)
                              Await CType(CallPrivate(StandInServer.Launcher, "CheckUpdates"), Task)
                              Assert.Null(BalloonText())
                          End Function)
    End Sub

    ''' <summary>
    ''' Checking and downloading need a network, and on a metered one the matching setting.
    ''' </summary>
    <Fact>
    Public Sub Permissions_FollowNetworkAndMeteredSettings()
        ' No scheduled check runs in this test, so only the settings and the connection profile
        ' need restoring.
        Dim before = SaveSettings()
        Try
            Ui.Run(Async Function()
                       ' Without any profile both permissions are refused, even though both
                       ' metered settings allow them.
                       QuaroRio.WinApiGateway.SetCurrentConnectionProfile(Nothing)
                       Settings.CheckUpdatesOnMeteredWifi = True
                       Settings.DownloadUpdatesOnMeteredWifi = True
                       Assert.False(Await QuaroRio.WinApiGateway.IsCheckingPermitted())
                       Assert.False(Await QuaroRio.WinApiGateway.IsDownloadPermitted())
                       ' A profile with level None refuses checking even when the cost is
                       ' unrestricted.
                       SetNetwork(Windows.Networking.Connectivity.NetworkConnectivityLevel.None, Windows.Networking.Connectivity.NetworkCostType.Unrestricted)
                       Assert.False(Await QuaroRio.WinApiGateway.IsCheckingPermitted())

                       ' LocalAccess counts as a usable network here. Only the cost and the two
                       ' settings decide the result.
                       For Each cost In {Windows.Networking.Connectivity.NetworkCostType.Fixed, Windows.Networking.Connectivity.NetworkCostType.Variable, Windows.Networking.Connectivity.NetworkCostType.Unrestricted}
                           SetNetwork(Windows.Networking.Connectivity.NetworkConnectivityLevel.LocalAccess, cost)
                           ' Fixed and Variable count as metered and Unrestricted does not.
                           Dim metered = cost <> Windows.Networking.Connectivity.NetworkCostType.Unrestricted
                           For Each allowed In {True, False}
                               Settings.CheckUpdatesOnMeteredWifi = allowed
                               ' The two settings are always opposite, so each permission is shown
                               ' to follow its own setting. With Fixed and allowed True, checking
                               ' is permitted and downloading is not. With Unrestricted, both are
                               ' permitted in either pass.
                               Settings.DownloadUpdatesOnMeteredWifi = Not allowed
                               Assert.Equal(allowed OrElse Not metered, Await QuaroRio.WinApiGateway.IsCheckingPermitted())
                               Assert.Equal(Not allowed OrElse Not metered, Await QuaroRio.WinApiGateway.IsDownloadPermitted())
                           Next
                       Next
                   End Function)
        Finally
            Ui.Run(Async Function()
                       RestoreSettings(before)
                       QuaroRio.WinApiGateway.SetCurrentConnectionProfile(Windows.Networking.Connectivity.NetworkInformation.GetInternetConnectionProfile())
                   End Function)
        End Try
    End Sub

#End Region

#Region "Settings dialog"

    ''' <summary>
    ''' The dialog shows every setting; OK saves what was changed and the open updater window
    ''' refreshes.
    ''' </summary>
    <Fact>
    Public Sub SettingsDialog_ShowsAndSavesEverySetting()
        Dim before = SaveSettings()
        Try
            Ui.Run(Async Function()
                       ' The list is loaded first, because it is cleared later to detect the
                       ' refresh.
                       Await StandInServer.Updater.ShowPage()
                       ' Distinct known values are set before opening, so each control's starting
                       ' state can be checked. The mode properties take plain integers.
                       Settings.AutomaticUpdateMode = 0
                       Settings.CheckUpdates = 1
                       Settings.CheckUpdatesOnMeteredWifi = False
                       Settings.DownloadUpdatesOnMeteredWifi = True
                       Settings.UseHttpsConnectionOnly = True
                       Settings.DoNotRemindForDeferredUpdates = True
                       Settings.DeleteFilesAfterInstall = True
                       Await OpenSettings()
                       Dim form = SettingsForm
                       ' Each combo index equals the stored integer: mode 0 gives index 0 and
                       ' CheckUpdates 1 gives index 1.
                       Assert.Equal({0, 1}, {form.cboAutomaticUpdateMode.SelectedIndex, form.cboCheckUpdatesFrequency.SelectedIndex})
                       Assert.Equal({False, True, True, True, True},
                                    {form.chkCheckOnMetered.Checked, form.chkDownloadOnMetered.Checked, form.chkUseHttpsConnectionOnly.Checked,
                                     form.chkDoNotRemindForUpdates.Checked, form.chkDeleteFilesAfterInstall.Checked})
                       Assert.Equal({"Tools", "Setups"}, form.chklstPackages.Items.Cast(Of Object).Select(Function(p) p.ToString()))

                       ' https off too, or the refresh can't reach the stand-in server.
                       form.cboAutomaticUpdateMode.SelectedIndex = 1
                       ' Every control is set to the opposite of its setting, so the saving of
                       ' each one shows.
                       form.cboCheckUpdatesFrequency.SelectedIndex = 0
                       form.chkCheckOnMetered.Checked = True
                       form.chkDownloadOnMetered.Checked = False
                       form.chkUseHttpsConnectionOnly.Checked = False
                       form.chkDoNotRemindForUpdates.Checked = False
                       form.chkDeleteFilesAfterInstall.Checked = False
                       ' Emptying the list means the count check below only passes once OK has
                       ' refreshed the updater.
                       StandInServer.Updater.lvwUpdates.Items.Clear()
                       form.btnOK.PerformClick()
                       Await Ui.WaitUntil(Function() Not form.Visible AndAlso StandInServer.Updater.lvwUpdates.Items.Count > 0)

                       Assert.Equal({1, 0}, {Settings.AutomaticUpdateMode, Settings.CheckUpdates})
                       Assert.Equal({True, False, False, False, False},
                                    {Settings.CheckUpdatesOnMeteredWifi, Settings.DownloadUpdatesOnMeteredWifi, Settings.UseHttpsConnectionOnly,
                                     Settings.DoNotRemindForDeferredUpdates, Settings.DeleteFilesAfterInstall})
                       ' Reload reads the saved file again, so values that survive it prove OK
                       ' saved them and did not only set them in memory.
                       Settings.Reload()
                       Assert.Equal(1, Settings.AutomaticUpdateMode)
                       Assert.True(Settings.CheckUpdatesOnMeteredWifi)
                   End Function)
        Finally
            Ui.Run(Async Function()
                       RestoreSettings(before)
                       ' The restored values are saved too, so the file doesn't keep the values
                       ' from this test.
                       Settings.Save()
                       Await StandInServer.Updater.ShowPage()
                   End Function)
        End Try
    End Sub

    ''' <summary>
    ''' Cancel with a change asks first: "No" keeps the dialog and the change, "Yes" drops the change.
    ''' </summary>
    <Fact>
    Public Sub SettingsDialog_CancelWithChangesAsksFirst()
        Dim before = SaveSettings()
        Try
            Ui.Run(Async Function()
                       Await OpenSettings()
                       Dim form = SettingsForm
                       ' Flipping one box against its stored value creates the pending change that
                       ' makes Cancel ask.
                       Dim saved = Settings.DeleteFilesAfterInstall
                       form.chkDeleteFilesAfterInstall.Checked = Not saved

                       ' Not awaited yet: the box only appears during the click below.
                       Dim answer = AnswerMessageBox("Canceling the changes", DialogResult.No)
                       form.btnCancel.PerformClick()
                       Await answer
                       ' "No" keeps the dialog open with the change still in place.
                       Assert.True(form.Visible)
                       Assert.Equal(Not saved, form.chkDeleteFilesAfterInstall.Checked)

                       answer = AnswerMessageBox("Canceling the changes", DialogResult.Yes)
                       form.btnCancel.PerformClick()
                       Await answer
                       ' "Yes" closes the dialog, puts the box back to the stored value and leaves
                       ' the setting unchanged.
                       Await Ui.WaitUntil(Function() Not form.Visible)
                       Assert.Equal(saved, form.chkDeleteFilesAfterInstall.Checked)
                       Assert.Equal(saved, Settings.DeleteFilesAfterInstall)
                   End Function)
        Finally
            Ui.Run(Async Function()
                       ' Hides the shared dialog in case an assertion failed while it was open.
                       If SettingsForm.Visible Then SettingsForm.Hide()
                       RestoreSettings(before)
                   End Function)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog opens where it was last closed, unless that place is off every screen.
    ''' </summary>
    <Fact>
    Public Sub SettingsDialog_OpensAtItsSavedPlaceOnlyOnAScreen()
        Dim before = SaveSettings()
        Try
            Ui.Run(Async Function()
                       ' One point is expected on a screen and one off every screen. The assertion
                       ' compares against IsOnScreen, so it follows the machine's actual layout
                       ' either way.
                       For Each saved In {New Drawing.Point(40, 50), New Drawing.Point(5000, 5000)}
                           Settings.FormLocationSettings = saved
                           ' A fresh instance, disposed each pass, is used instead of the shared
                           ' dialog so that it is placed anew.
                           Using form As New QuaroRio.FormSettings()
                               form.Show()
                               Await Ui.WaitUntil(Function() form.chklstPackages.Items.Count > 0)
                               ' The form sits exactly at the saved point only when that point is
                               ' on a screen. At (5000, 5000), if that is off every screen, the
                               ' form goes elsewhere, and the next line requires that place to be
                               ' on a screen.
                               Assert.Equal(QuaroRio.ApplicationHelper.IsOnScreen(saved), form.Location = saved)
                               Assert.True(QuaroRio.ApplicationHelper.IsOnScreen(form))
                           End Using
                       Next
                   End Function)
        Finally
            Ui.Run(Async Function()
                       RestoreSettings(before)
                   End Function)
        End Try
    End Sub

    ''' <summary>
    ''' An application group unchecked on its tab is stored, stays unchecked on the next opening,
    ''' and is left out of "Show all files" only.
    ''' </summary>
    <Fact>
    Public Sub SettingsDialog_UncheckedGroupLeftOutOfShowAllFiles()
        Dim before = SaveSettings()
        Dim updater = StandInServer.Updater
        Try
            Ui.Run(Async Function()
                       Await OpenSettings()
                       Dim form = SettingsForm
                       ' Item 0 is Tools, unchecked, and item 1 is Setups, checked, in the order
                       ' the dialog test found.
                       form.chklstPackages.SetItemChecked(0, False)
                       form.chklstPackages.SetItemChecked(1, True)
                       form.btnOK.PerformClick()
                       Await Ui.WaitUntil(Function() Not form.Visible)
                       ' The one unchecked group is stored by its name.
                       Assert.Equal("Tools", Settings.UnselectedPackages)
                       Await OpenSettings()
                       Assert.Equal({CheckState.Unchecked, CheckState.Checked}, {form.chklstPackages.GetItemCheckState(0), form.chklstPackages.GetItemCheckState(1)})
                       form.Hide()

                       ' Index 2 runs first, then 0. After each change the status panel must clear
                       ' before the page is reloaded and UpdateManagers is read.
                       For Each display In {2, 0}
                           updater.cboTypeOfDisplay.SelectedIndex = display
                           Await Ui.WaitUntil(Function() updater.StatusBarMain.Panels("status").Text = "")
                           Await updater.ShowPage()
                           ' At index 2 Tools is missing and Setups is present. At index 0 Tools
                           ' is back, so the unchecked group is dropped in that one display only.
                           Assert.Equal(display = 0, Manager.UpdateManagers.Keys.Any(Function(p) p.Name = "Tools"))
                           If display = 2 Then Assert.Contains(Manager.UpdateManagers.Keys, Function(p) p.Name = "Setups")
                       Next
                   End Function)
        Finally
            Ui.Run(Async Function()
                       RestoreSettings(before)
                       Settings.Save()
                       ' Display 0 is selected again and the settings are saved, so
                       ' UnselectedPackages is empty for later tests.
                       updater.cboTypeOfDisplay.SelectedIndex = 0
                       Await updater.ShowPage()
                   End Function)
        End Try
    End Sub

    ''' <summary>
    ''' Autostart through the Task Scheduler: no task reads as Nothing; OK with the box checked and no
    ''' task creates it from the template shipped with the program, and a scheduler that can't be
    ''' started (as when the elevation is declined) is logged instead; it is then disabled and enabled.
    ''' </summary>
    <Fact>
    Public Sub Autostart_CreatedDisabledAndEnabledThroughTheScheduler()
        Dim before = SaveSettings()
        ' The current directory and PATH are process-wide and this test changes both, so they are
        ' kept for the Finally block.
        Dim folder = Environment.CurrentDirectory
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        Try
            Ui.Run(Async Function()
                       ' Removes any leftover task so the read below starts from "no task".
                       RunSchtasks($"/Delete /TN ""{TaskName}"" /F")
                       ' Nothing, not False, is how the gateway reports a task that doesn't exist.
                       Assert.Null(Await QuaroRio.WinApiGateway.IsAutostartTaskEnabledInTheScheduler())

                       ' The current directory is pointed at the folder of the program's assembly,
                       ' where the program's template lies.
                       Environment.CurrentDirectory = Path.GetDirectoryName(GetType(QuaroRio.FormLauncher).Assembly.Location)
                       Dim form = SettingsForm
                       ' With PATH narrowed to these two folders, starting the scheduler fails on
                       ' the first OK. The program must log that and not throw.
                       Environment.SetEnvironmentVariable("PATH", "/usr/bin:/bin")
                       Await OpenSettings()
                       ' Counting the messages first means only messages logged after this point
                       ' are searched.
                       Dim logged = Braretix.Win.Runtime.HistoryMessageLogger.Messages.Count
                       form.chkAutoStartup.Checked = True
                       form.btnOK.PerformClick()
                       Await Ui.WaitUntil(Function() Not form.Visible)
                       Assert.Contains(Braretix.Win.Runtime.HistoryMessageLogger.Messages.Skip(logged), Function(m) m.Contains("Unable create a scheduled task"))
                       ' PATH is put back before the second attempt, so that one can succeed.
                       Environment.SetEnvironmentVariable("PATH", searchPath)

                       Await OpenSettings()
                       ' After the failed attempt, the box opens unchecked again.
                       Assert.False(form.chkAutoStartup.Checked)
                       form.chkAutoStartup.Checked = True
                       form.btnOK.PerformClick()
                       Await Ui.WaitUntil(Function() Not form.Visible)
                       Assert.True(Settings.IsAutoStartup)
                       Assert.True(Await QuaroRio.WinApiGateway.IsAutostartTaskEnabledInTheScheduler())

                       ' The task is switched off and then on through the gateway directly, and
                       ' each state is read back from the scheduler.
                       Await QuaroRio.WinApiGateway.ManageTaskInTaskScheduler(False)
                       Assert.False(Await QuaroRio.WinApiGateway.IsAutostartTaskEnabledInTheScheduler())
                       Await QuaroRio.WinApiGateway.ManageTaskInTaskScheduler(True)
                       Assert.True(Await QuaroRio.WinApiGateway.IsAutostartTaskEnabledInTheScheduler())
                   End Function)
        Finally
            Ui.Run(Async Function()
                       Environment.CurrentDirectory = folder
                       Environment.SetEnvironmentVariable("PATH", searchPath)
                       ' The task is removed so other runs and machines start without it.
                       RunSchtasks($"/Delete /TN ""{TaskName}"" /F")
                       RestoreSettings(before)
                       Settings.Save()
                   End Function)
        End Try
    End Sub

#End Region

#Region "Migration and quit"

    ''' <summary>
    ''' At the first start of a new version the previous settings carry over, the update mode goes
    ''' back to "Only show notification" unless the reset was recorded for 3.3 or later, the package
    ''' list link goes back to its default, and no upgrade is required any more.
    ''' </summary>
    <Theory>
    <InlineData("", 1)>
    <InlineData("3.2", 1)>
    <InlineData("3.3", 0)>
    Public Sub UpgradeSettings_FromPreviousVersion(resetAppliedFor As String, expectedMode As Integer)
        ' Each case writes an old-version file, with mode 0 and the given reset version, and runs
        ' the upgrade. "" and "3.2" make the mode go to 1, while "3.3" keeps 0.
        Dim before = SaveSettings()
        Dim files = SettingsFiles()
        ' Records whether the current version's file existed and its text, so Finally can restore
        ' or remove it.
        Dim current = File.Exists(files.Item2)
        Dim currentText = If(current, File.ReadAllText(files.Item2), Nothing)
        Try
            Ui.Run(Async Function()
                       Directory.CreateDirectory(Path.GetDirectoryName(files.Item1))
                       ' The XML literal embeds resetAppliedFor. Its link must not carry over and
                       ' its DeleteFilesAfterInstall must.
                       Dim old = <settings>
                                     <setting name="AutomaticUpdateMode">0</setting>
                                     <setting name="AutomaticUpdateModeResetAppliedForVersion"><%= resetAppliedFor %></setting>
                                     <setting name="DeleteFilesAfterInstall">True</setting>
                                     <setting name="PackageListDownloadLink">http://127.0.0.1:1/old.pkl</setting>
                                     <setting name="UpgradeRequired">True</setting>
                                 </settings>
                       old.Save(files.Item1)
                       ' Setting UpgradeRequired makes the program's private method run the
                       ' upgrade.
                       Settings.UpgradeRequired = True
                       CallPrivate(StandInServer.Launcher, "UpgradeSettingsIfRequired")
                       ' Reload reads from disk, so the assertions check what the upgrade saved.
                       Settings.Reload()

                       Assert.True(Settings.DeleteFilesAfterInstall)
                       Assert.Equal(expectedMode, Settings.AutomaticUpdateMode)
                       ' The expected link is the property's default value, taken from the
                       ' settings metadata.
                       Assert.Equal(CStr(Settings.Properties("PackageListDownloadLink").DefaultValue), Settings.PackageListDownloadLink)
                       Assert.False(Settings.UpgradeRequired)
                   End Function)
        Finally
            Ui.Run(Async Function()
                       ' The old version's folder is removed in full.
                       Directory.Delete(Path.GetDirectoryName(files.Item1), True)
                       ' The current file is either written back with its old text or deleted if
                       ' it didn't exist before.
                       If current Then File.WriteAllText(files.Item2, currentText) Else File.Delete(files.Item2)
                       RestoreSettings(before)
                   End Function)
        End Try
    End Sub

    ''' <summary>
    ''' A settings file that can't be read is logged at the start, and the program goes on with the
    ''' defaults.
    ''' </summary>
    <Fact>
    Public Sub UpgradeSettings_UnreadableFileIsLogged()
        Dim before = SaveSettings()
        Dim file = SettingsFiles().Item2
        Dim currentText = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Try
            Ui.Run(Async Function()
                       Directory.CreateDirectory(Path.GetDirectoryName(file))
                       ' Truncated XML that can't be parsed.
                       IO.File.WriteAllText(file, "<settings><setting")
                       ' Reloading against the broken file comes before the upgrade runs.
                       Settings.Reload()
                       CallPrivate(StandInServer.Launcher, "UpgradeSettingsIfRequired")
                       Assert.Contains(Braretix.Win.Runtime.HistoryMessageLogger.Messages, Function(m) m.Contains("Unable to read application settings"))
                       ' 1 is what the mode reads after the failed read.
                       Assert.Equal(1, Settings.AutomaticUpdateMode)
                   End Function)
        Finally
            Ui.Run(Async Function()
                       ' The file is fixed first and then reloaded, so the in-memory settings come
                       ' from a readable file before the values go back.
                       If currentText Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, currentText)
                       Settings.Reload()
                       RestoreSettings(before)
                   End Function)
        End Try
    End Sub

    ''' <summary>
    ''' The settings files of version 3.2.0.0 and of the running version, where the settings
    ''' provider keeps them.
    ''' </summary>
    Private Shared Function SettingsFiles() As Tuple(Of String, String)
        ' The folder under LocalApplicationData that holds one subfolder per program version.
        Dim product = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Braretix", "QuaroRio")
        Return Tuple.Create(Path.Combine(product, "3.2.0.0", "user.config"),
                            Path.Combine(product, GetType(QuaroRio.FormLauncher).Assembly.GetName().Version.ToString(), "user.config"))
    End Function

    ''' <summary>
    ''' At quit the program's shutdown deletes the catalogues it downloaded.
    ''' </summary>
    <Fact>
    Public Sub Quit_DeletesDownloadedCatalogues()
        Try
            Ui.Run(Async Function()
                       ' Showing the page downloads the catalogues that this test expects to find.
                       Await StandInServer.Updater.ShowPage()
                       ' The file names are collected before shutdown, so their absence can be
                       ' checked afterwards.
                       Dim catalogues = Manager.Packages.Packages.Select(Function(p) p.FileName).ToList()
                       Assert.Equal(2, catalogues.Count)
                       Assert.All(catalogues, Sub(f) Assert.True(File.Exists(f), f))
                       ' One of the two files must have the "dc1_" prefix.
                       Assert.Contains(catalogues, Function(f) Path.GetFileName(f).StartsWith("dc1_"))

                       ' The shutdown handler is invoked directly, so the program isn't really
                       ' quit.
                       CallPrivate(QuaroRio.My.MyProject.Application, "MyApplication_Shutdown", Nothing, EventArgs.Empty)
                       Assert.All(catalogues, Sub(f) Assert.False(File.Exists(f), f))
                   End Function)
        Finally
            Ui.Run(Async Function()
                       ' Reloading the page downloads the catalogues again for later tests.
                       Await StandInServer.Updater.ShowPage()
                   End Function)
        End Try
    End Sub

#End Region

End Class
