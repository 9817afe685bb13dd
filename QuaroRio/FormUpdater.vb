' Runs the borderless main window of an updater that lists server updates, downloads and installs
' them, and stays alive in the tray when the user closes it. Each time the window becomes visible,
' ShowPage asks the process manager for updates in the selected display mode and fills the list.
' Install first downloads a EULA and needs it accepted before the download and install steps run.
' Progress and completion events from the process manager may arrive off the UI thread, so the
' handlers marshal them onto it. Caption style and maximise handling are replaced by custom
' buttons and WndProc code.
Imports System.Runtime.InteropServices
Partial Public Class FormUpdater


    ''' <summary>
    ''' True only while the base window procedure handles an SC_MAXIMIZE command, so that
    ''' WM_WINDOWPOSCHANGING sizes the window to the work area.
    ''' </summary>
    Dim m_Maximizing As Boolean
    ''' <summary>
    ''' Set to Maximized whenever WM_WINDOWPOSCHANGING rewrites the window bounds to fill the work
    ''' area.
    ''' </summary>
    Dim m_WindowState As System.Windows.Forms.FormWindowState

    Const WM_WINDOWPOSCHANGING As Integer = &H46
    Const WM_SYSCOMMAND As Integer = &H112
    Const SC_MAXIMIZE As Integer = &HF030
    Const SC_MINIMIZE As Integer = 61472

    Private WithEvents ButtonRestore As Infragistics.Win.Misc.UltraButton
    Private WithEvents ButtonMax As Infragistics.Win.Misc.UltraButton
    ''' <summary>
    ''' Hosts the custom close, maximise and restore buttons, since the caption bar is removed in
    ''' CreateParams.
    ''' </summary>
    Friend WithEvents m_ButtonsBar As System.Windows.Forms.Panel

    Friend Enum Operation
        Download
        Install
    End Enum

    ''' <summary>
    ''' The WINDOWPOS structure that WM_WINDOWPOSCHANGING points to.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WindowPos
        Public hwnd As IntPtr
        Public hwndInsertAfter As IntPtr
        Public x As Integer
        Public y As Integer
        Public w As Integer
        Public h As Integer
        Public flags As Integer
    End Structure

    Private m_filesToDownload As Integer
    Private m_LoadingUpdates As Boolean
    Private m_ManualChange As Boolean
    ''' <summary>
    ''' The user's own checks and unchecks, keyed by group name and update name.
    ''' </summary>
    Private ReadOnly m_UserSelections As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Underlined copy of the list view font, created once in the constructor.
    ''' </summary>
    Private m_ReadmeFont As Font
    Private ReadOnly m_EmptyVersion As New System.Version()

    ''' <summary>
    ''' Passed to CheckServerForUpdates on every refresh, so a change of display mode takes effect
    ''' at the next ShowPage.
    ''' </summary>
    Private Property SelectedTypeOfDisplay As Braretix.SmartInstall.Shared.Updates.DisplayType = Braretix.SmartInstall.Shared.Updates.DisplayType.ShowFilesNeedingUpdate

    Public Sub New()
        InitializeComponent()
        ' The window starts not maximised: only the maximise button shows.
        ButtonRestore.Visible = False
        ' Derived from the list font after InitializeComponent, so it keeps the designer's family
        ' and size.
        m_ReadmeFont = New Font(lvwUpdates.Font, FontStyle.Underline)
        cboTypeOfDisplay.SelectedIndex = 0
        LabelTitle.Text = My.ApplicationName

        ' Process manager and network events are wired here, once per form instance; the progress
        ' handlers re-post themselves with BeginInvoke when called off the UI thread.
        AddHandler My.ProcessManager.SettingsUpdated, AddressOf ProcessManager_SettingsUpdated
        AddHandler My.ProcessManager.InstallBatchCompleted, AddressOf ProcessManager_InstallBatchCompleted
        AddHandler cboTypeOfDisplay.SelectedIndexChanged, AddressOf cboTypeOfDisplay_SelectedIndexChanged
        AddHandler My.ProcessManager.BatchDownloadCompleted, AddressOf ProcessManager_BatchDownloadCompleted
        AddHandler WinApiGateway.NetworkStatusChanged, AddressOf WinApiGateway_NetworkStatusChanged
        AddHandler My.ProcessManager.BatchDownloadProgress, AddressOf ProcessManager_BatchDownloadProgress
        AddHandler My.ProcessManager.InstallOneUpdateStarted, AddressOf ProcessManager_InstallOneUpdateStarted
    End Sub

    Public Sub SetIcon(ByVal anIcon As Icon)
        Me.Icon = anIcon
    End Sub

    ''' <summary>
    ''' Checks the server and lists its updates in the selected display mode.
    ''' </summary>
    Friend Async Function ShowPage() As Task
        ' Controls stay disabled for the whole server check; they are re-enabled and the status
        ' bar refreshed even when the check returns False and the list is left as it was.
        ControlElementsEnabled(False, "Refreshing data")
        If Await My.ProcessManager.CheckServerForUpdates(False, SelectedTypeOfDisplay) Then
            Await DisplayTabs()
            Await LoadUpdates()
        End If
        ControlElementsEnabled(True)
        Await UpdateStatusBar()
    End Function

    Friend Async Function ShowSettings() As Task
        My.ShowForm(My.FormSettings)
    End Function

    ''' <summary>
    ''' Shows the messages that the error manager logged since the start.
    ''' </summary>
    Friend Async Function ShowErrorLog() As Task
        ' Builds a fresh, non-modal window each time, owned by this form, showing the logged
        ' messages one per line.
        Dim logForm As New Form With {.Text = "Error log", .Size = New Size(640, 320), .ShowInTaskbar = False}
        logForm.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill,
                             .Text = String.Join(Environment.NewLine, Braretix.Win.Runtime.HistoryMessageLogger.Messages)})
        logForm.Show(Me)
    End Function

    ''' <summary>
    ''' A user's close only hides the window, so the program stays in the tray with this one instance.
    ''' </summary>
    Private Sub FormUpdater_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user's close is cancelled; other close reasons let the form close for real.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Private Async Sub FormUpdater_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Refreshes on becoming visible only, not on hiding, so restoring from the tray always
        ' shows current data.
        If Me.Visible Then Await ShowPage()
    End Sub

    ''' <summary>
    ''' Download the EULA files
    ''' </summary>
    Private Function DownloadEula() As IO.FileInfo()
        Dim webMan As New Braretix.SmartInstall.Shared.Net.WebManager
        For Each url In New String() {My.Settings.EulaDownloadLink}
            'Input File names from URL - for us it's one file
            Dim urlParts = url.Replace("\"c, "/"c).Split("/"c)
            'Cache the path of the temp file
            Dim LocalFile = System.IO.Path.GetTempPath & CType(urlParts.GetValue(urlParts.GetUpperBound(0)), String)
            'Create a file transfer object
            Dim downLoadFile As New Braretix.Shared.Net.DownloadFileInfo(LocalFile, New Uri(url), False)
            'Add it to the files to transfer
            webMan.Files.Add(downLoadFile)
        Next
        Try
            Me.Cursor = Cursors.WaitCursor
            'Start downloading in sync mode
            webMan.StartTransferSync()
            'Add the Local file path
            Return webMan.Files.Select(Function(file) New IO.FileInfo(file.LocalFileName)).ToArray
        Catch ex As Exception
            Braretix.Shared.Runtime.ErrorManager.LogError(ex)
        Finally
            webMan.Files.Clear()
            Me.Cursor = Cursors.Default
        End Try
        ' Reached only after a logged failure; ButtonInstall_Click treats Nothing as a reason to
        ' stop.
        Return Nothing
    End Function

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case WM_WINDOWPOSCHANGING
                Dim wp As WindowPos = CType(Marshal.PtrToStructure(m.LParam, GetType(WindowPos)), WindowPos)
                Dim workingArea As Rectangle = Screen.FromRectangle(Bounds).WorkingArea
                Dim Border As Size = SystemInformation.FrameBorderSize
                ' A requested size larger than the work area plus a frame border on each side also
                ' counts as maximising, e.g. a work area 1920 wide with a 4-pixel border allows up
                ' to 1928 before the window is snapped.
                If m_Maximizing OrElse wp.w > (workingArea.Width + Border.Width * 2) OrElse wp.h > (workingArea.Height + Border.Height * 2) Then
                    m_WindowState = FormWindowState.Maximized
                    If ButtonMax.Visible Then
                        ButtonMax.Visible = False
                        ButtonRestore.Visible = True
                    End If
                    ' The window is moved one border outside the work area on each side, so the
                    ' frame lies off-screen and the client fills the work area.
                    wp.x = workingArea.X - Border.Width
                    wp.y = workingArea.Y - Border.Height
                    wp.w = workingArea.Width + Border.Width * 2
                    wp.h = workingArea.Height + Border.Height * 2
                    ' Writes the changed structure back into the message's LParam, which is how
                    ' Windows receives the new position and size before the base call.
                    Marshal.StructureToPtr(wp, m.LParam, False)
                End If
                MyBase.WndProc(m)
            Case WM_SYSCOMMAND
                ' A minimise command goes through Close, and so through FormClosing, where a user
                ' close hides the window.
                If m.WParam = New IntPtr(SC_MINIMIZE) Then Me.Close()
                If m.WParam = New IntPtr(SC_MAXIMIZE) Then
                    ' The Finally resets the flag even if the base procedure throws, so later
                    ' position changes are not all forced to full size.
                    Try
                        m_Maximizing = True
                        MyBase.WndProc(m)
                    Finally
                        m_Maximizing = False
                    End Try
                Else
                    MyBase.WndProc(m)
                End If
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

#Region "Commands"

    Private Async Sub SelectMenuItem_Click(sender As Object, e As EventArgs) Handles SelectMenuItem.Click, UnselectMenuItem.Click, SelectAllMenuItem.Click, UnselectAllMenuItem.Click
        Dim check As Boolean = sender Is SelectMenuItem OrElse sender Is SelectAllMenuItem
        ' Select and Unselect act on the highlighted rows, the All commands on every row; the
        ' check flag comes from which item sent the click.
        Dim items As IEnumerable = If(sender Is SelectMenuItem OrElse sender Is UnselectMenuItem, lvwUpdates.SelectedItems, lvwUpdates.Items)
        ' The rows are copied to a list first, so the loop does not enumerate the live collection
        ' across the awaited calls.
        For Each item As ListViewItem In items.Cast(Of ListViewItem).ToList()
            Await CheckOrUncheckUpdate(item.Tag, check)
        Next
    End Sub

    Private Async Sub RefreshToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RefreshToolStripMenuItem.Click
        Await ShowPage()
    End Sub

    Private Async Sub DownloadToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DownloadToolStripMenuItem.Click
        ShowDownloadControlsInStatusbar(Operation.Download, True, True)
        Await My.ProcessManager.DownloadUpdates()
        ' Reloads the list after the download so the rows reflect what is now on disk.
        Await LoadUpdates()
    End Sub

    ''' <summary>
    ''' The EULA comes first: nothing is installed unless it is downloaded and accepted.
    ''' </summary>
    Private Async Sub ButtonInstall_Click(sender As Object, e As EventArgs) Handles ButtonInstall.Click
        Dim eulaFiles As IO.FileInfo() = DownloadEula()
        If eulaFiles Is Nothing Then Return
        Using eula As New EulaForm(eulaFiles.Select(Function(f) f.FullName).ToList())
            If eula.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using

        ' The status bar is switched to download mode, then to install mode, so one progress panel
        ' serves both steps in order.
        ShowDownloadControlsInStatusbar(Operation.Download, True, True)
        Await My.ProcessManager.DownloadUpdates()
        ShowDownloadControlsInStatusbar(Operation.Install, True, True)
        Await My.ProcessManager.InstallUpdates()
    End Sub

    Private Sub ProcessManager_BatchDownloadProgress(sender As Object, e As Braretix.Shared.Net.FileTransferInfoEventArgs)
        If InvokeRequired Then
            BeginInvoke(Sub() ProcessManager_BatchDownloadProgress(sender, e))
        ElseIf e.TotalBytes > 0 Then
            StatusBarMain.Panels("progressOperation").ProgressBarInfo.Value = CInt(Math.Min(100, 100 * e.BytesTransferred \ e.TotalBytes))
        End If
    End Sub

    Private Sub ProcessManager_InstallOneUpdateStarted(sender As Object, e As InstallProgressEventArgs)
        If InvokeRequired Then
            BeginInvoke(Sub() ProcessManager_InstallOneUpdateStarted(sender, e))
        Else
            ' CurrentIndex counts from zero, so the first update started sets the bar to 1.
            StatusBarMain.Panels("progressOperation").ProgressBarInfo.Value = e.CurrentIndex + 1
        End If
    End Sub

    Private Async Sub StatusBarMain_ButtonClick(sender As Object, e As Infragistics.Win.UltraWinStatusBar.PanelEventArgs) Handles StatusBarMain.ButtonClick
        Select Case e.Panel.Key
            Case "buttonCancel"
                Await My.ProcessManager.CancelDownload()
            Case "buttonCancelInstall"
                ' The null-conditional call does nothing when the process manager has no token
                ' source.
                My.ProcessManager.CancellationTokenSource?.Cancel()
            Case "buttonShowErrors"
                Await ShowErrorLog()
            Case "buttonSettings"
                Await ShowSettings()
        End Select
    End Sub

    Private Async Sub OpenFolder_Click(sender As Object, e As EventArgs) Handles OpenDownloadFolderToolStripMenuItem.Click, OpenDestinationFolderToolStripMenuItem.Click, OpenRootDownloadFolderToolStripMenuItem.Click
        ' Late bound, so that XIF and APB updates give their own LonWorks folder.
        Dim update As Object = If(lvwUpdates.SelectedItems.Count = 0, Nothing, lvwUpdates.SelectedItems(0).Tag)
        Try
            ' The root folder needs no selection; the other two commands return quietly when no
            ' row is selected.
            If sender Is OpenRootDownloadFolderToolStripMenuItem Then
                Process.Start(Await My.ProcessManager.GetOrCreateWorkingDir())
            ElseIf update Is Nothing Then
                Return
            ElseIf sender Is OpenDownloadFolderToolStripMenuItem Then
                Process.Start(Await My.ProcessManager.GetOrCreateWorkingDir(update.UpdateName))
            ElseIf TypeOf update Is Braretix.SmartInstall.Shared.Updates.VersionedFileUpdate Then
                Process.Start(update.GetAbsoluteDestinationFolder())
            End If
        Catch ex As Exception
            Braretix.Shared.Runtime.ErrorManager.LogError(ex)
        End Try
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Using about As New AboutBox()
            about.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub

    Private Sub ButtonMax_Click(sender As Object, e As EventArgs) Handles ButtonMax.Click, ButtonRestore.Click
        ' Setting WindowState to Maximized runs through WndProc, which snaps the bounds to the
        ' work area; the buttons then swap so exactly one of them shows.
        Me.WindowState = If(sender Is ButtonMax, FormWindowState.Maximized, FormWindowState.Normal)
        ButtonMax.Visible = Me.WindowState <> FormWindowState.Maximized
        ButtonRestore.Visible = Not ButtonMax.Visible
    End Sub

#End Region

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim WS_CAPTION As Int32 = &HC00000
            Dim cp As CreateParams = MyBase.CreateParams
            ' Clearing the caption bits removes the title bar while keeping the rest of the window
            ' style.
            cp.Style = cp.Style And Not WS_CAPTION
            Return cp
        End Get
    End Property

End Class

Partial Class FormUpdater
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class is disposed even if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer


End Class
