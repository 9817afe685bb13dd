Imports System.ComponentModel
Imports Braretix.Win.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EulaForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <DebuggerNonUserCode()> _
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
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EulaForm))
        Me.btnAccept = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.rtbEulaContent = New System.Windows.Forms.RichTextBox()
        Me.btnCancel = New Braretix.Win.Controls.Button()
        Me.pdfEulaContent = New PdfiumViewer.PdfViewer()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAccept
        '
        Me.btnAccept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAccept.Location = New System.Drawing.Point(582, 418)
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.Size = New System.Drawing.Size(100, 23)
        Me.btnAccept.TabIndex = 2
        Me.btnAccept.Text = "I Accept"
        Me.btnAccept.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.pdfEulaContent)
        Me.Panel1.Controls.Add(Me.rtbEulaContent)
        Me.Panel1.Location = New System.Drawing.Point(13, 13)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(775, 396)
        Me.Panel1.TabIndex = 3
        '
        'rtbEulaContent
        '
        Me.rtbEulaContent.DetectUrls = False
        Me.rtbEulaContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbEulaContent.Location = New System.Drawing.Point(0, 0)
        Me.rtbEulaContent.Name = "rtbEulaContent"
        Me.rtbEulaContent.ReadOnly = True
        Me.rtbEulaContent.Size = New System.Drawing.Size(775, 396)
        Me.rtbEulaContent.TabIndex = 0
        Me.rtbEulaContent.Text = ""
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(688, 418)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "I Reject"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'pdfEulaContent
        '
        Me.pdfEulaContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pdfEulaContent.Location = New System.Drawing.Point(0, 0)
        Me.pdfEulaContent.Name = "pdfEulaContent"
        Me.pdfEulaContent.ShowBookmarks = False
        Me.pdfEulaContent.ShowToolbar = False
        Me.pdfEulaContent.Size = New System.Drawing.Size(775, 396)
        Me.pdfEulaContent.TabIndex = 1
        Me.pdfEulaContent.ZoomMode = PdfiumViewer.PdfViewerZoomMode.FitWidth
        '
        'EulaForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.btnAccept)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(816, 489)
        Me.Name = "EulaForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "End User Licence Agreement"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCancel As Braretix.Win.Controls.Button
    Friend WithEvents btnAccept As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents rtbEulaContent As System.Windows.Forms.RichTextBox
    Friend WithEvents pdfEulaContent As PdfiumViewer.PdfViewer
End Class
