' Keeps the updater form's status bar, Windows taskbar progress and input controls in step with
' download, install and network events. Event handlers that may run off the UI thread use Invoke
' before touching controls. ShowDownloadControlsInStatusbar shows or hides the progress and cancel
' panels for the current operation. When hiding them, it re-enables input and recomputes the
' selection totals through UpdateStatusBar. UpdateStatusBar stores its count of pending downloads
' in m_filesToDownload, which also decides whether the download menu item is enabled.
Imports Braretix.Shared.Net
Imports Braretix.Shared.Runtime
Imports QuaroRio.My
Imports Infragistics.Win
Imports Microsoft.WindowsAPICodePack.Taskbar

Partial Public Class FormUpdater
	Inherits Form


#Region "ProcessManager Events"
	Private Async Sub ProcessManager_InstallBatchCompleted(sender As Object, e As EventArgs)
		ShowDownloadControlsInStatusbar(FormUpdater.Operation.Install, False)
		Await ShowPage()
	End Sub

	Private Async Sub cboTypeOfDisplay_SelectedIndexChanged(sender As Object, e As EventArgs)
		' The combo's index is cast straight to DisplayType, so the order of the combo items must
		' match the enum values.
		SelectedTypeOfDisplay = CType(cboTypeOfDisplay.SelectedIndex, Braretix.SmartInstall.Shared.Updates.DisplayType)
		Await ShowPage()

	End Sub

	Private Async Sub ProcessManager_BatchDownloadCompleted(sender As Object, e As FileTransferInfoEventArgs)
		If InvokeRequired Then
			' Invoke passes False as the lambda's argument, so the hide runs on the UI thread.
			Invoke(Sub(isVisible As Boolean)
					   ShowDownloadControlsInStatusbar(FormUpdater.Operation.Download, isVisible)
				   End Sub, False)
		Else
			ShowDownloadControlsInStatusbar(FormUpdater.Operation.Download, False)
		End If
	End Sub

	Private Async Sub WinApiGateway_NetworkStatusChanged(sender As Object, e As NetworkStateChangeEventArgs)
		If InvokeRequired Then
			' The new network state is passed through Invoke as the lambda argument, so the icon
			' panels are changed on the UI thread.
			Invoke(Sub(netState As WinApiGateway.NetworkAvailibility)
					   SetNetworkStatusIcon(netState)
				   End Sub, e.NetworkAvailibility)
		Else
			Await SetNetworkStatusIcon(e.NetworkAvailibility)
		End If
	End Sub


