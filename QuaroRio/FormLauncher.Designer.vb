<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLauncher
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormLauncher))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.menuSystemIcon = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CheckInstallUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuSystemIcon.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.BalloonTipText = "<sets in constructor>"
        Me.NotifyIcon1.BalloonTipTitle = "<sets in constructor>"
        Me.NotifyIcon1.ContextMenuStrip = Me.menuSystemIcon
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "<sets in constructor>"
        Me.NotifyIcon1.Visible = True
        '
        'menuSystemIcon
        '
        Me.menuSystemIcon.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.menuSystemIcon.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckInstallUpdatesToolStripMenuItem, Me.ShowSettingsToolStripMenuItem, Me.ToolStripMenuItem2, Me.QuitToolStripMenuItem})
        Me.menuSystemIcon.Name = "menuSystemIcon"
        Me.menuSystemIcon.Size = New System.Drawing.Size(183, 76)
        '
        'CheckInstallUpdatesToolStripMenuItem
        '
        Me.CheckInstallUpdatesToolStripMenuItem.Name = "CheckInstallUpdatesToolStripMenuItem"
        Me.CheckInstallUpdatesToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.CheckInstallUpdatesToolStripMenuItem.Text = "<set in constructor>"
        '
        'ShowSettingsToolStripMenuItem
        '
        Me.ShowSettingsToolStripMenuItem.Name = "ShowSettingsToolStripMenuItem"
        Me.ShowSettingsToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.ShowSettingsToolStripMenuItem.Text = "&Settings..."
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(179, 6)
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.QuitToolStripMenuItem.Text = "&Quit"
        '
        'FormLauncher
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(326, 128)
        Me.Enabled = False
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormLauncher"
        Me.Text = "Launcher"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.menuSystemIcon.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents menuSystemIcon As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShowSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents QuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckInstallUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
