' Stand-in for PdfiumViewer (PdfDocument, PdfViewer, PdfViewerZoomMode), a third-party package
' that can't be had here. It is a PDF renderer, and no renderer is rebuilt here: the viewer shows
' the loaded document's name and page count instead of its pages.

Namespace PdfiumViewer

    ''' <summary>
    ''' A PDF file loaded for a viewer.
    ''' </summary>
    Public Class PdfDocument
        Implements IDisposable

        Private Sub New(fileName As String, pageCount As Integer)
            Me.FileName = fileName
            Me.PageCount = pageCount
        End Sub

        Friend ReadOnly Property FileName As String
        Friend ReadOnly Property PageCount As Integer

        ''' <summary>
        ''' Reads the file; throws InvalidDataException when it doesn't start with a PDF header.
        ''' Pages are counted by their "/Type /Page" objects, so pages kept in compressed object
        ''' streams are not counted.
        ''' </summary>
        Public Shared Function Load(path As String) As PdfDocument
            Dim content As String = Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(path))
            If Not content.StartsWith("%PDF-", StringComparison.Ordinal) Then
                Throw New InvalidDataException(String.Format("{0} is not a PDF file.", path))
            End If
            Return New PdfDocument(path, Regex.Matches(content, "/Type\s*/Page(?![A-Za-z])").Count)
        End Function

        ''' <summary>
        ''' The file is read whole by Load, so nothing is held open.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Enum PdfViewerZoomMode
        FitHeight
        FitWidth
        FitBest
    End Enum

    ''' <summary>
    ''' Shows which document is loaded (its name and page count).
    ''' </summary>
    Public Class PdfViewer
        Inherits UserControl

        Private ReadOnly m_Label As New System.Windows.Forms.Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        Private m_Document As PdfDocument

        Public Sub New()
            Me.Controls.Add(m_Label)
        End Sub

        Public Property Document As PdfDocument
            Get
                Return m_Document
            End Get
            Set(value As PdfDocument)
                m_Document = value
                m_Label.Text = If(value Is Nothing, "", String.Format("{0}{1}{2} page(s)", Path.GetFileName(value.FileName), Environment.NewLine, value.PageCount))
            End Set
        End Property

        Public Property ShowBookmarks As Boolean
        Public Property ShowToolbar As Boolean
        Public Property ZoomMode As PdfViewerZoomMode

    End Class

End Namespace
