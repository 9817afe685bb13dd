' Runs a queued batch of file downloads and uploads one file at a time through a single shared web
' client, reporting each stage through events. StartTransfer, StartTransferSync and TransferAsync
' all enter InternalStartTransfer, which sizes every file, flags skips and totals the bytes, then
' hands each queued file to ManageFileTransfer, which routes it to DownloadFile or UploadFile. In
' asynchronous mode the loop blocks on an AutoResetEvent after each file until a completion
' handler, an error path, the skip path or CancelTransfer sets it. Progress handlers add per-file
' deltas into one shared byte counter, which a timer turns into a bytes-per-second speed. Events
' pass through SignalEvent, which can marshal them onto an ISynchronizeInvoke target, and FTP
' upload folders are found by parsing directory listings with regular expressions before missing
' ones are created.
Imports Braretix.[Shared].Net
Imports System.Web
Imports System.IO

Namespace Net

  Public Class WebManager

    ''' <summary>
    ''' Period of the speed timer, so CurrentTransferSpeed is recomputed about every 2.5 seconds
    ''' while a file is moving.
    ''' </summary>
    Private Const SpeedRefreshMilliseconds As Integer = 2500

    ''' <summary>
    ''' One client serves every file in the batch, so only one transfer runs at a time; credentials
    ''' and cache policy are reassigned per file, and the handlers below are bound to its progress
    ''' and completion events.
    ''' </summary>
    Private WithEvents m_Client As New DcWebClient
    ''' <summary>
    ''' Caller-filled list that each start re-reads to build the queue; it is handed out by
    ''' reference through Files.
    ''' </summary>
    Private m_Files As New List(Of TransferFileInfo)
    Private m_CurrentTransferSpeed As Integer
    ''' <summary>
    ''' Rebuilt at every start; clearing it is how CancelTransfer and error handling stop the loop
    ''' after the current file.
    ''' </summary>
    Private m_PendingFiles As Queue(Of TransferFileInfo)
    ''' <summary>
    ''' Files that finished successfully in this batch, matched by RemoteFileUri when
    ''' PreventDuplicateTransfers is on.
    ''' </summary>
    Private m_CompletedFiles As New List(Of TransferFileInfo)
    Private m_ContinueTranferOnError As Boolean
    Private m_TotalBytesToTransfer As Long
    ''' <summary>
    ''' Batch byte counter shared by downloads and uploads; skipped files add their full size here
    ''' so batch progress can reach the total.
    ''' </summary>
    Private m_TotalBytesReceived As Long
    ''' <summary>
    ''' Cumulative bytes already counted for the current file, so each progress callback adds only
    ''' the new part; reset to 0 per file in ManageFileTransfer.
    ''' </summary>
    Private m_LastBytesFileReceived As Long
    Private WithEvents m_SpeedTimer As New System.Timers.Timer

    ''' <summary>
    ''' Time and byte count at the previous speed sample; EnableSpeedUpdate and each timer tick
    ''' reset them.
    ''' </summary>
    Private m_LastSpeedUpdate As DateTime
    Private m_LastSpeedUpdateByteCount As Long
    Private m_SynchronizationObject As ComponentModel.ISynchronizeInvoke
    ''' <summary>
    ''' Minimum milliseconds between progress events; 0 raises them on every client callback.
    ''' </summary>
    Private m_ProgressUpdateInterval As Integer
    ''' <summary>
    ''' Starts at Date.MinValue, so the first progress callback of a run always passes the throttle.
    ''' </summary>
    Private m_LastProgressUpdate As DateTime
    Private m_CreateFolderIfNotExist As Boolean = True
    ''' <summary>
    ''' Set by each start method; chooses the async client calls and the wait-handle handshake over
    ''' blocking calls.
    ''' </summary>
    Private m_IsAsynchronous As Boolean
    ''' <summary>
    ''' Created per asynchronous batch and only then; every path that ends a file in async mode must
    ''' set it, or the loop in InternalStartTransfer would wait forever.
    ''' </summary>
    Private m_WaitHandle As System.Threading.AutoResetEvent
    Private m_PreventDuplicateTransfers As Boolean = True
    ''' <summary>
    ''' FTP folder URIs already confirmed or created in this batch, so later uploads to the same
    ''' folders skip the listing and creation requests; cleared at each start.
    ''' </summary>
    Private m_ValidRemoteFtpFolders As New List(Of Uri)
    ''' <summary>
    ''' When set, downloads use a no-store cache policy and get a unique query parameter.
    ''' </summary>
    Private m_noCache As Boolean

    Public Event BatchOperationStarted(sender As Object, e As FileTransferInfoEventArgs)
    Public Event BatchOperationProgress(sender As Object, e As FileTransferInfoEventArgs)
    Public Event BatchOperationCompleted(sender As Object, e As FileTransferInfoEventArgs)
    Public Event FileDownloadStarted(sender As Object, e As FileTransferInfoEventArgs)
    Public Event FileDownloadProgress(sender As Object, e As FileTransferInfoEventArgs)
    Public Event FileDownloadCompleted(sender As Object, e As FileTransferInfoEventArgs)
    Public Event FileUploadStarted(sender As Object, e As FileTransferInfoEventArgs)
    Public Event FileUploadProgress(sender As Object, e As FileTransferInfoEventArgs)
    Public Event FileUploadCompleted(sender As Object, e As FileTransferInfoEventArgs)
    Public Event TransferError(sender As Object, e As TransferErrorEventArgs)

    ''' <summary>
    ''' The speed timer is configured but left off until the first EnableSpeedUpdate call at batch
    ''' start.
    ''' </summary>
    Public Sub New(Optional ByVal noCache As Boolean = False)
      MyBase.New()
      m_SpeedTimer.Interval = SpeedRefreshMilliseconds
      m_SpeedTimer.Enabled = False

      m_noCache = noCache
    End Sub

    ''' <summary>
    ''' Callers add DownloadFileInfo or UploadFileInfo items here before starting; other types are
    ''' neither transferred nor reported.
    ''' </summary>
    Public ReadOnly Property Files As List(Of TransferFileInfo)
      Get
        Return m_Files
      End Get
    End Property

    Public Property ContinueTransferOnError As Boolean
      Get
        Return m_ContinueTranferOnError
      End Get
      Set(ByVal value As Boolean)
        m_ContinueTranferOnError = value
      End Set
    End Property

    Public Property SynchronizeObject() As ComponentModel.ISynchronizeInvoke
      Get
        Return m_SynchronizationObject
      End Get

      Set(ByVal Value As ComponentModel.ISynchronizeInvoke)
        m_SynchronizationObject = Value
      End Set
    End Property

    Public Property ProgressUpdateInterval As Integer
      Get
        Return m_ProgressUpdateInterval
      End Get
      Set(ByVal value As Integer)
        m_ProgressUpdateInterval = value
      End Set
    End Property

    Public Property CreateFolderIfNotExist As Boolean
      Get
        Return m_CreateFolderIfNotExist
      End Get
      Set(ByVal value As Boolean)
        m_CreateFolderIfNotExist = value
      End Set
    End Property

    ''' <summary>
    ''' Bytes per second from the latest timer tick; 0 until the first tick of the object's life.
    ''' </summary>
    Public ReadOnly Property CurrentTransferSpeed As Integer
      Get
        Return m_CurrentTransferSpeed
      End Get
    End Property

    ''' <summary>
    ''' Applies only to the shared client; the separate FTP and size requests built by the shared
    ''' functions below do not get this proxy set here.
    ''' </summary>
    Public Property Proxy() As System.Net.IWebProxy
      Get
        Return m_Client.Proxy
      End Get
      Set(ByVal value As System.Net.IWebProxy)
        m_Client.Proxy = value
      End Set
    End Property

    Public Property PreventDuplicateTransfers As Boolean
      Get
        Return m_PreventDuplicateTransfers
      End Get
      Set(ByVal value As Boolean)
        m_PreventDuplicateTransfers = value
      End Set
    End Property

    ''' <summary>
    ''' Returns at once and runs the batch on a background thread, which does not keep the process
    ''' alive on exit.
    ''' </summary>
    Public Overridable Sub StartTransfer()
      m_IsAsynchronous = True
      Dim transferThread As New Threading.Thread(AddressOf InternalStartTransfer)
      transferThread.IsBackground = True
      transferThread.Start()
    End Sub

    ''' <summary>
    ''' Runs the batch on the caller's thread with blocking client calls; upload failures always
    ''' propagate to the caller, and download failures propagate unless ContinueTransferOnError is
    ''' set.
    ''' </summary>
    Public Overridable Sub StartTransferSync()
      m_IsAsynchronous = False
      InternalStartTransfer()
    End Sub

    ''' <summary>
    ''' An empty file list returns before any event is raised, so neither BatchOperationStarted nor
    ''' BatchOperationCompleted fires.
    ''' </summary>
    Private Sub InternalStartTransfer()
      If m_Files.Count = 0 Then Return
      m_PendingFiles = New Queue(Of TransferFileInfo)
      m_CompletedFiles.Clear()
      m_ValidRemoteFtpFolders.Clear()
      m_TotalBytesReceived = 0
      m_LastSpeedUpdateByteCount = 0
      For Each item As TransferFileInfo In m_Files
        ' A size of 0 counts as unknown and costs a network or disk lookup per file; a failed
        ' lookup stores -1.
        If item.FileSize = 0 Then
          item.SetFileSize(WebManager.GetSourceFileSize(item))
        End If
        ' Cleared at each run so a skip flag from an earlier run or an earlier duplicate does not
        ' carry over.
        item.SkipFile = False
        ' For uploads this existence test is a remote size request, so a reachable remote file is
        ' left untouched.
        If item.OverwriteExistingFile = False AndAlso IsDestinationFileExists(item) Then
          item.SkipFile = True
        End If
        m_PendingFiles.Enqueue(item)
      Next
      ' The total is read after the queue is built because ReadTotalBytesToTransfer sums
      ' m_PendingFiles, not m_Files.
      ReadTotalBytesToTransfer()
      SignalEvent(TransferEventType.BatchOperationStarted, New FileTransferInfoEventArgs(Nothing, m_TotalBytesToTransfer, 0, 0))
      EnableSpeedUpdate()
      If m_IsAsynchronous Then
        ' A fresh unsignaled event per batch, so a signal left over from a cancelled run cannot
        ' release the first wait.
        m_WaitHandle = New System.Threading.AutoResetEvent(False)
      End If
      While m_PendingFiles.Count > 0
        Dim currentFileInfo As TransferFileInfo = m_PendingFiles.Dequeue
        ManageFileTransfer(currentFileInfo)
        If m_IsAsynchronous Then
          ' Blocks until the current file's async completion, error handling, skip path or a
          ' cancel sets the handle.
          m_WaitHandle.WaitOne()
        End If

      End While
      ' Reached after normal completion and after a cancel alike, so BatchOperationCompleted also
      ' fires for a cancelled batch, carrying the last sampled speed.
      m_SpeedTimer.Enabled = False
      SignalEvent(TransferEventType.BatchOperationCompleted, New FileTransferInfoEventArgs(Nothing, m_TotalBytesToTransfer, m_TotalBytesReceived, m_CurrentTransferSpeed))
    End Sub

    ''' <summary>
    ''' Drains the already built queue on the current thread with no wait between files.
    ''' </summary>
    Private Sub ProcessSynchronousTransfer()
      While m_PendingFiles.Count > 0
        Dim currentFileInfo As TransferFileInfo = m_PendingFiles.Dequeue
        ManageFileTransfer(currentFileInfo)
      End While
    End Sub

    ''' <summary>
    ''' In async mode it aborts the in-flight client call and wakes the waiting loop; in every mode
    ''' it empties the queue, so the loop ends once the current file returns.
    ''' </summary>
    Public Overridable Sub CancelTransfer()
      If m_IsAsynchronous Then
        Try
          ' The client may already be disposed when cancelling during shutdown, so that exception
          ' is ignored.
          m_Client.CancelAsync()
        Catch ex As ObjectDisposedException
          'Proceed
        End Try
        If m_WaitHandle IsNot Nothing Then
          m_WaitHandle.Set()
        End If
      End If
      If m_PendingFiles IsNot Nothing Then
        m_PendingFiles.Clear()
      End If
    End Sub

    Protected Overridable Sub ManageFileTransfer(ByVal fileToTransfer As TransferFileInfo)
      ' Resets the per-file baseline before the first progress callback of this file.
      m_LastBytesFileReceived = 0
      If m_PreventDuplicateTransfers Then
        For Each item As TransferFileInfo In m_CompletedFiles
          ' Uri equality decides duplicates; only successfully completed files count, so a failed
          ' file can be retried by a later entry with the same URI.
          If item.RemoteFileUri.Equals(fileToTransfer.RemoteFileUri) Then
            fileToTransfer.SkipFile = True
            Exit For
          End If
        Next
      End If
      ' A skipped file is reported as fully completed and its size is added to the batch counter,
      ' so batch progress stays consistent with the total; no client call is made, so the wait
      ' handle is set here directly.
      If fileToTransfer.SkipFile = True Then
        Dim fi As New FileTransferInfoEventArgs(fileToTransfer, fileToTransfer.FileSize, fileToTransfer.FileSize, m_CurrentTransferSpeed)
        If TypeOf fileToTransfer Is DownloadFileInfo Then
          SignalEvent(TransferEventType.FileDownloadCompleted, fi)
        ElseIf TypeOf fileToTransfer Is UploadFileInfo Then
          SignalEvent(TransferEventType.FileUploadCompleted, fi)
        End If
        m_TotalBytesReceived += fileToTransfer.FileSize
        fi = New FileTransferInfoEventArgs(fileToTransfer, m_TotalBytesToTransfer, m_TotalBytesReceived, m_CurrentTransferSpeed)
        SignalEvent(TransferEventType.BatchOperationProgress, fi)
        If m_IsAsynchronous Then m_WaitHandle.Set()
      ElseIf TypeOf fileToTransfer Is DownloadFileInfo Then
        DownloadFile(fileToTransfer)
      ElseIf TypeOf fileToTransfer Is UploadFileInfo Then
        UploadFile(fileToTransfer)
      End If
    End Sub

    Private Sub m_Client_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles m_Client.DownloadProgressChanged
      ' BytesReceived is cumulative for the file, so only the delta is added: callbacks at 1000
      ' then 2500 bytes add 1000 and then 1500.
      m_TotalBytesReceived += (e.BytesReceived - m_LastBytesFileReceived)
      m_LastBytesFileReceived = e.BytesReceived
      ' Restarts the speed timer after the previous file's completion stopped it.
      EnableSpeedUpdate()
      Dim fileInfo As TransferFileInfo = CType(e.UserState, TransferFileInfo)

      ' With an interval of 500, callbacks 200 ms apart raise events at most every third callback;
      ' the per-file event carries the file size, the batch event the batch totals.
      If m_ProgressUpdateInterval = 0 OrElse DateTime.Now.Subtract(m_LastProgressUpdate).TotalMilliseconds >= m_ProgressUpdateInterval Then
        Dim fi As New FileTransferInfoEventArgs(fileInfo, fileInfo.FileSize, e.BytesReceived, m_CurrentTransferSpeed)
        SignalEvent(TransferEventType.FileDownloadProgress, fi)
        fi = New FileTransferInfoEventArgs(fileInfo, m_TotalBytesToTransfer, m_TotalBytesReceived, m_CurrentTransferSpeed)
        SignalEvent(TransferEventType.BatchOperationProgress, fi)
        m_LastProgressUpdate = DateTime.Now
      End If

    End Sub

    Private Sub m_Client_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles m_Client.DownloadFileCompleted
      Try
        ' Stops speed sampling between files; the next file's first progress callback restarts it
        ' with a fresh baseline.
        DisableSpeedUpdate()
        If e.Error IsNot Nothing Then
          If m_ContinueTranferOnError = False Then
            CancelTransfer()
          End If

          ' UserState is the TransferFileInfo passed as the state argument to DownloadFileAsync,
          ' so the failing file is known without shared state.
          Dim ea As New TransferErrorEventArgs(e.Error, CType(e.UserState, TransferFileInfo))
          SignalEvent(TransferEventType.TransferError, ea)
        Else
          Dim info As TransferFileInfo = CType(e.UserState, TransferFileInfo)
          Dim fi As New FileTransferInfoEventArgs(info, info.FileSize, m_LastBytesFileReceived, m_CurrentTransferSpeed)
          ' Recorded before the completion event so duplicate detection sees it for every later
          ' queued file.
          m_CompletedFiles.Add(info)
          SignalEvent(TransferEventType.FileDownloadCompleted, fi)
        End If
      Finally
        ' Set on success and failure alike, so the loop moves on or, after a cancel has emptied
        ' the queue, exits.
        m_WaitHandle.Set()
      End Try
    End Sub

    Private Sub m_Client_UploadProgressChanged(ByVal sender As Object, ByVal e As System.Net.UploadProgressChangedEventArgs) Handles m_Client.UploadProgressChanged
      ' Uploads reuse the same per-file and batch counters, adding the delta of the cumulative
      ' BytesSent.
      m_TotalBytesReceived += (e.BytesSent - m_LastBytesFileReceived)
      m_LastBytesFileReceived = e.BytesSent
      EnableSpeedUpdate()
      Dim fileInfo As TransferFileInfo = CType(e.UserState, TransferFileInfo)

      If m_ProgressUpdateInterval = 0 OrElse DateTime.Now.Subtract(m_LastProgressUpdate).TotalMilliseconds >= m_ProgressUpdateInterval Then
        Dim fi As New FileTransferInfoEventArgs(fileInfo, fileInfo.FileSize, e.BytesSent, m_CurrentTransferSpeed)
        SignalEvent(TransferEventType.FileUploadProgress, fi)
        fi = New FileTransferInfoEventArgs(fileInfo, m_TotalBytesToTransfer, m_TotalBytesReceived, m_CurrentTransferSpeed)
        SignalEvent(TransferEventType.BatchOperationProgress, fi)
        m_LastProgressUpdate = DateTime.Now
      End If

    End Sub

    Private Sub m_Client_UploadFileCompleted(ByVal sender As Object, ByVal e As System.Net.UploadFileCompletedEventArgs) Handles m_Client.UploadFileCompleted
      Try
        DisableSpeedUpdate()
        If e.Error IsNot Nothing Then
          If m_ContinueTranferOnError = False Then
            CancelTransfer()
          End If
          Dim ea As New TransferErrorEventArgs(e.Error, CType(e.UserState, TransferFileInfo))
          SignalEvent(TransferEventType.TransferError, ea)
        Else
          Dim info As TransferFileInfo = CType(e.UserState, TransferFileInfo)
          ' The completed byte count is the last BytesSent reported by a progress callback.
          Dim fi As New FileTransferInfoEventArgs(info, info.FileSize, m_LastBytesFileReceived, m_CurrentTransferSpeed)
          m_CompletedFiles.Add(info)
          SignalEvent(TransferEventType.FileUploadCompleted, fi)
        End If
      Finally
        ' Like the download handler, always releases the waiting loop.
        m_WaitHandle.Set()
      End Try
    End Sub

    ''' <summary>
    ''' Raises FileDownloadStarted before any work, so listeners see a start even for a file that
    ''' fails at once.
    ''' </summary>
    Private Sub DownloadFile(ByVal info As TransferFileInfo)
      SignalEvent(TransferEventType.FileDownloadStarted, New FileTransferInfoEventArgs(info, info.FileSize, 0, m_CurrentTransferSpeed))

      Try
        ' Either the manager-wide flag or the file's own flag is enough to create the missing
        ' local folder.
        If m_CreateFolderIfNotExist OrElse info.CreateFolder Then
          'Si on doit créer le dossier avec la destination et que le chemin n'existe pas alors on le crée.
          If Directory.Exists(Path.GetDirectoryName(info.LocalFileName)) = False Then
            Directory.CreateDirectory(Path.GetDirectoryName(info.LocalFileName))
          End If
        End If

        Dim remoteUri As Uri = info.RemoteFileUri

        m_Client.Credentials = info.Credentials
        ' Each download revalidates against any cache by default; the noCache branch overrides
        ' this.
        m_Client.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.Revalidate)

        If m_noCache Then
          m_Client.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

          With New UriBuilder(info.RemoteFileUri)
            Dim parms As Specialized.NameValueCollection = HttpUtility.ParseQueryString(.Query)
            parms.Set("no-cache", DateTime.Now.Ticks.ToString)
            .Query = parms.ToString
            remoteUri = .Uri
          End With
        End If

        If m_IsAsynchronous Then
          ' Passes info as the user state so the progress and completion handlers can recover the
          ' file.
          m_Client.DownloadFileAsync(remoteUri, info.LocalFileName, info)
        Else
          ' The blocking call returns only after the file is written, so completion is reported
          ' with the expected file size as the transferred count.
          m_Client.DownloadFile(remoteUri, info.LocalFileName)
          m_CompletedFiles.Add(info)
          SignalEvent(TransferEventType.FileDownloadCompleted, New FileTransferInfoEventArgs(info, info.FileSize, info.FileSize, m_CurrentTransferSpeed))
        End If

      Catch ex As NotSupportedException When m_IsAsynchronous = False
        'Do not catch previous errors for synchronous downloads
        Throw
      Catch ex As Exception
        ' NotSupportedException in sync mode was rethrown above; any other failure cancels the
        ' batch unless ContinueTransferOnError is set, and in sync mode is rethrown in that case.
        If m_ContinueTranferOnError = False Then
          CancelTransfer()
          'Do not catch previous errors for synchronous downloads
          If m_IsAsynchronous = False Then
            Throw
          End If
        End If
        ' Reached when errors are tolerated or in async mode; no client callback will follow, so
        ' the async wait handle is set here.
        SignalEvent(TransferEventType.TransferError, New TransferErrorEventArgs(ex, info))
        If m_IsAsynchronous Then m_WaitHandle.Set()
      End Try
    End Sub

    Private Sub UploadFile(ByVal info As TransferFileInfo)
      SignalEvent(TransferEventType.FileUploadStarted, New FileTransferInfoEventArgs(info, info.FileSize, 0, m_CurrentTransferSpeed))

      Try
        m_Client.Credentials = info.Credentials
        ' Only the per-file flag triggers remote folder creation; CreateFolderIfNotExist is not
        ' consulted for uploads.
        If info.CreateFolder = True Then
          CreateRemoteDirectory(info.RemoteFileUri)
        End If
        If m_IsAsynchronous Then
          ' Nothing as the method leaves the upload command to the client's default for the URI
          ' scheme.
          m_Client.UploadFileAsync(info.RemoteFileUri, Nothing, info.LocalFileName, info)
        Else
          m_Client.UploadFile(info.RemoteFileUri, Nothing, info.LocalFileName)
          m_CompletedFiles.Add(info)
          SignalEvent(TransferEventType.FileUploadCompleted, New FileTransferInfoEventArgs(info, info.FileSize, info.FileSize, m_CurrentTransferSpeed))
        End If
      Catch ex As Exception
        If m_ContinueTranferOnError = False Then
          CancelTransfer()
        End If
        ' Sync uploads always rethrow, after any cancel, so the caller sees every upload failure.
        If m_IsAsynchronous = False Then Throw
        SignalEvent(TransferEventType.TransferError, New TransferErrorEventArgs(ex, info))
        ' Only reached in async mode, releasing the loop since no completion callback will arrive.
        m_WaitHandle.Set()
      End Try
    End Sub

    ''' <summary>
    ''' FTP folders are created through listing requests, file URIs through the local file system;
    ''' other schemes are left unchanged.
    ''' </summary>
    Private Sub CreateRemoteDirectory(ByVal fromUri As Uri)
      Select Case fromUri.Scheme.ToLower
        Case Uri.UriSchemeFtp
          CreateFtpFolder(fromUri)
        Case Uri.UriSchemeFile
          If Directory.Exists(Path.GetDirectoryName(fromUri.LocalPath)) = False Then
            Directory.CreateDirectory(Path.GetDirectoryName(fromUri.LocalPath))
          End If
      End Select
    End Sub

    Private Sub CreateFtpFolder(ByVal fromUri As Uri)
      Dim folderPath As String = fromUri.AbsolutePath
      folderPath = folderPath.Trim("/"c)
      ' With no slash left, as for a file at the server root, LastIndexOf gives -1 and Math.Max
      ' keeps the path empty, so no folder is processed.
      folderPath = folderPath.Substring(0, Math.Max(0, folderPath.LastIndexOf("/")))
      Dim folders() As String = folderPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
      Dim previousPath As String = String.Empty
      Dim currentPath As String = String.Empty
      Dim elements() As WebElementInfo = Nothing
      ' Runs one pass more than there are folders, so the deepest folder is checked as
      ' lastFolderUri in the final pass, where currentPath no longer grows.
      For i As Integer = 0 To folders.Length
        previousPath = currentPath
        If i < folders.Length Then
          currentPath &= "/" & folders(i)
        End If
        Dim lastFolderUri As New Uri(fromUri.GetLeftPart(UriPartial.Authority) & previousPath)
        Dim folderUriToCreate As New Uri(fromUri.GetLeftPart(UriPartial.Authority) & currentPath)
        If m_ValidRemoteFtpFolders.Contains(folderUriToCreate) = False Then
          Dim validFolder As Boolean = False
          ' With no listing yet, the parent is taken to exist: it is the server root or a level
          ' already recorded in m_ValidRemoteFtpFolders.
          If elements Is Nothing Then
            validFolder = True
          Else
            For Each currentElement As WebElementInfo In elements
              If TypeOf (currentElement) Is WebDirectoryInfo AndAlso currentElement.Uri.Equals(lastFolderUri) Then
                validFolder = True
                Exit For
              End If
            Next
          End If

          If validFolder = False Then
            ' Any FTP error here, such as a refused MKD, propagates into UploadFile's error
            ' handling.
            Dim request As System.Net.FtpWebRequest = CType(System.Net.FtpWebRequest.Create(lastFolderUri), System.Net.FtpWebRequest)
            request.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
            request.Credentials = m_Client.Credentials
            Dim response As System.Net.FtpWebResponse = CType(request.GetResponse, System.Net.FtpWebResponse)
            response.Close()
          ElseIf i < folders.Length Then
            ' The final pass needs no listing, because its folder is where the file itself goes.
            elements = ListFtpFolder(lastFolderUri, CType(m_Client.Credentials, System.Net.NetworkCredential))
          End If
          m_ValidRemoteFtpFolders.Add(lastFolderUri)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Issues an FTP LIST with details on a connection that is not kept alive, reads the whole
    ''' reply as UTF-8 and turns each matched line into a directory or file entry whose URI is the
    ''' folder URI plus the trimmed name. A reply that matches no pattern yields an empty array.
    ''' </summary>
    Public Shared Function ListFtpFolder(ByVal folderUri As Uri, ByVal credentials As System.Net.NetworkCredential) As WebElementInfo()
      Dim request As System.Net.FtpWebRequest = CType(System.Net.FtpWebRequest.Create(folderUri), System.Net.FtpWebRequest)
      request.KeepAlive = False
      request.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails
      request.Credentials = credentials
      Dim response As System.Net.FtpWebResponse = CType(request.GetResponse, System.Net.FtpWebResponse)

      Dim listingText As String = String.Empty
      Using responseStream As IO.Stream = response.GetResponseStream
        Using sr As New IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
          listingText = sr.ReadToEnd
        End Using
      End Using

      Dim elements As New List(Of WebElementInfo)
      ' Patterns are tried in order and only the first one with any match is used for the whole
      ' listing.
      For Each format As String In FtpListParseFormats
        Dim matches As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(listingText, format)
        If matches.Count > 0 Then
          For Each item As System.Text.RegularExpressions.Match In matches
            If item.Groups("Dir").Success Then
              Dim d As DateTime = GetElementDateFromFtpDateMatch(item)
              elements.Add(New WebDirectoryInfo(New Uri(folderUri.AbsoluteUri.TrimEnd("/"c) & "/" & item.Groups("Name").Value.Trim), d))
            Else
              Dim d As DateTime = GetElementDateFromFtpDateMatch(item)
              Dim size As Long
              ' A missing or non-numeric size leaves the entry's size at 0.
              Long.TryParse(item.Groups("Size").Value, size)
              elements.Add(New WebFileInfo(New Uri(folderUri.AbsoluteUri.TrimEnd("/"c) & "/" & item.Groups("Name").Value.Trim), d, size))
            End If
          Next
          Exit For
        End If
      Next

      Return elements.ToArray
    End Function

    ''' <summary>
    ''' Ordered listing patterns: the first five match Unix-style permission strings beginning with
    ''' d for folders or a dash for files, and the last matches lines starting with MM-DD-YY and an
    ''' AM/PM time, where a bracketed tag marks a folder.
    ''' </summary>
    Private Shared FtpListParseFormats() As String = {
      "((?<Dir>d)|\-)(?<Permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+\s+\w+\s+(?<Size>\d+)\s+(?<Timestamp>(?<Month>\w+)\s+(?<Day>\d+)\s+(?:(?<Year>\d{4})|(?<Time>(?<Hour>\d{1,2}):(?<Minute>\d{2}))))\s+(?<Name>.+)",
      "((?<Dir>d)|\-)(?<Permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\d+\s+(?<Size>\d+)\s+(?<Timestamp>\w+\s+\d+\s+\d{4})\s+(?<Name>.+)",
      "((?<Dir>d)|\-)(?<Permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\d+\s+(?<Size>\d+)\s+(?<Timestamp>\w+\s+\d+\s+\d{1,2}:\d{2})\s+(?<Name>.+)",
      "((?<Dir>d)|\-)(?<Permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+\s+\w+\s+(?<Size>\d+)\s+(?<Timestamp>\w+\s+\d+\s+\d{1,2}:\d{2})\s+(?<Name>.+)",
      "((?<Dir>d)|\-)(?<Permission>([\-r][\-w][\-xs]){3})(\s+)(?<Size>(\d+))(\s+)(?<ctbit>(\w+\s\w+))(\s+)(?<Size2>(\d+))\s+(?<Timestamp>\w+\s+\d+\s+\d{2}:\d{2})\s+(?<Name>.+)",
      "(?<Month>\d{2})\-(?<Day>\d{2})\-(?<Year>\d{2})\s+(?<Hour>\d{2}):(?<Minute>\d{2})(?<AMPM>[Aa|Pp][mM])\s+(?<Dir>\<\w+\>){0,1}(?<Size>\d+){0,1}\s+(?<Name>.+)"
     }

    Public Shared Function GetFtpElementInfo(ByVal remoteFileUri As Uri, ByVal credentials As System.Net.NetworkCredential) As WebElementInfo
      Dim stringUri As String = remoteFileUri.AbsoluteUri
      Dim idx As Integer = stringUri.LastIndexOf("/")

      Dim elements() As WebElementInfo = ListFtpFolder(New Uri(stringUri.Substring(0, idx)), credentials)
      For Each currentElement As WebElementInfo In elements
        If currentElement.Uri.Equals(remoteFileUri) Then
          Return currentElement
        End If
      Next
      Return Nothing
    End Function

    Private Shared Function GetElementDateFromFtpDateMatch(ByVal match As System.Text.RegularExpressions.Match) As Date
      Try
        If match.Groups("Timestamp").Success Then
          ' Unix listings show either a year, giving midnight of that day, or a time, in which
          ' case the current year is assumed; Mar 5 14:30 becomes the 5th of March, this year, at
          ' 14:30.
          Dim currentYear As Integer = DateTime.Now.Year
          Dim day As Integer = CInt(match.Groups("Day").Value)
          Dim hour As Integer
          Dim minute As Integer
          If match.Groups("Year").Success Then
            currentYear = CInt(match.Groups("Year").Value)
          Else
            hour = CInt(match.Groups("Hour").Value)
            minute = CInt(match.Groups("Minute").Value)
          End If
          ' The month is matched case-sensitively against invariant English abbreviations; an
          ' unknown name gives index 0, the Date constructor throws and the result is
          ' Date.MinValue.
          Dim monthIndex As Integer = Array.IndexOf(System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedMonthNames, match.Groups("Month").Value) + 1
          Return New Date(currentYear, monthIndex, day, hour, minute, 0)
        Else
          ' The two-digit year is first built as years 1 to 99 and then shifted. Below 90 it moves
          ' to the 2000s, otherwise to the 1900s. A year of 00 throws and yields Date.MinValue.
          ' For example, 02:30PM becomes 14:30, 12:30PM stays 12:30 and 12:30AM becomes 00:30.
          Dim returnDate As New Date(Integer.Parse(match.Groups("Year").Value), Integer.Parse(match.Groups("Month").Value), Integer.Parse(match.Groups("Day").Value), Integer.Parse(match.Groups("Hour").Value), Integer.Parse(match.Groups("Minute").Value), 0)
          If match.Groups("AMPM").Value.ToLower = "pm" AndAlso returnDate.Hour < 12 Then
            returnDate = returnDate.AddHours(12)
          ElseIf match.Groups("AMPM").Value.ToLower = "am" AndAlso returnDate.Hour = 12 Then
            returnDate = returnDate.AddHours(-12)
          End If
          If returnDate.Year < 90 Then
            returnDate = returnDate.AddYears(2000)
          Else
            returnDate = returnDate.AddYears(1900)
          End If
          Return returnDate
        End If

      Catch ex As Exception
        ' Any parsing failure yields Date.MinValue instead of throwing, so an entry with an
        ' unreadable date is still listed.
        Return Date.MinValue
      End Try
    End Function

    ''' <summary>
    ''' Lets SignalEvent pass RaiseEventByType to ISynchronizeInvoke.BeginInvoke.
    ''' </summary>
    Private Delegate Sub RaiseEventCallback(ByVal eventType As TransferEventType, ByVal e As System.EventArgs)

    Private Enum TransferEventType
      BatchOperationStarted
      BatchOperationProgress
      BatchOperationCompleted
      FileDownloadStarted
      FileDownloadProgress
      FileDownloadCompleted
      FileUploadStarted
      FileUploadProgress
      FileUploadCompleted
      TransferError
    End Enum

    ''' <summary>
    ''' Without a synchronization object, events run on the current thread, which is the transfer
    ''' thread or a client or timer callback. With one, BeginInvoke queues them and returns, so the
    ''' transfer never waits for handlers. Exceptions from handlers in the direct case and from
    ''' BeginInvoke are swallowed.
    ''' </summary>
    Private Sub SignalEvent(ByVal eventType As TransferEventType, ByVal e As System.EventArgs)
      Try
        If m_SynchronizationObject Is Nothing Then
          RaiseEventByType(eventType, e)
        Else
          m_SynchronizationObject.BeginInvoke(New RaiseEventCallback(AddressOf RaiseEventByType), {eventType, e})
        End If
      Catch ex As Exception
        'Do nothing: maybe process has ended
      End Try
    End Sub

    ''' <summary>
    ''' Each event type must arrive with matching args: TransferErrorEventArgs for TransferError and
    ''' FileTransferInfoEventArgs for every other type, or the cast throws and SignalEvent swallows
    ''' it.
    ''' </summary>
    Private Sub RaiseEventByType(ByVal eventType As TransferEventType, ByVal e As EventArgs)
      Select Case eventType
        Case TransferEventType.BatchOperationCompleted
          OnBatchOperationCompleted(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.BatchOperationProgress
          OnBatchOperationProgress(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.BatchOperationStarted
          OnBatchOperationStarted(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.FileDownloadCompleted
          OnFileDownloadCompleted(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.FileDownloadProgress
          OnFileDownloadProgress(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.FileDownloadStarted
          OnFileDownloadStarted(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.FileUploadCompleted
          OnFileUploadCompleted(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.FileUploadProgress
          OnFileUploadProgress(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.FileUploadStarted
          OnFileUploadStarted(CType(e, FileTransferInfoEventArgs))
        Case TransferEventType.TransferError
          OnTransferError(CType(e, TransferErrorEventArgs))
      End Select
    End Sub

    ''' <summary>
    ''' Each On method raises its matching event; a subclass can override one to add work or
    ''' withhold the event.
    ''' </summary>
    Protected Overridable Sub OnBatchOperationStarted(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent BatchOperationStarted(Me, e)
    End Sub

    Protected Overridable Sub OnBatchOperationProgress(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent BatchOperationProgress(Me, e)
    End Sub

    Protected Overridable Sub OnBatchOperationCompleted(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent BatchOperationCompleted(Me, e)
    End Sub

    Protected Overridable Sub OnFileDownloadStarted(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent FileDownloadStarted(Me, e)
    End Sub

    Protected Overridable Sub OnFileDownloadProgress(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent FileDownloadProgress(Me, e)
    End Sub

    Protected Overridable Sub OnFileDownloadCompleted(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent FileDownloadCompleted(Me, e)
    End Sub

    Protected Overridable Sub OnFileUploadStarted(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent FileUploadStarted(Me, e)
    End Sub

    Protected Overridable Sub OnFileUploadProgress(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent FileUploadProgress(Me, e)
    End Sub

    Protected Overridable Sub OnFileUploadCompleted(ByVal e As FileTransferInfoEventArgs)
      RaiseEvent FileUploadCompleted(Me, e)
    End Sub

    Protected Overridable Sub OnTransferError(ByVal e As TransferErrorEventArgs)
      RaiseEvent TransferError(Me, e)
    End Sub

    ''' <summary>
    ''' Downloads check the local file, uploads make a remote size request and treat -1 as absent,
    ''' and any other type counts as absent.
    ''' </summary>
    Protected Function IsDestinationFileExists(ByVal [file] As TransferFileInfo) As Boolean
      If TypeOf ([file]) Is DownloadFileInfo Then
        Return IO.File.Exists([file].LocalFileName)
      ElseIf TypeOf ([file]) Is UploadFileInfo Then
        Return GetRemoteFileSize([file]) <> -1
      Else
        Return False
      End If
    End Function

    ''' <summary>
    ''' The source is remote for downloads and local for uploads; any other type returns the Long
    ''' default of 0.
    ''' </summary>
    Public Shared Function GetSourceFileSize(ByVal [file] As TransferFileInfo) As Long
      If TypeOf [file] Is DownloadFileInfo Then
        Return WebManager.GetRemoteFileSize([file])
      ElseIf TypeOf [file] Is UploadFileInfo Then
        Return WebManager.GetLocalFileSize([file])
      End If
    End Function

    ''' <summary>
    ''' Any failure, such as a missing file or a bad path, yields -1.
    ''' </summary>
    Public Shared Function GetLocalFileSize(ByVal [file] As TransferFileInfo) As Long
      Try
        Return My.Computer.FileSystem.GetFileInfo([file].LocalFileName).Length
      Catch ex As Exception
        Return -1
      End Try
    End Function

    ''' <summary>
    ''' Returns -1 when the request cannot be created or the server refuses it. FTP uses the SIZE
    ''' command without keeping the connection, and other schemes issue the request's default method
    ''' and read ContentLength from the response, which is closed without reading its body.
    ''' </summary>
    Public Shared Function GetRemoteFileSize(ByVal [file] As TransferFileInfo) As Long
      Dim request As System.Net.WebRequest = Nothing
      Dim fileSize As Long
      Try
        request = System.Net.WebRequest.Create([file].RemoteFileUri)
        request.Credentials = [file].Credentials
      Catch ex As Exception
        Return -1
      End Try

      If request Is Nothing Then Return fileSize

      If TypeOf request Is System.Net.FtpWebRequest Then
        CType(request, System.Net.FtpWebRequest).Method = System.Net.WebRequestMethods.Ftp.GetFileSize
        CType(request, System.Net.FtpWebRequest).KeepAlive = False
      End If

      Dim response As System.Net.WebResponse = Nothing
      Try
        response = request.GetResponse
      Catch ex As Exception
        Return -1
      End Try

      If response Is Nothing Then Return fileSize

      Try
        ' A server that sends no length reports -1 here.
        fileSize = response.ContentLength
      Catch ex As Exception
        fileSize = -1
      Finally
        Try
          response.Close()
        Catch
          'Do nothing
        End Try
      End Try

      Return fileSize
    End Function

    ''' <summary>
    ''' Sums the sizes of queued items that report IsValid, skipped ones included, since the skip
    ''' path adds their size to the received count; 100, 200 and 300 bytes with the second skipped
    ''' still total 600.
    ''' </summary>
    Private Sub ReadTotalBytesToTransfer()
      m_TotalBytesToTransfer = 0
      For Each item As TransferFileInfo In m_PendingFiles
        If item.IsValid Then
          m_TotalBytesToTransfer += item.FileSize
        End If
      Next
    End Sub

    ''' <summary>
    ''' Bytes since the previous sample divided by elapsed seconds: 1,250,000 bytes over 2.5 seconds
    ''' gives 500,000 bytes per second.
    ''' </summary>
    Private Sub m_SpeedTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_SpeedTimer.Elapsed
      Dim bytesTransferedDuringPeriod As Long = m_TotalBytesReceived - m_LastSpeedUpdateByteCount
      Dim timeFromLastUpdate As TimeSpan = DateTime.Now.Subtract(m_LastSpeedUpdate)

      If timeFromLastUpdate.TotalSeconds = 0 Then
        m_CurrentTransferSpeed = 0
      Else
        m_CurrentTransferSpeed = CInt(bytesTransferedDuringPeriod / timeFromLastUpdate.TotalSeconds)
      End If
      m_LastSpeedUpdate = DateTime.Now
      m_LastSpeedUpdateByteCount = m_TotalBytesReceived
    End Sub

    ''' <summary>
    ''' Called at each file completion; the speed keeps its last value until sampling resumes.
    ''' </summary>
    Private Sub DisableSpeedUpdate()
      m_SpeedTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Resets the baseline only when the timer is off, so no sample spans the idle gap between
    ''' files and the frequent calls from progress handlers do nothing.
    ''' </summary>
    Private Sub EnableSpeedUpdate()
      If m_SpeedTimer.Enabled = False Then
        m_LastSpeedUpdate = DateTime.Now
        m_LastSpeedUpdateByteCount = m_TotalBytesReceived
        m_SpeedTimer.Start()
      End If
    End Sub

    ''' <summary>
    ''' Same asynchronous mode as StartTransfer, but the returned Task completes when the batch loop
    ''' ends, letting callers await the whole batch.
    ''' </summary>
    Public Async Function TransferAsync() As Task
      m_IsAsynchronous = True
      Await Task.Factory.StartNew(AddressOf InternalStartTransfer)
    End Function

  End Class


End Namespace
