Partial Public Class AboutBox

    Private Shared m_IsDebugVersion As Boolean

#Region "Event Handlers"

    ''' <summary>
    ''' Event handler for the "Okay" button that closes the form.
    ''' </summary>
    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Event handler for the form load that set the texts for the form.
    ''' </summary>
    Private Sub AboutBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim AppName As String = Application.ProductName
        If m_IsDebugVersion = True Then
            AppName = AppName & " - DEBUG"
        End If

        ' The internal-use warning shows only when the debug flag is set.
        lblVersionComment.Visible = m_IsDebugVersion

        Me.Text = String.Format("About {0}", AppName)
        lblSoftwareName.Text = AppName
        lblVersion.Text = String.Format("Version: {0}", My.Application.Info.Version.ToString(4))
    End Sub

    ''' <summary>
    ''' Calls to this method only take effect in builds that define DEBUG, so the shared flag
    ''' otherwise keeps its default of False.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub SetDebugVariable()
        m_IsDebugVersion = True
    End Sub

#End Region

End Class
