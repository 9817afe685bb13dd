<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSettings
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormSettings))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.chkAutoStartup = New System.Windows.Forms.CheckBox()
        Me.chkDoNotRemindForUpdates = New System.Windows.Forms.CheckBox()
        Me.chkDownloadOnMetered = New System.Windows.Forms.CheckBox()
        Me.chkCheckOnMetered = New System.Windows.Forms.CheckBox()
        Me.chkUseHttpsConnectionOnly = New System.Windows.Forms.CheckBox()
        Me.cboAutomaticUpdateMode = New System.Windows.Forms.ComboBox()
        Me.cboCheckUpdatesFrequency = New System.Windows.Forms.ComboBox()
        Me.lblFrequency = New System.Windows.Forms.Label()
        Me.lblUpdateMode = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chklstPackages = New System.Windows.Forms.CheckedListBox()
        Me.ToolTipStartup = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkDeleteFilesAfterInstall = New System.Windows.Forms.CheckBox()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 308)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(385, 45)
        Me.Panel1.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(220, 10)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(301, 10)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.TabControl1)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Padding = New System.Windows.Forms.Padding(8, 8, 8, 0)
        Me.Panel2.Size = New System.Drawing.Size(385, 308)
        Me.Panel2.TabIndex = 3
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(369, 300)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkDeleteFilesAfterInstall)
        Me.TabPage1.Controls.Add(Me.chkAutoStartup)
        Me.TabPage1.Controls.Add(Me.chkDoNotRemindForUpdates)
        Me.TabPage1.Controls.Add(Me.chkDownloadOnMetered)
        Me.TabPage1.Controls.Add(Me.chkCheckOnMetered)
        Me.TabPage1.Controls.Add(Me.chkUseHttpsConnectionOnly)
        Me.TabPage1.Controls.Add(Me.cboAutomaticUpdateMode)
        Me.TabPage1.Controls.Add(Me.cboCheckUpdatesFrequency)
        Me.TabPage1.Controls.Add(Me.lblFrequency)
        Me.TabPage1.Controls.Add(Me.lblUpdateMode)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(361, 274)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'chkAutoStartup
        '
        Me.chkAutoStartup.AutoSize = True
        Me.chkAutoStartup.Location = New System.Drawing.Point(20, 197)
        Me.chkAutoStartup.Name = "chkAutoStartup"
        Me.chkAutoStartup.Size = New System.Drawing.Size(217, 17)
        Me.chkAutoStartup.TabIndex = 11
        Me.chkAutoStartup.Text = "Automatically launch at Windows startup"
        Me.chkAutoStartup.UseVisualStyleBackColor = True
        '
        'chkDoNotRemindForUpdates
        '
        Me.chkDoNotRemindForUpdates.AutoSize = True
        Me.chkDoNotRemindForUpdates.Location = New System.Drawing.Point(20, 174)
        Me.chkDoNotRemindForUpdates.Name = "chkDoNotRemindForUpdates"
        Me.chkDoNotRemindForUpdates.Size = New System.Drawing.Size(150, 17)
        Me.chkDoNotRemindForUpdates.TabIndex = 10
        Me.chkDoNotRemindForUpdates.Text = "Do not repeat notifications"
        Me.chkDoNotRemindForUpdates.UseVisualStyleBackColor = True
        '
        'chkDownloadOnMetered
        '
        Me.chkDownloadOnMetered.AutoSize = True
        Me.chkDownloadOnMetered.Location = New System.Drawing.Point(20, 151)
        Me.chkDownloadOnMetered.Name = "chkDownloadOnMetered"
        Me.chkDownloadOnMetered.Size = New System.Drawing.Size(262, 17)
        Me.chkDownloadOnMetered.TabIndex = 9
        Me.chkDownloadOnMetered.Text = "Allow background downloads on metered network"
        Me.chkDownloadOnMetered.UseVisualStyleBackColor = True
        '
        'chkCheckOnMetered
        '
        Me.chkCheckOnMetered.AutoSize = True
        Me.chkCheckOnMetered.Location = New System.Drawing.Point(20, 128)
        Me.chkCheckOnMetered.Name = "chkCheckOnMetered"
        Me.chkCheckOnMetered.Size = New System.Drawing.Size(246, 17)
        Me.chkCheckOnMetered.TabIndex = 8
        Me.chkCheckOnMetered.Text = "Allow background checks on metered network"
        Me.chkCheckOnMetered.UseVisualStyleBackColor = True
        '
        'chkUseHttpsConnectionOnly
        '
        Me.chkUseHttpsConnectionOnly.AutoSize = True
        Me.chkUseHttpsConnectionOnly.Location = New System.Drawing.Point(20, 243)
        Me.chkUseHttpsConnectionOnly.Name = "chkUseHttpsConnectionOnly"
        Me.chkUseHttpsConnectionOnly.Size = New System.Drawing.Size(165, 17)
        Me.chkUseHttpsConnectionOnly.TabIndex = 12
        Me.chkUseHttpsConnectionOnly.Text = "Use HTTPS connection only"
        Me.chkUseHttpsConnectionOnly.UseVisualStyleBackColor = True
        '
        'cboAutomaticUpdateMode
        '
        Me.cboAutomaticUpdateMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAutomaticUpdateMode.FormattingEnabled = True
        Me.cboAutomaticUpdateMode.Items.AddRange(New Object() {"Download and show notification ", "Only show notification"})
        Me.cboAutomaticUpdateMode.Location = New System.Drawing.Point(105, 39)
        Me.cboAutomaticUpdateMode.Name = "cboAutomaticUpdateMode"
        Me.cboAutomaticUpdateMode.Size = New System.Drawing.Size(242, 21)
        Me.cboAutomaticUpdateMode.TabIndex = 1
        '
        'cboCheckUpdatesFrequency
        '
        Me.cboCheckUpdatesFrequency.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCheckUpdatesFrequency.FormattingEnabled = True
        Me.cboCheckUpdatesFrequency.Items.AddRange(New Object() {"Automatically", "Manually"})
        Me.cboCheckUpdatesFrequency.Location = New System.Drawing.Point(105, 76)
        Me.cboCheckUpdatesFrequency.Name = "cboCheckUpdatesFrequency"
        Me.cboCheckUpdatesFrequency.Size = New System.Drawing.Size(242, 21)
        Me.cboCheckUpdatesFrequency.TabIndex = 1
        '
        'lblFrequency
        '
        Me.lblFrequency.AutoSize = True
        Me.lblFrequency.Location = New System.Drawing.Point(17, 79)
        Me.lblFrequency.Name = "lblFrequency"
        Me.lblFrequency.Size = New System.Drawing.Size(82, 13)
        Me.lblFrequency.TabIndex = 2
        Me.lblFrequency.Text = "Check updates:"
        '
        'lblUpdateMode
        '
        Me.lblUpdateMode.AutoSize = True
        Me.lblUpdateMode.Location = New System.Drawing.Point(17, 43)
        Me.lblUpdateMode.Name = "lblUpdateMode"
        Me.lblUpdateMode.Size = New System.Drawing.Size(70, 13)
        Me.lblUpdateMode.TabIndex = 0
        Me.lblUpdateMode.Text = "Check mode:"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label1)
        Me.TabPage2.Controls.Add(Me.chklstPackages)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(361, 274)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Application Groups"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(300, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Unchecked groups will not be shown in ""Show All Files"" mode"
        '
        'chklstPackages
        '
        Me.chklstPackages.CheckOnClick = True
        Me.chklstPackages.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.chklstPackages.FormattingEnabled = True
        Me.chklstPackages.Location = New System.Drawing.Point(3, 42)
        Me.chklstPackages.Name = "chklstPackages"
        Me.chklstPackages.Size = New System.Drawing.Size(355, 229)
        Me.chklstPackages.TabIndex = 2
        '
        'ToolTipStartup
        '
        Me.ToolTipStartup.ShowAlways = True
        '
        'chkDeleteFilesAfterInstall
        '
        Me.chkDeleteFilesAfterInstall.AutoSize = True
        Me.chkDeleteFilesAfterInstall.Location = New System.Drawing.Point(20, 220)
        Me.chkDeleteFilesAfterInstall.Name = "chkDeleteFilesAfterInstall"
        Me.chkDeleteFilesAfterInstall.Size = New System.Drawing.Size(183, 17)
        Me.chkDeleteFilesAfterInstall.TabIndex = 11
        Me.chkDeleteFilesAfterInstall.Text = "Delete setup files after installation"
        Me.chkDeleteFilesAfterInstall.UseVisualStyleBackColor = True
        '
        'FormSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(385, 353)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormSettings"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Settings"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents chkDoNotRemindForUpdates As System.Windows.Forms.CheckBox
    Friend WithEvents chkDownloadOnMetered As System.Windows.Forms.CheckBox
    Friend WithEvents chkCheckOnMetered As System.Windows.Forms.CheckBox
    Friend WithEvents cboAutomaticUpdateMode As System.Windows.Forms.ComboBox
    Friend WithEvents cboCheckUpdatesFrequency As System.Windows.Forms.ComboBox
    Friend WithEvents lblFrequency As System.Windows.Forms.Label
    Friend WithEvents lblUpdateMode As System.Windows.Forms.Label
    Friend WithEvents chkAutoStartup As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseHttpsConnectionOnly As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTipStartup As System.Windows.Forms.ToolTip
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents chklstPackages As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkDeleteFilesAfterInstall As System.Windows.Forms.CheckBox
End Class
