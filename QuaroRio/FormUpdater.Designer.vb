Partial Class FormUpdater
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormUpdater))
        Dim StatusBarMain_Panel0 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel1 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel2 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel3 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel4 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel5 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel6 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim StatusBarMain_Panel7 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim StatusBarMain_Panel8 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim StatusBarMain_Panel9 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim StatusBarMain_Panel10 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim StatusBarMain_Panel11 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel12 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim StatusBarMain_Panel13 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Me.cboTypeOfDisplay = New System.Windows.Forms.ComboBox()
        Me.pnlWizard = New System.Windows.Forms.Panel()
        Me.pnlPlugins = New System.Windows.Forms.Panel()
        Me.tabPlugins = New System.Windows.Forms.TabControl()
        Me.tabpGeneral = New System.Windows.Forms.TabPage()
        Me.lvwUpdates = New Braretix.Win.Controls.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.menuListview = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.SelectMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnselectMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.SelectAllMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnselectAllMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenDownloadFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenDestinationFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageListSmallIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.mainMenu = New System.Windows.Forms.MenuStrip()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowErrorLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenRootDownloadFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.m_ButtonsBar = New System.Windows.Forms.Panel()
        Me.Label1 = New Braretix.Win.Controls.Label()
        Me.ButtonInstall = New Infragistics.Win.Misc.UltraDropDownButton()
        Me.UltraPopupControlContainer = New Infragistics.Win.Misc.UltraPopupControlContainer(Me.components)
        Me.MenuInstallButton = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.DownloadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bgwInstall = New System.ComponentModel.BackgroundWorker()
        Me.StatusBarMain = New Infragistics.Win.UltraWinStatusBar.UltraStatusBar()
        Me.m_PageDescriptionLabel = New System.Windows.Forms.Label()
        Me.LabelTitle = New System.Windows.Forms.Label()
        Me.PanelTitleBar = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ImageRightLogo = New System.Windows.Forms.PictureBox()
        Me.ButtonMax = New Infragistics.Win.Misc.UltraButton()
        Me.imageListButtons = New System.Windows.Forms.ImageList(Me.components)
        Me.ButtonClose = New Infragistics.Win.Misc.UltraButton()
        Me.ButtonRestore = New Infragistics.Win.Misc.UltraButton()
        Me.pnlWizard.SuspendLayout()
        Me.pnlPlugins.SuspendLayout()
        Me.tabPlugins.SuspendLayout()
        Me.tabpGeneral.SuspendLayout()
        Me.menuListview.SuspendLayout()
        Me.mainMenu.SuspendLayout()
        Me.m_ButtonsBar.SuspendLayout()
        Me.MenuInstallButton.SuspendLayout()
        CType(Me.StatusBarMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelTitleBar.SuspendLayout()
        CType(Me.ImageRightLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cboTypeOfDisplay
        '
        Me.cboTypeOfDisplay.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cboTypeOfDisplay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTypeOfDisplay.FormattingEnabled = True
        Me.cboTypeOfDisplay.Items.AddRange(New Object() {"Show only files needing update", "Show all files installed on my computer", "Show all files"})
        Me.cboTypeOfDisplay.Location = New System.Drawing.Point(91, 11)
        Me.cboTypeOfDisplay.Name = "cboTypeOfDisplay"
        Me.cboTypeOfDisplay.Size = New System.Drawing.Size(279, 21)
        Me.cboTypeOfDisplay.TabIndex = 7
        '
        'pnlWizard
        '
        Me.pnlWizard.Controls.Add(Me.pnlPlugins)
        Me.pnlWizard.Controls.Add(Me.mainMenu)
        Me.pnlWizard.Controls.Add(Me.m_ButtonsBar)
        Me.pnlWizard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlWizard.Location = New System.Drawing.Point(0, 62)
        Me.pnlWizard.Name = "pnlWizard"
        Me.pnlWizard.Size = New System.Drawing.Size(967, 371)
        Me.pnlWizard.TabIndex = 54
        '
        'pnlPlugins
        '
        Me.pnlPlugins.Controls.Add(Me.tabPlugins)
        Me.pnlPlugins.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPlugins.Location = New System.Drawing.Point(0, 24)
        Me.pnlPlugins.Name = "pnlPlugins"
        Me.pnlPlugins.Size = New System.Drawing.Size(967, 302)
        Me.pnlPlugins.TabIndex = 57
        '
        'tabPlugins
        '
        Me.tabPlugins.Controls.Add(Me.tabpGeneral)
        Me.tabPlugins.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabPlugins.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabPlugins.Location = New System.Drawing.Point(0, 0)
        Me.tabPlugins.Multiline = True
        Me.tabPlugins.Name = "tabPlugins"
        Me.tabPlugins.SelectedIndex = 0
        Me.tabPlugins.Size = New System.Drawing.Size(967, 302)
        Me.tabPlugins.TabIndex = 0
        '
        'tabpGeneral
        '
        Me.tabpGeneral.Controls.Add(Me.lvwUpdates)
        Me.tabpGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tabpGeneral.Name = "tabpGeneral"
        Me.tabpGeneral.Padding = New System.Windows.Forms.Padding(3)
        Me.tabpGeneral.Size = New System.Drawing.Size(959, 276)
        Me.tabpGeneral.TabIndex = 0
        Me.tabpGeneral.Text = "All"
        Me.tabpGeneral.UseVisualStyleBackColor = True
        '
        'lvwUpdates
        '
        Me.lvwUpdates.CheckBoxes = True
        Me.lvwUpdates.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader4, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader5, Me.ColumnHeader6})
        Me.lvwUpdates.ContextMenuStrip = Me.menuListview
        Me.lvwUpdates.Cursor = System.Windows.Forms.Cursors.Default
        Me.lvwUpdates.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwUpdates.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwUpdates.FullRowSelect = True
        Me.lvwUpdates.Location = New System.Drawing.Point(3, 3)
        Me.lvwUpdates.Name = "lvwUpdates"
        Me.lvwUpdates.ShowItemToolTips = True
        Me.lvwUpdates.Size = New System.Drawing.Size(953, 270)
        Me.lvwUpdates.SmallImageList = Me.ImageListSmallIcons
        Me.lvwUpdates.TabIndex = 0
        Me.lvwUpdates.UseCompatibleStateImageBehavior = False
        Me.lvwUpdates.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "File Name"
        Me.ColumnHeader1.Width = 351
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Information"
        Me.ColumnHeader4.Width = 115
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Local Version"
        Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader2.Width = 122
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Latest Version"
        Me.ColumnHeader3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader3.Width = 165
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "File Size"
        Me.ColumnHeader5.Width = 83
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "File Details"
        Me.ColumnHeader6.Width = 110
        '
        'menuListview
        '
        Me.menuListview.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.menuListview.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshToolStripMenuItem, Me.ToolStripMenuItem4, Me.SelectMenuItem, Me.UnselectMenuItem, Me.ToolStripSeparator1, Me.SelectAllMenuItem, Me.UnselectAllMenuItem, Me.ToolStripMenuItem3, Me.OpenDownloadFolderToolStripMenuItem, Me.OpenDestinationFolderToolStripMenuItem})
        Me.menuListview.Name = "ContextMenuStrip1"
        Me.menuListview.Size = New System.Drawing.Size(215, 176)
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.RefreshToolStripMenuItem.Text = "Refresh"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(211, 6)
        '
        'SelectMenuItem
        '
        Me.SelectMenuItem.Name = "SelectMenuItem"
        Me.SelectMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.SelectMenuItem.Text = "Select"
        '
        'UnselectMenuItem
        '
        Me.UnselectMenuItem.Name = "UnselectMenuItem"
        Me.UnselectMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.UnselectMenuItem.Text = "Unselect"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(211, 6)
        '
        'SelectAllMenuItem
        '
        Me.SelectAllMenuItem.Name = "SelectAllMenuItem"
        Me.SelectAllMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.SelectAllMenuItem.Text = "Select All"
        '
        'UnselectAllMenuItem
        '
        Me.UnselectAllMenuItem.Name = "UnselectAllMenuItem"
        Me.UnselectAllMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.UnselectAllMenuItem.Text = "Unselect All"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(211, 6)
        '
        'OpenDownloadFolderToolStripMenuItem
        '
        Me.OpenDownloadFolderToolStripMenuItem.Name = "OpenDownloadFolderToolStripMenuItem"
        Me.OpenDownloadFolderToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.OpenDownloadFolderToolStripMenuItem.Text = "Open download location..."
        '
        'OpenDestinationFolderToolStripMenuItem
        '
        Me.OpenDestinationFolderToolStripMenuItem.Name = "OpenDestinationFolderToolStripMenuItem"
        Me.OpenDestinationFolderToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.OpenDestinationFolderToolStripMenuItem.Text = "Open installed location... "
        '
        'ImageListSmallIcons
        '
        Me.ImageListSmallIcons.ImageStream = CType(resources.GetObject("ImageListSmallIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListSmallIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageListSmallIcons.Images.SetKeyName(0, "RightArrowHS.png")
        Me.ImageListSmallIcons.Images.SetKeyName(1, "DC Software Center.ico")
        Me.ImageListSmallIcons.Images.SetKeyName(2, "green-down.png")
        Me.ImageListSmallIcons.Images.SetKeyName(3, "SmartInstaller.ico")
        '
        'mainMenu
        '
        Me.mainMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OptionsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.mainMenu.Location = New System.Drawing.Point(0, 0)
        Me.mainMenu.Name = "mainMenu"
        Me.mainMenu.Size = New System.Drawing.Size(967, 24)
        Me.mainMenu.TabIndex = 1
        Me.mainMenu.Text = "MenuStrip1"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenSettingsToolStripMenuItem, Me.ShowErrorLogToolStripMenuItem, Me.ToolStripMenuItem1, Me.OpenRootDownloadFolderToolStripMenuItem, Me.QuitToolStripMenuItem})
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.OptionsToolStripMenuItem.Text = "&File"
        '
        'OpenSettingsToolStripMenuItem
        '
        Me.OpenSettingsToolStripMenuItem.Name = "OpenSettingsToolStripMenuItem"
        Me.OpenSettingsToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.OpenSettingsToolStripMenuItem.Text = "&Settings..."
        '
        'ShowErrorLogToolStripMenuItem
        '
        Me.ShowErrorLogToolStripMenuItem.Name = "ShowErrorLogToolStripMenuItem"
        Me.ShowErrorLogToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.ShowErrorLogToolStripMenuItem.Text = "&Error log..."
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(211, 6)
        '
        'OpenRootDownloadFolderToolStripMenuItem
        '
        Me.OpenRootDownloadFolderToolStripMenuItem.Name = "OpenRootDownloadFolderToolStripMenuItem"
        Me.OpenRootDownloadFolderToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.OpenRootDownloadFolderToolStripMenuItem.Text = "Open download location..."
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.QuitToolStripMenuItem.Text = "&Quit"
        Me.QuitToolStripMenuItem.Visible = False
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.AboutToolStripMenuItem.Text = "&About..."
        '
        'm_ButtonsBar
        '
        Me.m_ButtonsBar.Controls.Add(Me.Label1)
        Me.m_ButtonsBar.Controls.Add(Me.ButtonInstall)
        Me.m_ButtonsBar.Controls.Add(Me.cboTypeOfDisplay)
        Me.m_ButtonsBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.m_ButtonsBar.Location = New System.Drawing.Point(0, 326)
        Me.m_ButtonsBar.Name = "m_ButtonsBar"
        Me.m_ButtonsBar.Size = New System.Drawing.Size(967, 45)
        Me.m_ButtonsBar.TabIndex = 56
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 58
        Me.Label1.Text = "Display mode "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ButtonInstall
        '
        Me.ButtonInstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonInstall.ButtonStyle = CType(10, Infragistics.Win.UIElementButtonStyle)
        Me.ButtonInstall.Location = New System.Drawing.Point(792, 8)
        Me.ButtonInstall.Name = "ButtonInstall"
        Me.ButtonInstall.PopupItemKey = "ContextMenuStrip2"
        Me.ButtonInstall.PopupItemProvider = Me.UltraPopupControlContainer
        Me.ButtonInstall.Size = New System.Drawing.Size(152, 28)
        Me.ButtonInstall.TabIndex = 57
        Me.ButtonInstall.Text = "Install / Update"
        Me.ButtonInstall.UseHotTracking = Infragistics.Win.DefaultableBoolean.[True]
        '
        'UltraPopupControlContainer
        '
        Me.UltraPopupControlContainer.PopupControl = Me.MenuInstallButton
        '
        'MenuInstallButton
        '
        Me.MenuInstallButton.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuInstallButton.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DownloadToolStripMenuItem})
        Me.MenuInstallButton.Name = "ContextMenuStrip2"
        Me.MenuInstallButton.Size = New System.Drawing.Size(129, 26)
        '
        'DownloadToolStripMenuItem
        '
        Me.DownloadToolStripMenuItem.Name = "DownloadToolStripMenuItem"
        Me.DownloadToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.DownloadToolStripMenuItem.Text = "Download"
        '
        'bgwInstall
        '
        Me.bgwInstall.WorkerSupportsCancellation = True
        '
        'StatusBarMain
        '
        Me.StatusBarMain.Location = New System.Drawing.Point(0, 433)
        Me.StatusBarMain.Name = "StatusBarMain"
        Appearance1.Image = My.Resources.Resources.log
        StatusBarMain_Panel0.Appearance = Appearance1
        StatusBarMain_Panel0.Key = "buttonShowErrors"
        StatusBarMain_Panel0.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.[Automatic]
        StatusBarMain_Panel0.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.Button
        StatusBarMain_Panel0.Visible = False
        Appearance2.Image = My.Resources.Resources.yellow_gear
        StatusBarMain_Panel1.Appearance = Appearance2
        StatusBarMain_Panel1.Key = "buttonSettings"
        StatusBarMain_Panel1.Padding = New System.Drawing.Size(5, 0)
        StatusBarMain_Panel1.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.[Automatic]
        StatusBarMain_Panel1.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.Button
        StatusBarMain_Panel1.Visible = False
        StatusBarMain_Panel2.AccessibleName = ""
        Appearance3.Image = CType(resources.GetObject("Appearance15.Image"), Object)
        Appearance3.ImageHAlign = Infragistics.Win.HAlign.Center
        Appearance3.ImageVAlign = Infragistics.Win.VAlign.Middle
        StatusBarMain_Panel2.Appearance = Appearance3
        StatusBarMain_Panel2.Key = "connectionGreen"
        StatusBarMain_Panel2.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.[Automatic]
        StatusBarMain_Panel2.Visible = False
        StatusBarMain_Panel3.AccessibleName = ""
        Appearance4.Image = CType(resources.GetObject("Appearance16.Image"), Object)
        Appearance4.ImageHAlign = Infragistics.Win.HAlign.Center
        Appearance4.ImageVAlign = Infragistics.Win.VAlign.Middle
        StatusBarMain_Panel3.Appearance = Appearance4
        StatusBarMain_Panel3.Key = "connectionYellow"
        StatusBarMain_Panel3.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.[Automatic]
        StatusBarMain_Panel3.ToolTipText = "Connection to Internet is limited or network is metered. "
        StatusBarMain_Panel3.Visible = False
        StatusBarMain_Panel4.AccessibleName = ""
        Appearance5.Image = CType(resources.GetObject("Appearance17.Image"), Object)
        Appearance5.ImageHAlign = Infragistics.Win.HAlign.Center
        Appearance5.ImageVAlign = Infragistics.Win.VAlign.Middle
        StatusBarMain_Panel4.Appearance = Appearance5
        StatusBarMain_Panel4.Key = "connectionRed"
        StatusBarMain_Panel4.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.[Automatic]
        StatusBarMain_Panel4.ToolTipText = "Connection to Internet is limited: metered or unavailable "
        StatusBarMain_Panel4.Visible = False
        StatusBarMain_Panel5.AccessibleDescription = ""
        Appearance6.BackColor = System.Drawing.Color.Red
        Appearance6.BackColor2 = System.Drawing.Color.Yellow
        Appearance6.BackColorAlpha = Infragistics.Win.Alpha.Transparent
        Appearance6.BackGradientStyle = CType(2, Infragistics.Win.GradientStyle)
        StatusBarMain_Panel5.Appearance = Appearance6
        StatusBarMain_Panel5.Key = "filesSelected"
        StatusBarMain_Panel5.Text = "0 selected"
        StatusBarMain_Panel5.Width = 70
        StatusBarMain_Panel6.AccessibleDescription = ""
        StatusBarMain_Panel6.Key = "filesDownload"
        StatusBarMain_Panel6.Text = "0  to download"
        StatusBarMain_Panel6.Width = 90
        StatusBarMain_Panel7.AccessibleDescription = ""
        StatusBarMain_Panel7.Key = "totalDownloadSize"
        StatusBarMain_Panel7.Text = "0 MB"
        StatusBarMain_Panel7.Width = 60
        StatusBarMain_Panel8.Key = "cboTypeOfDisplay"
        StatusBarMain_Panel8.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.ControlContainer
        StatusBarMain_Panel8.Width = 200
        StatusBarMain_Panel9.AccessibleName = ""
        StatusBarMain_Panel9.Key = "space"
        StatusBarMain_Panel9.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Spring
        StatusBarMain_Panel10.AccessibleName = ""
        StatusBarMain_Panel10.Key = "progressOperation"
        StatusBarMain_Panel10.ProgressBarInfo.Label = "Downloading [Formatted]"
        StatusBarMain_Panel10.ProgressBarInfo.Style = CType(3, Infragistics.Win.UltraWinProgressBar.ProgressBarStyle)
        StatusBarMain_Panel10.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.Progress
        StatusBarMain_Panel10.Visible = False
        StatusBarMain_Panel10.Width = 200
        StatusBarMain_Panel11.AccessibleName = ""
        Appearance7.TextHAlignAsString = "Center"
        StatusBarMain_Panel11.Appearance = Appearance7
        StatusBarMain_Panel11.Key = "buttonCancel"
        StatusBarMain_Panel11.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.Button
        StatusBarMain_Panel11.Text = "Cancel"
        StatusBarMain_Panel11.Visible = False
        StatusBarMain_Panel11.Width = 80
        Appearance8.TextHAlignAsString = "Center"
        Appearance8.TextVAlignAsString = "Middle"
        StatusBarMain_Panel12.Appearance = Appearance8
        StatusBarMain_Panel12.Key = "buttonCancelInstall"
        StatusBarMain_Panel12.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.Button
        StatusBarMain_Panel12.Text = "Cancel"
        StatusBarMain_Panel12.Visible = False
        StatusBarMain_Panel12.Width = 80
        StatusBarMain_Panel13.AccessibleName = ""
        Appearance9.ForeColor = System.Drawing.Color.Black
        Appearance9.TextHAlignAsString = "Center"
        StatusBarMain_Panel13.Appearance = Appearance9
        StatusBarMain_Panel13.Key = "status"
        StatusBarMain_Panel13.Text = "Refreshing data"
        StatusBarMain_Panel13.Width = 200
        StatusBarMain_Panel13.WrapText = Infragistics.Win.DefaultableBoolean.[False]
        Me.StatusBarMain.Panels.AddRange(New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel() {StatusBarMain_Panel0, StatusBarMain_Panel1, StatusBarMain_Panel2, StatusBarMain_Panel3, StatusBarMain_Panel4, StatusBarMain_Panel5, StatusBarMain_Panel6, StatusBarMain_Panel7, StatusBarMain_Panel8, StatusBarMain_Panel9, StatusBarMain_Panel10, StatusBarMain_Panel11, StatusBarMain_Panel12, StatusBarMain_Panel13})
        Me.StatusBarMain.Size = New System.Drawing.Size(967, 27)
        Me.StatusBarMain.TabIndex = 55
        '
        'm_PageDescriptionLabel
        '
        Me.m_PageDescriptionLabel.AutoSize = True
        Me.m_PageDescriptionLabel.BackColor = System.Drawing.Color.Transparent
        Me.m_PageDescriptionLabel.Font = New System.Drawing.Font("Verdana", 8.0!)
        Me.m_PageDescriptionLabel.Location = New System.Drawing.Point(0, 0)
        Me.m_PageDescriptionLabel.Name = "m_PageDescriptionLabel"
        Me.m_PageDescriptionLabel.Size = New System.Drawing.Size(0, 13)
        Me.m_PageDescriptionLabel.TabIndex = 2
        '
        'LabelTitle
        '
        Me.LabelTitle.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelTitle.AutoSize = True
        Me.LabelTitle.BackColor = System.Drawing.Color.Transparent
        Me.LabelTitle.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTitle.Location = New System.Drawing.Point(387, 20)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(147, 23)
        Me.LabelTitle.TabIndex = 1
        Me.LabelTitle.Text = "<set in code>"
        '
        'PanelTitleBar
        '
        Me.PanelTitleBar.BackColor = System.Drawing.Color.White
        Me.PanelTitleBar.Controls.Add(Me.Panel1)
        Me.PanelTitleBar.Controls.Add(Me.ImageRightLogo)
        Me.PanelTitleBar.Controls.Add(Me.ButtonMax)
        Me.PanelTitleBar.Controls.Add(Me.LabelTitle)
        Me.PanelTitleBar.Controls.Add(Me.ButtonClose)
        Me.PanelTitleBar.Controls.Add(Me.m_PageDescriptionLabel)
        Me.PanelTitleBar.Controls.Add(Me.ButtonRestore)
        Me.PanelTitleBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTitleBar.Location = New System.Drawing.Point(0, 0)
        Me.PanelTitleBar.Name = "PanelTitleBar"
        Me.PanelTitleBar.Size = New System.Drawing.Size(967, 62)
        Me.PanelTitleBar.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 61)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(967, 1)
        Me.Panel1.TabIndex = 59
        '
        'ImageRightLogo
        '
        Me.ImageRightLogo.Image = CType(resources.GetObject("ImageRightLogo.Image"), System.Drawing.Image)
        Me.ImageRightLogo.Location = New System.Drawing.Point(6, 0)
        Me.ImageRightLogo.Name = "ImageRightLogo"
        Me.ImageRightLogo.Size = New System.Drawing.Size(132, 64)
        Me.ImageRightLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImageRightLogo.TabIndex = 5
        Me.ImageRightLogo.TabStop = False
        '
        'ButtonMax
        '
        Me.ButtonMax.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Appearance10.Image = "Max32.png"
        Appearance10.ImageHAlign = Infragistics.Win.HAlign.Center
        Appearance10.ImageVAlign = Infragistics.Win.VAlign.Middle
        Appearance10.TextVAlignAsString = "Middle"
        Me.ButtonMax.Appearance = Appearance10
        Me.ButtonMax.AutoSize = True
        Me.ButtonMax.ButtonStyle = CType(4, Infragistics.Win.UIElementButtonStyle)
        Me.ButtonMax.ImageList = Me.imageListButtons
        Me.ButtonMax.Location = New System.Drawing.Point(902, 1)
        Me.ButtonMax.Name = "ButtonMax"
        Me.ButtonMax.Size = New System.Drawing.Size(24, 24)
        Me.ButtonMax.TabIndex = 57
        Me.ButtonMax.TabStop = False
        Me.ButtonMax.UseOsThemes = Infragistics.Win.DefaultableBoolean.[False]
        '
        'imageListButtons
        '
        Me.imageListButtons.ImageStream = CType(resources.GetObject("imageListButtons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imageListButtons.TransparentColor = System.Drawing.Color.Transparent
        Me.imageListButtons.Images.SetKeyName(0, "close32.png")
        Me.imageListButtons.Images.SetKeyName(1, "Max32.png")
        Me.imageListButtons.Images.SetKeyName(2, "restore32.png")
        '
        'ButtonClose
        '
        Me.ButtonClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Appearance11.Image = "close32.png"
        Appearance11.ImageHAlign = Infragistics.Win.HAlign.Center
        Appearance11.ImageVAlign = Infragistics.Win.VAlign.Middle
        Appearance11.TextVAlignAsString = "Middle"
        Me.ButtonClose.Appearance = Appearance11
        Me.ButtonClose.AutoSize = True
        Me.ButtonClose.ButtonStyle = CType(4, Infragistics.Win.UIElementButtonStyle)
        Me.ButtonClose.ImageList = Me.imageListButtons
        Me.ButtonClose.Location = New System.Drawing.Point(937, 1)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(24, 24)
        Me.ButtonClose.TabIndex = 56
        Me.ButtonClose.TabStop = False
        Me.ButtonClose.UseOsThemes = Infragistics.Win.DefaultableBoolean.[False]
        '
        'ButtonRestore
        '
        Me.ButtonRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Appearance12.Image = "restore32.png"
        Appearance12.ImageHAlign = Infragistics.Win.HAlign.Center
        Appearance12.ImageVAlign = Infragistics.Win.VAlign.Middle
        Appearance12.TextVAlignAsString = "Middle"
        Me.ButtonRestore.Appearance = Appearance12
        Me.ButtonRestore.AutoSize = True
        Me.ButtonRestore.ButtonStyle = CType(4, Infragistics.Win.UIElementButtonStyle)
        Me.ButtonRestore.ImageList = Me.imageListButtons
        Me.ButtonRestore.Location = New System.Drawing.Point(902, 1)
        Me.ButtonRestore.Name = "ButtonRestore"
        Me.ButtonRestore.Size = New System.Drawing.Size(24, 24)
        Me.ButtonRestore.TabIndex = 58
        Me.ButtonRestore.TabStop = False
        Me.ButtonRestore.UseOsThemes = Infragistics.Win.DefaultableBoolean.[False]
        '
        'FormUpdater
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(967, 460)
        Me.Controls.Add(Me.pnlWizard)
        Me.Controls.Add(Me.PanelTitleBar)
        Me.Controls.Add(Me.StatusBarMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mainMenu
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(540, 279)
        Me.Name = "FormUpdater"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Check & install updates"
        Me.pnlWizard.ResumeLayout(False)
        Me.pnlWizard.PerformLayout()
        Me.pnlPlugins.ResumeLayout(False)
        Me.tabPlugins.ResumeLayout(False)
        Me.tabpGeneral.ResumeLayout(False)
        Me.menuListview.ResumeLayout(False)
        Me.mainMenu.ResumeLayout(False)
        Me.mainMenu.PerformLayout()
        Me.m_ButtonsBar.ResumeLayout(False)
        Me.m_ButtonsBar.PerformLayout()
        Me.MenuInstallButton.ResumeLayout(False)
        CType(Me.StatusBarMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelTitleBar.ResumeLayout(False)
        Me.PanelTitleBar.PerformLayout()
        CType(Me.ImageRightLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
