' Stand-in for Braretix.Shared.Net (TransferFileInfo, DownloadFileInfo, UploadFileInfo and the
' transfer event arguments), the maker's helper library, which can't be had here. Written from its
' callers in the library and the program.
Namespace Braretix.Shared.Net

    ''' <summary>
    ''' One file of a transfer batch: the local file, the remote Uri and how the transfer treats it.
    ''' </summary>
    Public MustInherit Class TransferFileInfo

        Private m_FileSize As Long

        Protected Sub New(localFileName As String, remoteFileUri As Uri, credentials As System.Net.NetworkCredential, overwriteExistingFile As Boolean)
            Me.LocalFileName = localFileName
            Me.RemoteFileUri = remoteFileUri
            Me.Credentials = credentials
            Me.OverwriteExistingFile = overwriteExistingFile
        End Sub

        Public ReadOnly Property LocalFileName As String

        Public ReadOnly Property RemoteFileUri As Uri

        Public ReadOnly Property Credentials As System.Net.NetworkCredential

        ''' <summary>
        ''' When False, a file already at the destination is skipped instead of transferred.
        ''' </summary>
        Public Property OverwriteExistingFile As Boolean

        Public Property SkipFile As Boolean

        ''' <summary>
        ''' Asks for the destination folder to be created when it is missing.
        ''' </summary>
        Public Property CreateFolder As Boolean

        Public Property Tag As Object

        ''' <summary>
        ''' Size in bytes: 0 while unknown, -1 when looking it up failed.
        ''' </summary>
        Public ReadOnly Property FileSize As Long
            Get
                Return Me.m_FileSize
            End Get
        End Property

        Public Sub SetFileSize(size As Long)
            Me.m_FileSize = size
        End Sub

        ''' <summary>
        ''' True when both ends are given and the size is known, so it can count in a batch total.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Me.RemoteFileUri IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.LocalFileName) AndAlso Me.m_FileSize >= 0
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A file to fetch from RemoteFileUri into LocalFileName.
    ''' </summary>
    Public Class DownloadFileInfo
        Inherits TransferFileInfo

        Public Sub New(localFileName As String, remoteFileUri As Uri, credentials As System.Net.NetworkCredential, Optional overwriteExistingFile As Boolean = True)
            MyBase.New(localFileName, remoteFileUri, credentials, overwriteExistingFile)
        End Sub

        Public Sub New(localFileName As String, remoteFileUri As Uri, overwriteExistingFile As Boolean)
            MyBase.New(localFileName, remoteFileUri, Nothing, overwriteExistingFile)
        End Sub

    End Class

    ''' <summary>
    ''' A file to send from LocalFileName to RemoteFileUri.
    ''' </summary>
    Public Class UploadFileInfo
        Inherits TransferFileInfo

        Public Sub New(localFileName As String, remoteFileUri As Uri, credentials As System.Net.NetworkCredential, overwriteExistingFile As Boolean)
            MyBase.New(localFileName, remoteFileUri, credentials, overwriteExistingFile)
        End Sub

    End Class

    ''' <summary>
    ''' Progress of one file (File set) or of a whole batch (File Nothing).
    ''' </summary>
    Public Class FileTransferInfoEventArgs
        Inherits EventArgs

        Public Sub New(file As TransferFileInfo, totalBytes As Long, bytesTransferred As Long, transferSpeed As Integer)
            Me.File = file
            Me.TotalBytes = totalBytes
            Me.BytesTransferred = bytesTransferred
            Me.TransferSpeed = transferSpeed
        End Sub

        Public ReadOnly Property File As TransferFileInfo

        Public ReadOnly Property TotalBytes As Long

        Public ReadOnly Property BytesTransferred As Long

        ''' <summary>
        ''' Bytes per second at the time of the event.
        ''' </summary>
        Public ReadOnly Property TransferSpeed As Integer

    End Class

    ''' <summary>
    ''' The error that stopped the transfer of File.
    ''' </summary>
    Public Class TransferErrorEventArgs
        Inherits EventArgs

        Public Sub New([error] As Exception, file As TransferFileInfo)
            Me.Error = [error]
            Me.File = file
        End Sub

        Public ReadOnly Property [Error] As Exception

        Public ReadOnly Property File As TransferFileInfo

    End Class

End Namespace
