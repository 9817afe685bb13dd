''' <summary>
''' A small window near the mouse that shows an update's description with its link.
''' </summary>
Public Class UpdateDescription
    Inherits Form

    Friend WithEvents UltraFormattedLinkLabel1 As New Infragistics.Win.FormattedLinkLabel.UltraFormattedLinkLabel With {.Dock = DockStyle.Fill}

    Public Sub New()
        Me.Text = "What's New?"
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.StartPosition = FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.Size = New Size(260, 70)
        Me.Controls.Add(UltraFormattedLinkLabel1)
    End Sub

    Public Property Description As String
        Get
            Return CStr(UltraFormattedLinkLabel1.Value)
        End Get
        Set(value As String)
            UltraFormattedLinkLabel1.Value = value
        End Set
    End Property

End Class
