' Edits the updater's user settings in a dialog that is hidden, not destroyed, when the user
' closes it. LoadSettings copies My.Settings and the scheduler's autostart state into the controls
' and fills the package list. CheckForChanges compares the controls against those stored values.
' SaveSettings writes the values back, creates the scheduled task when autostart is newly turned
' on, and raises a settings-updated event if anything differed. OK saves and persists; Cancel
' reloads the stored values after asking, so the next showing starts from what is saved.
Imports Braretix.SmartInstall.Shared.Updates
Public Class FormSettings

    ''' <summary>
    ''' Autostart state read from the task scheduler. No value means the scheduler reported no task,
    ''' and SaveSettings then creates one; a value is the task's enabled state. Comparisons use
    ''' GetValueOrDefault, so no value counts as off.
    ''' </summary>
    Private m_isAutostartEnabled As Boolean?

    Public Sub New()

        InitializeComponent()
        ToolTipStartup.SetToolTip(chkDownloadOnMetered, "If checked, automatic download for updated software will be performed," & Environment.NewLine _
                                & "even when connected to a metered network (usually using Internet Tethering on phone)")

        ToolTipStartup.SetToolTip(chkCheckOnMetered, "If not checked, the application will not try to check for updates when the network is metered" & Environment.NewLine _
                                & "(usually using Internet Tethering on phone)")

        ToolTipStartup.SetToolTip(chkUseHttpsConnectionOnly, "If checked, Software Center will only use HTTPS for downloads.")

        ToolTipStartup.SetToolTip(chkDoNotRemindForUpdates, "Check to mute repeated notifications for available updates." & Environment.NewLine _
                                & "It could be useful if you plan to bypass an update.")

        ' The autostart box is switched on only for a non-elevated process; otherwise it keeps its
        ' designer state.
        If Not WinApiGateway.CheckIfAdmin() Then
            chkAutoStartup.Enabled = True
        End If
    End Sub

    Private Sub formSettings_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' User closing, which also covers the form's own Close calls, becomes a hide so the
        ' instance and its controls survive. The location is stored only for other close reasons,
        ' such as shutdown.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
            Exit Sub
        End If

        My.Settings.FormLocationSettings = Me.Location
    End Sub

    Private Sub formSettings_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Not ApplicationHelper.IsOnScreen(Me) Then
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.CenterToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Joins the display text of each unchecked item with "~" in list order. For example, A checked
    ''' with B and C unchecked gives "B~C", and none unchecked gives an empty string. The result is
    ''' both stored and compared with My.Settings.UnselectedPackages.
    ''' </summary>
    Private Function UnselectedPackageListToString() As String
        Dim unSelectedList As New List(Of String)
        For i As Integer = 0 To chklstPackages.Items.Count - 1
            If chklstPackages.GetItemCheckState(i) = CheckState.Unchecked Then
                unSelectedList.Add(chklstPackages.Items(i).ToString())
            End If
        Next

        Return String.Join("~", unSelectedList.ToArray())
    End Function

    Private Async Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        If Await CheckForChanges() Then
            Dim answer As DialogResult = MessageBox.Show("The setting changes you made will be lost. Do you want to close form and lost the changes?", "Canceling the changes", MessageBoxButtons.YesNo)
            If answer = System.Windows.Forms.DialogResult.Yes Then
                ' Reloading resets the controls to the stored values, because the hidden form
                ' would otherwise keep the discarded edits for its next showing.
                Await LoadSettings()
                Me.Close()
            End If
        Else
            Me.Close()
        End If
    End Sub

    Private Async Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        ' start/stop autostart
        If chkAutoStartup.Checked <> My.Settings.IsAutoStartup Then
            ' The task is toggled only when the box differs from the saved flag. This runs before
            ' SaveSettings, which overwrites IsAutoStartup.
            Await WinApiGateway.ManageTaskInTaskScheduler(chkAutoStartup.Checked)
        End If

        Await SaveSettings()
        My.Settings.Save()
        Me.Close()
    End Sub

    Private Async Sub formSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Await LoadSettings()

        ' load form location
        If My.Settings.FormLocationSettings <> Nothing AndAlso ApplicationHelper.IsOnScreen(My.Settings.FormLocationSettings) Then
            Me.Location = My.Settings.FormLocationSettings
        End If
    End Sub

    Private Async Function LoadPackages() As Task
        chklstPackages.Items.Clear()

        For Each package As Package In My.ProcessManager.Packages.Packages
            ' Each package is checked unless its Name is in ProcessManager.UnselectedPackages. The
            ' method has no Await, so it completes synchronously.
            chklstPackages.Items.Add(package, Not My.ProcessManager.UnselectedPackages.Contains(package.Name))
        Next

    End Function

    Private Async Function SaveSettings() As Task

        ' Changes are measured before the settings below are overwritten; after those writes the
        ' comparison would find none.
        Dim isCheckRequired As Object = Await CheckForChanges()

        My.Settings.AutomaticUpdateMode = cboAutomaticUpdateMode.SelectedIndex
        My.Settings.CheckUpdates = cboCheckUpdatesFrequency.SelectedIndex
        My.Settings.CheckUpdatesOnMeteredWifi = chkCheckOnMetered.Checked
        My.Settings.DownloadUpdatesOnMeteredWifi = chkDownloadOnMetered.Checked
        My.Settings.UseHttpsConnectionOnly = chkUseHttpsConnectionOnly.Checked
        My.Settings.DoNotRemindForDeferredUpdates = chkDoNotRemindForUpdates.Checked
        My.Settings.IsAutoStartup = chkAutoStartup.Checked
        My.Settings.DeleteFilesAfterInstall = chkDeleteFilesAfterInstall.Checked
        My.Settings.UnselectedPackages = UnselectedPackageListToString()

        ' A task is created only when autostart is checked and the scheduler reported no task.
        If chkAutoStartup.Checked AndAlso Not m_isAutostartEnabled.HasValue Then
            Try
                ' The runas verb needs shell execute and brings up an elevation prompt. /F
                ' replaces a task with the same name, and the XML template path is relative to the
                ' working directory.
                Using schTaskProcess As Process = Process.Start(New ProcessStartInfo() With {.Verb = "runas",
                                                                                    .UseShellExecute = True,
                                                                                    .FileName = "schtasks.exe",
                                                                                    .Arguments = "/Create /F /TN ""Braretix Controls Software Center"" /xml ""ScheduledTaskTemplate.xml"""})
                    ' Blocks until schtasks exits so that ExitCode can be read.
                    schTaskProcess.WaitForExit()

                    ' Only exit code 1 counts as failure; any other code marks autostart as
                    ' enabled.
                    If schTaskProcess.ExitCode = 1 Then
                        MessageBox.Show($"Unable create a scheduled task for automated start.{Environment.NewLine}" &
                                        $"Please try to re-install the application.",
                                        My.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        m_isAutostartEnabled = True
                    End If
                End Using
            Catch ex As System.ComponentModel.Win32Exception
                ' The elevation was declined, or schtasks could not be started: no task is made.
                Braretix.Shared.Runtime.ErrorManager.LogError(ex, "Unable create a scheduled task for automated start.")
            End Try

        ElseIf m_isAutostartEnabled.HasValue Then
            ' The existing task was enabled or disabled with the box (btnOK_Click).
            m_isAutostartEnabled = chkAutoStartup.Checked
        End If

        ' Subscribers are told only when some control differed from the stored values before this
        ' save.
        If isCheckRequired Then
            My.ProcessManager.RaiseSettingsUpdatedEvent(Me, New EventArgs)
        End If
    End Function

    Private Async Function LoadSettings() As Task
        cboAutomaticUpdateMode.SelectedIndex = My.Settings.AutomaticUpdateMode
        cboCheckUpdatesFrequency.SelectedIndex = My.Settings.CheckUpdates
        chkCheckOnMetered.Checked = My.Settings.CheckUpdatesOnMeteredWifi
        chkDownloadOnMetered.Checked = My.Settings.DownloadUpdatesOnMeteredWifi
        chkUseHttpsConnectionOnly.Checked = My.Settings.UseHttpsConnectionOnly
        chkDoNotRemindForUpdates.Checked = My.Settings.DoNotRemindForDeferredUpdates
        chkDeleteFilesAfterInstall.Checked = My.Settings.DeleteFilesAfterInstall

        With Me
            ' The scheduler state is read afresh on every load, so the checkbox reflects the
            ' actual task rather than My.Settings.IsAutoStartup.
            .m_isAutostartEnabled = Await WinApiGateway.IsAutostartTaskEnabledInTheScheduler()

            .chkAutoStartup.Checked = .m_isAutostartEnabled.GetValueOrDefault()
        End With

        Await LoadPackages()
    End Function

    Private Async Function CheckForChanges() As Task(Of Boolean)

        ' OrElse stops at the first difference. Autostart is compared with the scheduler state
        ' held in m_isAutostartEnabled, while every other control is compared with My.Settings.
        Return cboAutomaticUpdateMode.SelectedIndex <> My.Settings.AutomaticUpdateMode OrElse
               cboCheckUpdatesFrequency.SelectedIndex <> My.Settings.CheckUpdates OrElse
               chkCheckOnMetered.Checked <> My.Settings.CheckUpdatesOnMeteredWifi OrElse
               chkDownloadOnMetered.Checked <> My.Settings.DownloadUpdatesOnMeteredWifi OrElse
               chkUseHttpsConnectionOnly.Checked <> My.Settings.UseHttpsConnectionOnly OrElse
               chkDoNotRemindForUpdates.Checked <> My.Settings.DoNotRemindForDeferredUpdates OrElse
               chkAutoStartup.Checked <> m_isAutostartEnabled.GetValueOrDefault() OrElse
               chkDeleteFilesAfterInstall.Checked <> My.Settings.DeleteFilesAfterInstall OrElse
               UnselectedPackageListToString() <> My.Settings.UnselectedPackages

    End Function

End Class
