' Holds the updater form's controls as WithEvents fields, so any method in the partial class can
' bind to their events with a Handles clause, and reacts to a settings-updated notification by
' rebuilding the page through ShowPage. The refresh happens only while the form is visible.
Imports System.ComponentModel
Imports Infragistics.Win.UltraWinStatusBar
Imports Infragistics.Win.Misc

Partial Public Class FormUpdater
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ''' <summary>
    ''' Friend controls can be reached from any code in the same assembly, not only from this form.
    ''' </summary>
    Friend WithEvents pnlWizard As System.Windows.Forms.Panel
    Friend WithEvents pnlPlugins As System.Windows.Forms.Panel
    Friend WithEvents tabPlugins As System.Windows.Forms.TabControl
    Friend WithEvents tabpGeneral As System.Windows.Forms.TabPage
    Friend WithEvents lvwUpdates As Braretix.Win.Controls.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents menuListview As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SelectMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UnselectMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SelectAllMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UnselectAllMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImageListSmallIcons As System.Windows.Forms.ImageList
    ''' <summary>
    ''' A BackgroundWorker raises ProgressChanged and RunWorkerCompleted on the thread that started
    ''' it when that thread has a UI synchronization context, so those handlers can touch these
    ''' controls directly.
    ''' </summary>
    Friend WithEvents bgwInstall As BackgroundWorker
    Friend WithEvents cboTypeOfDisplay As System.Windows.Forms.ComboBox
    Friend WithEvents StatusBarMain As UltraStatusBar
    Friend WithEvents ButtonInstall As UltraDropDownButton
    Friend WithEvents MenuInstallButton As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents DownloadToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UltraPopupControlContainer As UltraPopupControlContainer
    Friend WithEvents mainMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowErrorLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents QuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' These Private controls can be reached only from inside FormUpdater, unlike the Friend fields
    ''' above.
    ''' </summary>
    Private WithEvents m_PageDescriptionLabel As System.Windows.Forms.Label
    Private WithEvents LabelTitle As System.Windows.Forms.Label
    Private WithEvents PanelTitleBar As System.Windows.Forms.Panel
    Private WithEvents ImageRightLogo As System.Windows.Forms.PictureBox
    Private WithEvents imageListButtons As System.Windows.Forms.ImageList
    Private WithEvents ButtonClose As UltraButton
    Friend WithEvents Label1 As Braretix.Win.Controls.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents OpenDownloadFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenDestinationFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RefreshToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents OpenRootDownloadFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

#End Region

    ''' <summary>
    ''' The handler has no Handles clause, so it runs only where it is attached with AddHandler.
    ''' Because it is Async Sub, the event raiser cannot await it. The raiser continues once
    ''' ShowPage first yields, and any exception from ShowPage is rethrown on the captured
    ''' synchronization context rather than returned to the caller.
    ''' </summary>
    Private Async Sub ProcessManager_SettingsUpdated(sender As Object, e As EventArgs)
        ' The check means a hidden form is not rebuilt when settings change, which avoids work for
        ' a page nobody can see.
        If Me.Visible Then
            ' The handler resumes on the captured context after the await, which keeps any later
            ' code on the UI thread when the event was raised there.
            Await ShowPage()
        End If
    End Sub

End Class
