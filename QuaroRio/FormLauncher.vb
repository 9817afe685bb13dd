' Runs as a hidden tray launcher that migrates settings at startup, owns the notify icon and
' periodically asks a server for updates. The constructor upgrades settings, wires network,
' session-switch and quit events, then opens the updater form unless the "startMinimized" argument
' is present. Both the five-minute timer and session unlocks call CheckUpdates, which skips work
' while locked, while the updater is visible, once the server was checked today, or when checking
' is not permitted. Its results drive balloon notifications, and ShowNotification records shown
' update hashes in ShownNotifications so deferred updates can be suppressed later.
Imports Braretix.SmartInstall.Shared
Imports Braretix.Shared.Runtime
Imports RALNEZO.SmartInstall.Shared
Imports QuaroRio.My
Imports Microsoft.Win32

Public Class FormLauncher

    Private Const SCHEDULED_TIMER_INTERVAL As Integer = 300000
    ''' <summary>
    ''' Compared with AutomaticUpdateModeResetAppliedForVersion; once "3.3" is stored,
    ''' ShouldApplyAutomaticUpdateModeReset returns False because 3.3 &lt; 3.3 is false, so the
    ''' reset happens at most once for this version.
    ''' </summary>
    Private Const AutomaticUpdateModeResetMigrationVersion As String = "3.3"
    Private ReadOnly FirstDayOfWeek As DayOfWeek = Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.FirstDayOfWeek

    Private WithEvents TimerCheckUpdates As New Timer
    ''' <summary>
    ''' Set by the session-switch handler; CheckUpdates returns early while it is True.
    ''' </summary>
    Public Property IsPcLocked As Boolean = False

    Public Sub New()
        ' SystemDefault lets the operating system pick the TLS version for later web requests.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault
        ' Runs before InitializeComponent and before Load reads Settings, so every later read sees
        ' migrated values.
        UpgradeSettingsIfRequired()

        Me.SetForms()

        ErrorManager.RegisterLogger(GetType(Braretix.Shared.Runtime.EventLogLogger))
        ErrorManager.RegisterLogger(GetType(Braretix.Win.Runtime.HistoryMessageLogger))

        AddHandler Windows.Networking.Connectivity.NetworkInformation.NetworkStatusChanged, AddressOf NetworkInformation_NetworkStatusChanged

        ' Routes the updater form's Quit item to this form's quit handler, so quitting there
        ' closes the launcher itself.
        AddHandler FormUpdater.QuitToolStripMenuItem.Click, AddressOf FormUpdater_QuitToolStripMenuItem_Click

        'Lock (windows + L)
        'SmartInstall blocked if locked
        AddHandler SystemEvents.SessionSwitch, AddressOf windows_SessionSwitchEventHandler

        'initialize current connection profile
        WinApiGateway.SetCurrentConnectionProfile(Windows.Networking.Connectivity.NetworkInformation.GetInternetConnectionProfile())

        InitializeComponent()

        My.ProcessManager.CheckForAppStatup()

        NotifyIcon1.BalloonTipText = ApplicationName
        NotifyIcon1.BalloonTipTitle = ApplicationName
        NotifyIcon1.Text = ApplicationName
        CheckInstallUpdatesToolStripMenuItem.Text = String.Format("Open {0}...", ApplicationName)

        ' Contains on the argument array needs an exact, case-sensitive match of a whole argument.
        If Not Environment.GetCommandLineArgs().Contains("startMinimized") Then
            ShowMainForm()
        End If

    End Sub

    ''' <summary>
    ''' A configuration error while reading the flag is logged and treated as "no upgrade needed".
    ''' Upgrade copies previous-version values. The Finally block resets the download link and
    ''' clears the flag even when Upgrade threw, so a failed migration is not retried on every
    ''' start.
    ''' </summary>
    Private Sub UpgradeSettingsIfRequired()

        Dim upgradeRequired As Boolean = False
        Try
            upgradeRequired = My.Settings.UpgradeRequired
        Catch exc As Configuration.ConfigurationErrorsException

            ErrorManager.LogError(exc, "Unable to read application settings. The error was:")

        End Try

        If upgradeRequired Then
            Dim applyAutomaticUpdateModeReset As Boolean = False

            Try
                My.Settings.Upgrade()
                ' AndAlso skips the version check when the earlier version never stored
                ' AutomaticUpdateMode, so fresh settings keep their default mode.
                applyAutomaticUpdateModeReset = Me.HasPreviousSettingValue("AutomaticUpdateMode") AndAlso Me.ShouldApplyAutomaticUpdateModeReset()

            Catch ex As Exception
                ErrorManager.LogError(ex, "Unable to upgrade application settings. The error was:")

            Finally
                Try
                    If applyAutomaticUpdateModeReset Then
                        My.Settings.AutomaticUpdateMode = BraretixSetting.AutomaticUpdateMode.AskBeforeInstall
                        My.Settings.AutomaticUpdateModeResetAppliedForVersion = AutomaticUpdateModeResetMigrationVersion
                    End If

                    ' Discards any carried-over link and restores the default declared on the
                    ' settings property.
                    My.Settings.PackageListDownloadLink = CStr(My.Settings.Properties("PackageListDownloadLink").DefaultValue)
                    My.Settings.UpgradeRequired = False
                    My.Settings.Save()
                Catch ex As Exception
                    'ignore

                End Try
            End Try
        End If

    End Sub

    ''' <summary>
    ''' False both when the earlier version has no value and when the name is not a defined setting.
    ''' </summary>
    Private Function HasPreviousSettingValue(ByVal settingName As String) As Boolean
        Try
            Return My.Settings.GetPreviousVersion(settingName) IsNot Nothing

        Catch notFoundException As Configuration.SettingsPropertyNotFoundException
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Example: stored "3.2" gives 3.2 &lt; 3.3, so True; stored "3.3" gives False; an empty or
    ''' unparseable stored value gives True, so the reset is applied.
    ''' </summary>
    Private Function ShouldApplyAutomaticUpdateModeReset() As Boolean
        Dim currentResetAppliedVersion = My.Settings.AutomaticUpdateModeResetAppliedForVersion
        If String.IsNullOrWhiteSpace(currentResetAppliedVersion) Then
            Return True
        End If

        Dim resetAppliedVersion As Version = Nothing
        Dim targetResetMigrationVersion As Version = Nothing
        If Not System.Version.TryParse(currentResetAppliedVersion, resetAppliedVersion) Then
            Return True
        End If

        If Not System.Version.TryParse(AutomaticUpdateModeResetMigrationVersion, targetResetMigrationVersion) Then
            Return True
        End If

        Return resetAppliedVersion < targetResetMigrationVersion

    End Function

    Public Sub SetIcon(ByVal anIcon As Icon)
        Me.NotifyIcon1.Icon = anIcon
    End Sub

    Private Sub ShowMainForm()
        ShowForm(FormUpdater)
    End Sub

    Private Function IsMainFormVisible() As Boolean
        Return FormUpdater.Visible
    End Function

    Private Sub FormUpdater_QuitToolStripMenuItem_Click(sender As Object, e As EventArgs)
        QuitToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub NetworkChangedHandler()
        WinApiGateway.SetCurrentConnectionProfile(Windows.Networking.Connectivity.NetworkInformation.GetInternetConnectionProfile())
    End Sub

    Private Sub QuitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QuitToolStripMenuItem.Click

        ' Mono ignores Close on a disabled form, and the designer disables this one.
        Me.Enabled = True
        Me.Close()

    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

        ShowMainForm()

    End Sub

    Private Sub CheckInstallUpdatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckInstallUpdatesToolStripMenuItem.Click

        ShowMainForm()

    End Sub

    Private Sub NotifyIcon1_BalloonTipClicked(sender As Object, e As EventArgs) Handles NotifyIcon1.BalloonTipClicked

        ShowMainForm()

    End Sub

    ''' <summary>
    ''' Each activation minimizes and hides the launcher again, so only the tray icon stays visible.
    ''' </summary>
    Private Sub FormLauncher_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        Me.WindowState = FormWindowState.Minimized
        Me.Visible = False

    End Sub

    ''' <summary>
    ''' Shutdown and Task Manager closes end the process at once with exit code 0; any other reason
    ''' lets the close continue normally.
    ''' </summary>
    Private Sub FormLauncher_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If e.CloseReason = CloseReason.WindowsShutDown OrElse e.CloseReason = CloseReason.TaskManagerClosing Then
            System.Environment.Exit(0)
        End If

    End Sub

    Private Async Sub windows_SessionSwitchEventHandler(sender As Object, e As SessionSwitchEventArgs)
        ' Any reason other than remote connect, logon or unlock counts as locked, for example
        ' SessionLock or SessionLogoff. Unlocking triggers an immediate check.
        Me.IsPcLocked = e.Reason <> SessionSwitchReason.RemoteConnect AndAlso e.Reason <> SessionSwitchReason.SessionLogon AndAlso e.Reason <> SessionSwitchReason.SessionUnlock

        If Me.IsPcLocked Then
            Return
        End If

        Await CheckUpdates()

    End Sub

    Private Async Sub NetworkInformation_NetworkStatusChanged(sender As Object)

        ' Invoke runs the profile refresh synchronously on the UI thread when the event arrives
        ' from another thread.
        If InvokeRequired Then
            Invoke(Sub() NetworkChangedHandler())
        Else
            NetworkChangedHandler()
        End If

    End Sub

    Private Async Sub ShowSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowSettingsToolStripMenuItem.Click
        ShowForm(FormSettings)
    End Sub

    Private Async Sub TimerCheckUpdates_Tick(sender As Object, e As EventArgs) Handles TimerCheckUpdates.Tick

        ' Only this timer path checks the Disabled mode; the session-unlock path calls
        ' CheckUpdates directly.
        If Settings.CheckUpdates = BraretixSetting.CheckUpdateMode.Disabled Then
            Return
        End If


        Await CheckUpdates()

    End Sub

    Private Async Function CheckUpdates() As Task

        If IsPcLocked OrElse IsMainFormVisible() OrElse
            Await My.ProcessManager.ServerCheckedToday() OrElse
            Not Await WinApiGateway.IsCheckingPermitted() Then
            Return
        End If

        ' Tri-state flags where Nothing means undecided. If(x, True) fills only Nothing, so a
        ' False set here when DoNotRemindForDeferredUpdates is on survives downloaded updates. The
        ' loop stops once both flags have values, e.g. at the first non-skipped update that is not
        ' yet downloaded.
        Dim displayNotificationAfterDefer As Boolean? = IIf(Settings.DoNotRemindForDeferredUpdates, False, Nothing)
        Dim displayNotificationAfterInstall As Boolean? = Nothing

        Try
            If Await My.ProcessManager.CheckServerForUpdates(True, Updates.DisplayType.NothingSelected) Then

                For Each anUpdate In My.ProcessManager.SelectedUpdates
                    If displayNotificationAfterDefer.HasValue AndAlso displayNotificationAfterInstall.HasValue Then
                        Exit For
                    End If

                    Dim updateId As String = anUpdate.GetVersionedHash()
                    ' ShownNotifications is one concatenated string, so this is a substring search
                    ' for the hash.
                    If (Settings.DoNotRemindForDeferredUpdates AndAlso Settings.ShownNotifications.Contains(updateId)) Then
                        'this update was previously deferred so don't remind about it
                        Continue For
                    End If

                    If Await My.ProcessManager.IsUpdateDownloaded(anUpdate) Then
                        displayNotificationAfterDefer = If(displayNotificationAfterDefer, True)
                    Else
                        displayNotificationAfterInstall = If(displayNotificationAfterInstall, True)
                    End If
                Next

                ' A Nothing flag is treated as False here, so no update needing download means no
                ' branch runs.
                If displayNotificationAfterInstall Then
                    If Settings.AutomaticUpdateMode = BraretixSetting.AutomaticUpdateMode.AskBeforeInstall Then
                        Await Me.ShowNotification(String.Format("New updates are available for downloading and installation. Please open the {0}", ApplicationName))
                    Else
                        'check if download is permitted
                        If Await WinApiGateway.IsDownloadPermitted() Then
                            'trigger the update download in the background and notify when it completes
                            Await My.ProcessManager.DownloadUpdates()
                            ' Overrides a False set from DoNotRemindForDeferredUpdates, so the
                            ' "downloaded" balloon still shows after a fresh download.
                            displayNotificationAfterDefer = True 'install / prompt at next application start
                        End If
                    End If
                End If

                If displayNotificationAfterDefer Then
                    Await Me.ShowNotification(String.Format("New updates were downloaded and are ready to be installed. Please open the {0}", ApplicationName))
                End If

            End If

        Catch exc As Exception
            ErrorManager.LogError(exc)

        End Try

    End Function

    ''' <summary>
    ''' Does nothing while the updater is visible. Otherwise shows a balloon and appends each
    ''' selected update's hash to ShownNotifications with no separator, saving settings afterwards.
    ''' </summary>
    Private Async Function ShowNotification(ByVal message As String) As Task

        If FormUpdater.Visible Then
            Return
        End If

        NotifyIcon1.ShowBalloonTip(30000, System.Windows.Forms.Application.ProductName, message, ToolTipIcon.Info)

        ' With reminders on, the record is cleared first, so it holds only the latest notified
        ' set.
        If Not Settings.DoNotRemindForDeferredUpdates Then
            'reset was done without DontRemindForDeferredUpdates enabled reset the value so item won't be skipped the next time.
            Settings.ShownNotifications = String.Empty
        End If

        For Each anUpdate In My.ProcessManager.SelectedUpdates
            Dim updateId = anUpdate.GetVersionedHash()
            If Not Settings.ShownNotifications.Contains(updateId) Then
                Settings.ShownNotifications += updateId
            End If
        Next

        Settings.Save()

    End Function

    ''' <summary>
    ''' The timer starts whatever the check mode is, and its Tick handler filters out Disabled; an
    ''' immediate check runs only in Automatic mode.
    ''' </summary>
    Private Async Sub FormLauncher_Load(sender As Object, e As EventArgs) Handles Me.Load

        TimerCheckUpdates.Interval = FormLauncher.SCHEDULED_TIMER_INTERVAL 'interval in milliseconds, 5 minutes
        TimerCheckUpdates.Enabled = True

        If Settings.CheckUpdates = BraretixSetting.CheckUpdateMode.Automatic Then

            Await CheckUpdates()

        End If

    End Sub

End Class