#End Region

	Private Async Sub ShowDownloadControlsInStatusbar(ByVal currentOperation As Operation, ByVal isVisible As Boolean, Optional ByVal resetProgressBar As Boolean = False)
		Try
			Me.StatusBarMain.Panels("progressOperation").Visible = isVisible
			If isVisible = False Then
				' Taskbar progress follows the panel's visibility, so the taskbar shows no
				' progress once the operation is hidden.
				TaskbarManager.Instance.SetProgressState(TaskbarProgressBarState.NoProgress, Me.Handle)
			Else
				TaskbarManager.Instance.SetProgressState(TaskbarProgressBarState.Normal, Me.Handle)
			End If

			If isVisible = False Then
				' Hiding means the operation has ended, so controls are re-enabled with an empty
				' status text and the totals are recounted.
				ControlElementsEnabled(True)
				Await UpdateStatusBar()
			End If

			If resetProgressBar Then
				TaskbarManager.Instance.SetProgressState(TaskbarProgressBarState.NoProgress, Me.Handle)
				Me.StatusBarMain.Panels("progressOperation").ProgressBarInfo.Value = 0
				' Install progress counts updates, so three selected updates give a Maximum of 3;
				' download progress uses a 0–100 scale.
				Me.StatusBarMain.Panels("progressOperation").ProgressBarInfo.Maximum = If(currentOperation = Operation.Install, My.ProcessManager.SelectedUpdates.Count, 100)
			End If
			'Configures the toolbar accoring to the state of the operation
			Select Case currentOperation
				Case Operation.Download
					Me.StatusBarMain.Panels("progressOperation").ProgressBarInfo.Label = "[Formatted]"
					Me.StatusBarMain.Panels("buttonCancel").Visible = isVisible
					If isVisible Then ControlElementsEnabled(False, "Downloading...")

				Case Operation.Install
					Me.StatusBarMain.Panels("progressOperation").ProgressBarInfo.Label = "[Value] of [Range]"
					' During install, only the install-specific cancel button can be visible.
					Me.StatusBarMain.Panels("buttonCancel").Visible = False
					Me.StatusBarMain.Panels("buttonCancelInstall").Visible = isVisible
					If isVisible Then ControlElementsEnabled(False, "Installing...")
			End Select
		Catch ex As ObjectDisposedException
			' A form disposed while an operation is still reporting raises this exception, and it
			' is only logged.
			ErrorManager.LogErrorBackgroundOnly(ex)
		End Try

	End Sub

	''' <summary>
	''' Enables or not the install button, the display combo box and the status bar
	''' </summary>
	''' <param name="isEnabled">the enabled state of the controls</param>
	''' <param name="status">the text to be printed in the status bar's status area</param>
	Private Async Sub ControlElementsEnabled(ByVal isEnabled As Boolean, Optional ByVal status As String = "")
		Me.ButtonInstall.Enabled = isEnabled
		Me.cboTypeOfDisplay.Enabled = isEnabled
		Me.StatusBarMain.Panels("status").Text = status
	End Sub


	''' <summary>
	''' Sets the appropriate icon according to the network availability
	''' </summary>
	''' <param name="netState">the network availibility</param>
	Private Async Function SetNetworkStatusIcon(ByVal netState As WinApiGateway.NetworkAvailibility) As Task
		' Limited shows yellow, Unavailable shows red and Normal hides both; any other value
		' leaves the panels unchanged.
		Select Case netState
			Case WinApiGateway.NetworkAvailibility.Limited
				Me.StatusBarMain.Panels("connectionYellow").Visible = True
				Me.StatusBarMain.Panels("connectionRed").Visible = False
			Case WinApiGateway.NetworkAvailibility.Normal
				Me.StatusBarMain.Panels("connectionYellow").Visible = False
				Me.StatusBarMain.Panels("connectionRed").Visible = False
			Case WinApiGateway.NetworkAvailibility.Unavailable
				Me.StatusBarMain.Panels("connectionYellow").Visible = False
				Me.StatusBarMain.Panels("connectionRed").Visible = True
		End Select
	End Function

	Private Async Function UpdateStatusBar() As Task

		Dim fileSizeTotal As Long = 0
		' The counter is reset before the loop, so it reflects only the current selection.
		Me.m_filesToDownload = 0
		For Each updateToInstall As Braretix.SmartInstall.Shared.Updates.UpdateBase In My.ProcessManager.SelectedUpdates
			' AndAlso ensures IsUpdateDownloaded is awaited only for downloadable updates.
			If TypeOf updateToInstall Is Braretix.SmartInstall.Shared.Updates.DownloadableUpdate AndAlso Not Await My.ProcessManager.IsUpdateDownloaded(updateToInstall) Then
				Dim updateObject As Braretix.SmartInstall.Shared.Updates.DownloadableUpdate = CType(updateToInstall, Braretix.SmartInstall.Shared.Updates.DownloadableUpdate)
				' The size includes the readme, so updates of 40+2 and 10+0 give a total of 52 and
				' two files.
				fileSizeTotal += updateObject.UpdateSize + updateObject.ReadMeFileSize
				Me.m_filesToDownload += 1
			End If
		Next
		Me.StatusBarMain.Panels("filesSelected").Text = String.Format("{0} selected", My.ProcessManager.SelectedUpdates.Count)
		Me.StatusBarMain.Panels("filesDownload").Text = String.Format("{0} to download", Me.m_filesToDownload)
		Me.StatusBarMain.Panels("totalDownloadSize").Text = Await GetFormattedFileSize(fileSizeTotal, "0 MB")
		' Install stays enabled whenever anything is selected, even if every update is already
		' downloaded.
		Me.ButtonInstall.Enabled = My.ProcessManager.SelectedUpdates.Count > 0
		Me.DownloadToolStripMenuItem.Enabled = m_filesToDownload > 0
	End Function

End Class
