' Tracks the download of one DownloadableUpdate and mirrors its progress in a WinForms ProgressBar
' created for each instance. The constructor takes the name and size from the update. Assigning
' TransferInfo rescales the bar and raises DownloadPropertyChanged, and changes to Cancelled and
' Completed raise the same event. IsSuccessful and IsDownloading derive the overall state from
' Completed, Cancelled and the last TransferInfo.
Imports System.Windows.Forms

Namespace Updates

    Public Class FileDownloadInfo

#Region "Constructors"

        Public Sub New([file] As DownloadableUpdate)
            m_File = [file]
            m_ProgressBar = New ProgressBar
            m_IsReadmeFile = False

            m_Filename = [file].UpdateName
            m_FileSize = [file].UpdateSize
            ' A size of zero or less leaves the bar at its default maximum until a positive size
            ' is assigned.
            If m_FileSize > 0 Then SetProgressBarMaximum(m_FileSize)
        End Sub

#End Region

#Region "Properties"

        Private m_File As DownloadableUpdate
        Public ReadOnly Property File As DownloadableUpdate
            Get
                Return Me.m_File
            End Get
        End Property

        Private m_Filename As String
        Public Property Filename() As String
            Get
                Return m_Filename
            End Get
            Set(ByVal value As String)
                m_Filename = value
            End Set
        End Property

        Private m_FileSize As Long
        Public Property FileSize() As Long
            Get
                Return m_FileSize
            End Get
            Set(ByVal value As Long)
                m_FileSize = value
                ' Changing the size rescales the bar but raises no DownloadPropertyChanged event.
                If m_FileSize > 0 Then SetProgressBarMaximum(m_FileSize)
            End Set
        End Property

        Private m_Cancelled As Boolean
        Public Property Cancelled() As Boolean
            Get
                Return m_Cancelled
            End Get
            Set(ByVal value As Boolean)
                m_Cancelled = value
                RaiseEvent DownloadPropertyChanged(Me, System.EventArgs.Empty)
            End Set
        End Property

        Private m_IsReadmeFile As Boolean
        Public Property IsReadmeFile() As Boolean
            Get
                Return m_IsReadmeFile
            End Get
            Set(ByVal value As Boolean)
                m_IsReadmeFile = value
            End Set
        End Property

        Private m_TransferInfo As Braretix.Shared.Net.FileTransferInfoEventArgs
        Public Property TransferInfo() As Braretix.Shared.Net.FileTransferInfoEventArgs
            Get
                Return Me.m_TransferInfo
            End Get
            Set(ByVal value As Braretix.Shared.Net.FileTransferInfoEventArgs)
                ' The value must not be Nothing, because its byte counts are read right away. A
                ' TotalBytes of zero keeps the previous bar maximum.
                Me.m_TransferInfo = value
                If Me.m_TransferInfo.TotalBytes > 0 Then SetProgressBarMaximum(Me.m_TransferInfo.TotalBytes)
                If Me.m_TransferInfo.BytesTransferred > 0 Then SetProgressBarValue(Me.m_TransferInfo.BytesTransferred, Me.m_TransferInfo.TotalBytes)
                RaiseEvent DownloadPropertyChanged(Me, System.EventArgs.Empty)
            End Set
        End Property

        Private m_Completed As Boolean
        Public Property Completed() As Boolean
            Get
                Return Me.m_Completed
            End Get
            Set(ByVal value As Boolean)
                Me.m_Completed = value
                RaiseEvent DownloadPropertyChanged(Me, System.EventArgs.Empty)
            End Set
        End Property

        Private m_ProgressBar As ProgressBar
        Public ReadOnly Property ProgressBar As ProgressBar
            Get
                Return Me.m_ProgressBar
            End Get
        End Property

        Public Event DownloadPropertyChanged(sender As Object, e As EventArgs)

#End Region

#Region "Methods"

        ''' <summary>
        ''' ProgressBar.Maximum is an Integer, so sizes above Integer.MaxValue are clamped. For
        ''' example, a 4 GiB file gets Maximum 2,147,483,647.
        ''' </summary>
        Private Sub SetProgressBarMaximum(totalBytes As Long)
            If totalBytes <= Integer.MaxValue Then
                m_ProgressBar.Maximum = CInt(totalBytes)
            Else
                m_ProgressBar.Maximum = Integer.MaxValue
            End If
        End Sub

        ''' <summary>
        ''' Maps the byte ratio onto the bar's range using floating-point division. With Maximum
        ''' 1,000, 250 of 1,000 bytes gives 250, and half of a clamped 4 GiB file gives about
        ''' 1,073,741,824. Results outside 0 to Maximum are ignored and leave the bar unchanged.
        ''' </summary>
        Private Sub SetProgressBarValue(bytesTransferred As Long, totalBytes As Long)
            If totalBytes > 0 Then
                Dim percentage As Integer = CInt((bytesTransferred / totalBytes) * m_ProgressBar.Maximum)
                If percentage >= 0 AndAlso percentage <= m_ProgressBar.Maximum Then
                    m_ProgressBar.Value = percentage
                End If
            End If
        End Sub

        ''' <summary>
        ''' Success needs Completed plus an exact byte match against FileSize. For example, 500 of
        ''' 500 bytes passes, and 499 of 500 fails.
        ''' </summary>
        Public Function IsSuccessful() As Boolean
            If m_Completed AndAlso m_TransferInfo IsNot Nothing Then
                Return m_TransferInfo.BytesTransferred = m_FileSize
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns False until the first TransferInfo is assigned, and again once the download is
        ''' completed or cancelled.
        ''' </summary>
        Public Function IsDownloading() As Boolean
            If m_TransferInfo IsNot Nothing AndAlso Not m_Completed AndAlso Not m_Cancelled Then
                Return True
            Else
                Return False
            End If
        End Function

#End Region

    End Class

End Namespace
