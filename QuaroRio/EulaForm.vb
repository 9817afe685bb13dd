Imports System.IO

Public Class EulaForm

#Region " Declarations "

    Private m_EulaFileList As List(Of String) 'List of EULA files to be displayed sequentially
    Private m_CurrentEulaIndex As Integer     'Index of the actual eula being shown in the list

#End Region

    Public Sub New(eulaFiles As List(Of String))
        MyBase.New

        InitializeComponent()

        m_EulaFileList = eulaFiles
        m_CurrentEulaIndex = 0
        
    End Sub

    'Display the first eula of the list
    Private Sub EulaForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' A null or empty list closes the dialog as Cancel, so the caller never sees it as
        ' accepted.
        If (m_EulaFileList IsNot Nothing AndAlso m_EulaFileList.Count > 0) Then
            DisplayCurrentEula()
        Else 'Should not happen
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If

    End Sub

    'Properly close any opened documents
    Private Sub EulaForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Runs for accept, reject and closing the window alike.
        ClosePdfDocument()

    End Sub

    'If the EULA is accepted, display the next one (if needed) or set this form DialogResult to "OK"
    Private Sub BtnAccept_Click(sender As Object, e As System.EventArgs) Handles btnAccept.Click

        ' Advance before the check, so reaching Count means every file has been accepted and the
        ' dialog returns OK.
        m_CurrentEulaIndex += 1

        'Check if there is more eulas to display
        If (m_CurrentEulaIndex < m_EulaFileList.Count) Then
            DisplayCurrentEula()
        Else
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If

    End Sub

    'If the EULA is rejected, set the DialogResult to "Cancel"
    Private Sub BtnCancel_Click(sender As Object, e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    'Display the eula at the current index:
    '   -Load the file in a textbox or a pdf viewer
    '   -Update the buttons text if needed
    Private Sub DisplayCurrentEula()

        If (m_CurrentEulaIndex < m_EulaFileList.Count) Then
            ' Lower-cased so ".PDF" and ".Rtf" match; any other extension loads nothing and leaves
            ' the previous content on screen.
            Select Case Path.GetExtension(m_EulaFileList(m_CurrentEulaIndex)).ToLower
                Case ".rtf" 'For rtf files, use a RichTextBox
                    Me.pdfEulaContent.Visible = False
                    Me.rtbEulaContent.Visible = True
                    Me.rtbEulaContent.LoadFile(m_EulaFileList(m_CurrentEulaIndex), RichTextBoxStreamType.RichText)

                Case ".pdf" 'For pdf files, use a PdfViewer
                    Me.pdfEulaContent.Visible = True
                    Me.rtbEulaContent.Visible = False
                    ' Dispose the previous PDF before replacing it, since closing the form only
                    ' disposes the document still attached.
                    ClosePdfDocument()
                    Me.pdfEulaContent.Document = PdfiumViewer.PdfDocument.Load(m_EulaFileList(m_CurrentEulaIndex))

            End Select
        Else 'Should not happen
            Me.pdfEulaContent.Visible = False
            Me.rtbEulaContent.Visible = True
        End If

        'Update the text of the accept button
        If (m_EulaFileList.Count > 1) Then
            ' With three files, the second one shows "I Accept (2/3)"; a single file keeps the
            ' designer text.
            Me.btnAccept.Text = String.Format("I Accept ({0}/{1})", m_CurrentEulaIndex + 1, m_EulaFileList.Count)
        End If

    End Sub

    'Properly close the pdf viewer to release resources usage
    Private Sub ClosePdfDocument()
        If (Not Me.pdfEulaContent.Document Is Nothing) Then
            Me.pdfEulaContent.Document.Dispose()
        End If
    End Sub

End Class
