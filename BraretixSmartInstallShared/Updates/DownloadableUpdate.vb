' Defines the contract for updates whose files move to and from a server. Each subclass reports
' its byte size and prepares its own upload, readme upload and download entries. It then records a
' downloaded file, or its readme, through SetDownloadedFileInfo.
Imports Net = Braretix.SmartInstall.Shared.Net

Namespace Updates
    Public MustInherit Class DownloadableUpdate
        Inherits UpdateBase

#Region "Constructors"

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(node As Xml.XmlNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Properties"

        Public MustOverride Property UpdateSize As Long

        ''' <summary>
        ''' Defaults to UpdateSize. Subclasses that carry extra files can override it to include
        ''' them. VersionedUpdate.FindDifferences compares this total rather than UpdateSize.
        ''' </summary>
        Public Overridable ReadOnly Property TotalUpdateSize() As Long
            Get
                Return UpdateSize
            End Get
        End Property

#End Region

#Region "Methods"

        Public MustOverride Function SetupUpload(ByVal uploadFileList As List(Of Braretix.Shared.Net.UploadFileInfo), ByVal uploadUsername As String, ByVal uploadPassword As String, ByVal projectDirectory As String) As Boolean
        Public MustOverride Function SetupReadmeUpload(ByVal uploadFileList As List(Of Braretix.Shared.Net.UploadFileInfo), ByVal uploadUsername As String, ByVal uploadPassword As String, ByVal projectDirectory As String) As Boolean
        Public MustOverride Function SetupDownload(ByVal transferManager As Net.WebManager, ByVal localDownloadPath As String, ByVal projectDirectory As String) As Boolean
        Public MustOverride Function SetDownloadedFileInfo(ByVal localFilename As String, ByVal isReadmeFile As Boolean) As Boolean
        Public MustOverride Sub GetFileSizeFromServer(ByVal localUpdate As DownloadableUpdate, ByVal projectDirectory As String)

#End Region

    End Class
End Namespace
