' Checks a server for update packages, lets updates be selected, then downloads and installs them.
' CheckServerForUpdates runs one check at a time. It downloads the package list, parses it into
' Packages, can rewrite links to HTTPS, decompresses each package catalogue and loads it into
' UpdateManagers. While loading it counts out-of-date installed updates and, on scheduled checks,
' fills SelectedUpdates. DownloadUpdates queues the selected updates that are not yet on disk into
' the shared WebManager, whose batch events are re-raised here. InstallUpdates then installs the
' downloaded ones in a fixed order.
Imports System.Linq
Imports System.Threading
Imports Braretix.Shared.Net
Imports Braretix.Shared.Runtime
Imports Braretix.SmartInstall.Shared.Net
Imports Braretix.SmartInstall.Shared.Updates

Partial Public Class ProcessManager

    ''' <summary>
    ''' Semaphore with one slot, so only one CheckServerForUpdates body runs at a time. Other
    ''' methods that touch SelectedUpdates, Packages or UpdateManagers do not take it.
    ''' </summary>
    Private m_SemaphoreSlim As New SemaphoreSlim(1)
    ''' <summary>
    ''' Holds the short date strings of days on which a check finished. ServerCheckedToday looks up
    ''' today's string, so it only covers checks made by this instance.
    ''' </summary>
    Private m_NotificationDailyCounter As New HashSet(Of String)

    Public Event SettingsUpdated(sender As Object, e As EventArgs)
    Public Event BatchDownloadProgress(sender As Object, e As Braretix.Shared.Net.FileTransferInfoEventArgs)
    Public Event BatchDownloadCompleted(sender As Object, e As Braretix.Shared.Net.FileTransferInfoEventArgs)
    Public Event BatchDownloadStarted(sender As Object, e As Braretix.Shared.Net.FileTransferInfoEventArgs)
    Public Event InstallOneUpdateStarted(sender As Object, e As InstallProgressEventArgs)
    Public Event InstallBatchCompleted(sender As Object, e As EventArgs)
    Public Event InstallBatchStarted(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its batch and file events. The
    ''' NoCache setting is read once, when this instance is created.
    ''' </summary>
    Private WithEvents m_DownloadManager As WebManager = New WebManager(My.Settings.NoCache)

    ''' <summary>
    ''' Number of installed but out-of-date updates found by the latest filter pass. It is reset at
    ''' the start of each pass and decides whether the badge icon is shown.
    ''' </summary>
    Private m_outdated_files_count As Integer

    ''' <summary>
    ''' Maps each loaded package to its catalogue manager. It is cleared and rebuilt on every check.
    ''' </summary>
    Public ReadOnly Property UpdateManagers As Dictionary(Of Braretix.SmartInstall.Shared.Updates.Package, UpdateManager) = New Dictionary(Of Package, UpdateManager)

    Public Property Packages As New PackageListManaged

    Public Property CancellationTokenSource As CancellationTokenSource

    ''' <summary>
    ''' Updates chosen for download and install. Each check clears it, scheduled checks auto-fill
    ''' it, and successful installs remove items from it.
    ''' </summary>
    Public ReadOnly Property SelectedUpdates As List(Of UpdateBase) = New List(Of UpdateBase)

    Public Property IsDownloadInprogress As Boolean

    Friend Sub RaiseSettingsUpdatedEvent(sender As Object, e As EventArgs)

        RaiseEvent SettingsUpdated(sender, e)

    End Sub

    ''' <summary>
    ''' Marks a download in progress and re-raises the event with Me as sender, so subscribers see
    ''' this manager rather than the WebManager.
    ''' </summary>
    Private Sub m_DownloadManager_BatchOperationStarted(sender As Object, e As Braretix.Shared.Net.FileTransferInfoEventArgs) Handles m_DownloadManager.BatchOperationStarted

        IsDownloadInprogress = True

        RaiseEvent BatchDownloadStarted(Me, e)

    End Sub

    Private Sub m_DownloadManager_BatchOperationCompleted(sender As Object, e As Braretix.Shared.Net.FileTransferInfoEventArgs) Handles m_DownloadManager.BatchOperationCompleted

        IsDownloadInprogress = False

        RaiseEvent BatchDownloadCompleted(Me, e)

    End Sub

    Private Sub m_DownloadManager_BatchOperationProgress(sender As Object, e As Braretix.Shared.Net.FileTransferInfoEventArgs) Handles m_DownloadManager.BatchOperationProgress

        RaiseEvent BatchDownloadProgress(Me, e)

    End Sub

    ''' <summary>
    ''' A blank setting falls back to the designer default read from the settings attribute. New Uri
    ''' throws on a link that is not absolute, and that is logged by CheckServerForUpdates.
    ''' </summary>
    Private Function GetPackageListDownloadUri() As Uri

        Dim link = My.Settings.PackageListDownloadLink
        If String.IsNullOrWhiteSpace(link) Then link = GetDefaultSettingValueFromAttribute("PackageListDownloadLink")

        If My.Settings.UseHttpsConnectionOnly Then
            link = GetHttpsEnforcedLink(link, "package list")
        End If

        Return New Uri(link)

    End Function

    ''' <summary>
    ''' Rewrites each package's link in place. It runs after the list is parsed and before the
    ''' compressed packages are downloaded. A link with a disallowed scheme throws and aborts the
    ''' whole check.
    ''' </summary>
    Private Sub EnforceHttpsOnPackageDefinitionLinks()

        For Each package In Packages.Packages
            package.DownloadLink = GetHttpsEnforcedLink(package.DownloadLink, $"package '{package.Name}' definition")
        Next

    End Sub

    Private Function GetHttpsEnforcedLink(link As String, linkContext As String) As String

        If String.IsNullOrWhiteSpace(link) Then Return link

        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(link, UriKind.Absolute, parsedUri) Then
            Return link
        End If

        If parsedUri.Scheme = Uri.UriSchemeHttp Then
            Dim builder As New UriBuilder(parsedUri)
            builder.Scheme = Uri.UriSchemeHttps
            builder.Port = -1
            Return builder.Uri.AbsoluteUri
        ElseIf parsedUri.Scheme = Uri.UriSchemeHttps OrElse parsedUri.IsFile Then
            Return link
        Else
            Throw New InvalidOperationException($"Only HTTPS download links are allowed when HTTPS-only mode is enabled. Invalid {linkContext} scheme: '{parsedUri.Scheme}'.")
        End If

    End Function

    Private Function GetLocalFileNameFromDownloadLink(downloadLink As String) As String

        If String.IsNullOrWhiteSpace(downloadLink) Then Return String.Empty

        Dim parsedUri As Uri = Nothing
        If Uri.TryCreate(downloadLink, UriKind.Absolute, parsedUri) Then
            Return Uri.UnescapeDataString(parsedUri.Segments(parsedUri.Segments.Length - 1))
        Else
            Return IO.Path.GetFileName(downloadLink)
        End If

    End Function

    ''' <summary>
    ''' The setting stores package names joined by "~", with empty entries dropped, so "A~~B" gives
    ''' {"A","B"}. The setting is split again on every read, including once per package during
    ''' filtering.
    ''' </summary>
    Public ReadOnly Property UnselectedPackages As String()
        Get

            Dim _UnselectedPackages = New String() {}

            If Not String.IsNullOrEmpty(My.Settings.UnselectedPackages) Then
                _UnselectedPackages = My.Settings.UnselectedPackages.Split(New [Char]() {"~"c}, StringSplitOptions.RemoveEmptyEntries)
            End If

            Return _UnselectedPackages

        End Get
    End Property

    ''' <summary>
    ''' Uses reflection to read the DefaultSettingValue attribute on the settings property. Returns
    ''' an empty string when either the property or the attribute is missing.
    ''' </summary>
    Private Shared Function GetDefaultSettingValueFromAttribute(settingName As String) As String

        Dim pinfo As System.Reflection.PropertyInfo = My.Settings.GetType().GetProperty(settingName)
        If pinfo Is Nothing Then Return String.Empty
        Dim attr As System.Configuration.DefaultSettingValueAttribute = TryCast(Attribute.GetCustomAttribute(pinfo, GetType(System.Configuration.DefaultSettingValueAttribute)), System.Configuration.DefaultSettingValueAttribute)
        If attr Is Nothing Then Return String.Empty
        Return attr.Value

    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it or observe its exceptions.
    ''' </summary>
    Public Async Sub CheckForAppStatup()

        Await WinApiGateway.ManageTaskInTaskScheduler(My.Settings.IsAutoStartup)

    End Sub

    ''' <summary>
    ''' Contains no Await, so it completes synchronously. The lookup uses the current culture's
    ''' short date format, the same one used when dates are added.
    ''' </summary>
    Friend Async Function ServerCheckedToday() As Task(Of Boolean)

        Return m_NotificationDailyCounter.Contains(DateTime.Now.ToShortDateString)

    End Function

    ''' <summary>
    ''' Returns True when the list download and filtering finish without throwing, including the
    ''' maintenance early return. Any exception is logged and gives False, and the Finally block
    ''' always frees the semaphore.
    ''' </summary>
    Public Async Function CheckServerForUpdates(ScheduledCheck As Boolean, filesToDisplay As DisplayType) As Task(Of Boolean)

        ' Prevent concurrent execution of this process which is not thread-safe.
        Await m_SemaphoreSlim.WaitAsync

        Try

            ' Cleared first so that scheduled auto-selection starts from an empty list.
            SelectedUpdates.Clear()

            Await DownloadAndFilterPackageList(ScheduledCheck, filesToDisplay)

            ' Recorded only after filtering succeeds, so a failed check still leaves
            ' ServerCheckedToday returning False.
            m_NotificationDailyCounter.Add(DateTime.Now.ToShortDateString)

            'set the Badge Icon
            My.MyExtension.SetBadgeOnIcon(m_outdated_files_count > 0)

            Return True

        Catch ex As Exception

            ErrorManager.LogErrorBackgroundOnly(ex)
            Return False

        Finally

            m_SemaphoreSlim.Release()

        End Try

    End Function

    ''' <summary>
    ''' A failure to create the folder is only logged, and the path is still returned, so callers
    ''' can receive a folder that does not exist.
    ''' </summary>
    Public Async Function GetOrCreateWorkingDir(Optional subDir As String = "") As Task(Of String)

        Dim WorkingDir As String = Await GetWorkingDir(subDir)

        If Not IO.Directory.Exists(WorkingDir) Then

            Try
                IO.Directory.CreateDirectory(WorkingDir)
            Catch ex As Exception
                ErrorManager.LogErrorBackgroundOnly(ex, "Unable to create a folder for installation")
            End Try

        End If

        Return WorkingDir

    End Function

    ''' <summary>
    ''' Builds LocalApplicationData\CompanyName\ApplicationName\subDir without creating anything. An
    ''' empty subDir gives the application folder itself.
    ''' </summary>
    Public Async Function GetWorkingDir(Optional subDir As String = "") As Task(Of String)

        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                               ApplicationInformation.CompanyName,
                               ApplicationInformation.ApplicationName,
                               subDir)

    End Function

    Friend Async Function CancelDownload() As Task

        m_DownloadManager.CancelTransfer()

    End Function

    ''' <summary>
    ''' Only transfers tagged with FileDownloadInfo and marked to overwrite are recorded into the
    ''' package definition. Errors are logged, not rethrown, so one bad file does not stop the
    ''' batch.
    ''' </summary>
    Private Async Sub m_DownloadManager_FileDownloadCompleted(sender As Object, e As FileTransferInfoEventArgs) Handles m_DownloadManager.FileDownloadCompleted

        ' Commit downloaded file data into Package definition local store.
        If TypeOf e.File.Tag Is FileDownloadInfo Then

            Dim downloadInfo = TryCast(e.File.Tag, FileDownloadInfo)

            If e.File.OverwriteExistingFile Then

                Try

                    downloadInfo.File.SetDownloadedFileInfo(e.File.LocalFileName, downloadInfo.IsReadmeFile)

                Catch ex As Exception
                    ErrorManager.LogError(ex)
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' The queue is cleared first so files from an earlier batch are not sent again. Only
    ''' DownloadableUpdate items that are not already on disk are queued. The download folder is the
    ''' directory part of the manager's LocalFilePath, which filtering sets to the catalogue's
    ''' download link. Errors are logged, not thrown.
    ''' </summary>
    Public Async Function DownloadUpdates() As Task

        Try

            m_DownloadManager.Files.Clear()

            ' Add the selected updates to the download queue
            For Each update In SelectedUpdates
                If TypeOf update Is DownloadableUpdate Then
                    If Not Await IsUpdateDownloaded(update) Then

                        Dim _update As DownloadableUpdate = update
                        Dim updateFolder = Await GetOrCreateWorkingDir(_update.UpdateName)
                        Dim downloadFolder = IO.Path.GetDirectoryName(_update.Manager.LocalFilePath)
                        _update.SetupDownload(m_DownloadManager, updateFolder, downloadFolder)

                    End If
                End If
            Next

            ' Execute the batch update 
            Await m_DownloadManager.TransferAsync

        Catch ex As Exception
            ErrorManager.LogError(ex, "Unable to download selected files")
        End Try

    End Function

    ''' <summary>
    ''' False sorts before True, so smart-installer updates go last, and the updates that must be
    ''' alone go first. For example, {X smart installer, A, B must be alone} runs B, A, X, so an
    ''' update that exits the application runs after the rest.
    ''' </summary>
    Public Async Function InstallUpdates() As Task

        ' Start the  batch install
        Dim ReorderSelectedUpdates = SelectedUpdates.
                                    OrderBy(Function(u) If(TryCast(u, SetupUpdate)?.IsSmartInstaller, False)).
                                    ThenByDescending(Function(u) If(TryCast(u, SetupUpdate)?.MustBeAlone, False)).
                                    ThenBy(Function(u) u.UpdateName).ToList()

        RaiseEvent InstallBatchStarted(Me, New EventArgs)

        For Each update As UpdateBase In ReorderSelectedUpdates

            ' The index is the position in the reordered list. This event fires even for updates
            ' that are then skipped as not downloaded.
            RaiseEvent InstallOneUpdateStarted(Me, New InstallProgressEventArgs(update, ReorderSelectedUpdates.IndexOf(update)))
            Dim IsDownloaded As Boolean = Await IsUpdateDownloaded(update)
            ' IsUpdateDownloaded returns False for anything that is not a SingleFileUpdate, so
            ' such updates are skipped here.
            If Not IsDownloaded Then Continue For

            ' The first failure or cancellation stops the rest of the batch. InstallBatchCompleted
            ' is still raised afterwards.
            Try
                Await InstallOneUpdate(update)

            Catch ex As Threading.Tasks.TaskCanceledException
                ErrorManager.LogErrorBackgroundOnly(ex, $"""{update.UpdateName}"" installation was canceled by user")
                Exit For
            Catch ex As UnauthorizedAccessException
                ErrorManager.LogError(ex, $"Please run this application from the Task Scheduler or as Administrator to install ""{update.UpdateName}""")
                Exit For
            Catch ex As Exception
                ErrorManager.LogError(ex, $"Unable to start installation of: ""{update.UpdateName}"". The error was: ")
                Exit For
            End Try
        Next

        RaiseEvent InstallBatchCompleted(Me, New EventArgs)

    End Function

    ''' <summary>
    ''' A self-installing smart installer exits the application and stays selected. Setup updates
    ''' get a new CancellationTokenSource stored in the public property so they can be cancelled.
    ''' Other updates run Install on the thread pool. InstallUpdates loops over its own reordered
    ''' list, so removing an update here does not disturb that loop.
    ''' </summary>
    Private Async Function InstallOneUpdate(update As UpdateBase) As Task

        If TypeOf update Is SetupUpdate AndAlso CType(update, SetupUpdate).IsSmartInstaller = True _
            AndAlso CType(update, SetupUpdate).SelfInstall = True Then

            Application.Exit()

        Else

            Dim success As Boolean = False
            If TypeOf update Is SetupUpdate Then

                CancellationTokenSource = New CancellationTokenSource
                Dim _update As SetupUpdate = update

                success = Await _update.InstallAsync(CancellationTokenSource.Token)

            Else

                success = Await Task.Run(Function() update.Install)

            End If

            If success = True Then

                SelectedUpdates.Remove(update)

                If My.Settings.DeleteFilesAfterInstall Then
                    update.Delete()
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' The list is parsed from the returned result after its temp file is deleted, and any delete
    ''' error is ignored. When maintenance is enabled, it returns before the catalogues are
    ''' filtered. UpdateManagers and the outdated count then keep their values from the previous
    ''' check, and that count still sets the badge.
    ''' </summary>
    Private Async Function DownloadAndFilterPackageList(ScheduledCheck As Boolean, filesToDisplay As DisplayType) As Task

        Dim clt = New WebManagerLight
        Dim uri = GetPackageListDownloadUri()
        Dim filePath = IO.Path.GetTempFileName
        Dim dwFileInfo = New DownloadFileInfo(filePath, uri, True)
        Dim result = Await clt.DownloadSmallFileAsync(dwFileInfo)

        Try
            IO.File.Delete(dwFileInfo.LocalFileName)
        Catch

        End Try

        ' Replaces the previous package list wholesale.
        Packages = PackageListManaged.FromXml(result)

        If My.Settings.UseHttpsConnectionOnly Then
            EnforceHttpsOnPackageDefinitionLinks()
        End If

        Await Packages.DownloadCompressedPackages

        If Packages.MaintenanceEnabled Then
            ErrorManager.LogErrorBackgroundOnly(New Exception("Package list under maintenance"), "Unable to process update while the client application is in maintenance mode")
            Return
        End If

        Packages.SortPackages()

        Await FilterPackagesToDownload(ScheduledCheck, filesToDisplay)

    End Function

    ''' <summary>
    ''' Loads each package's catalogue (in the list's order) into a client manager, counts the
    ''' installed updates that are out of date, and on a scheduled check selects those that the
    ''' updater window would select.
    ''' </summary>
    Private Async Function FilterPackagesToDownload(ScheduledCheck As Boolean, filesToDisplay As DisplayType) As Task

        UpdateManagers.Clear()
        m_outdated_files_count = 0
        ' A check with no display filter still needs the updates that are out of date.
        Dim filter = If(filesToDisplay = DisplayType.NothingSelected, DisplayType.ShowFilesNeedingUpdate, filesToDisplay)

        For Each package In Packages.Packages
            ' Unselected packages are left out of "Show all files" only.
            If filesToDisplay = DisplayType.ShowAllFiles AndAlso UnselectedPackages.Contains(package.Name) Then Continue For
            ' Skips packages whose catalogue file is not on disk.
            If Not IO.File.Exists(package.FileName) Then Continue For
            ' Decompression repoints package.FileName at the decompressed copy before the
            ' catalogue is loaded.
            If package.Compressed Then Await DecompressPackage(package)

            ' The catalogue's own link is where relative links of its updates start from.
            Dim manager As New UpdateManager(True) With {.LocalFilePath = package.DownloadLink}
            ' A catalogue that fails to load is left out of UpdateManagers.
            If Not manager.LoadXmlFromFile(package.FileName, filter) Then Continue For
            UpdateManagers.Add(package, manager)

            For Each update In manager.Groups.SelectMany(Function(g) g.Updates)
                ' The file's place in the working folder, where DownloadUpdates puts it, so that
                ' IsUpdateDownloaded finds a file downloaded before this check.
                Dim singleFile = TryCast(update, SingleFileUpdate)
                If singleFile IsNot Nothing Then singleFile.LocalFilePath = IO.Path.Combine(Await GetWorkingDir(update.UpdateName), GetLocalFileNameFromDownloadLink(singleFile.DownloadLocation))
                ' Every outdated installed update is counted. Selection happens only on scheduled
                ' checks and only for updates marked AutoSelect.
                If update.IsInstalled AndAlso Not update.IsUpToDate Then
                    m_outdated_files_count += 1
                    If ScheduledCheck AndAlso update.AutoSelect Then SelectedUpdates.Add(update)
                End If
            Next
        Next

    End Function

    ''' <summary>
    ''' The compressed file is opened with FileShare.None and DeleteOnClose, so it is removed when
    ''' its stream closes, and the later Delete only adds a second attempt whose errors are ignored.
    ''' The output goes to a random "dc1_" temp file, which becomes package.FileName. Exceptions
    ''' reach CheckServerForUpdates.
    ''' </summary>
    Private Async Function DecompressPackage(package As Braretix.SmartInstall.Shared.Updates.Package) As Task

        ' Because the performance score is still quite good use Deflate rather than a third-party alternative.  
        Dim outFilePath = IO.Path.Combine(IO.Path.GetTempPath, "dc1_" & IO.Path.GetRandomFileName)
        Dim zippedFilePath = package.FileName
        Using outputStream As New IO.FileStream(outFilePath, IO.FileMode.Create, IO.FileAccess.Write)

            Using zippedStream As New IO.FileStream(zippedFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None, 1, IO.FileOptions.DeleteOnClose)

                Await DecompressZippedStreamAsync(zippedStream, outputStream)
                Await outputStream.FlushAsync

                ' Commit the decompressed package on the disk to allow mapping 
                package.FileName = outFilePath

            End Using

            ' Flush the decompressed data to the disk file before disposing
            Await outputStream.FlushAsync

        End Using
        Try
            IO.File.Delete(zippedFilePath)
        Catch

        End Try

    End Function

    ''' <summary>
    ''' Rewinds the input, then copies in 1024-byte blocks until ReadAsync returns 0. Loop While
    ''' treats any nonzero count as True, so the last pass writes 0 bytes and then the loop stops.
    ''' leaveOpen True leaves the input stream for the caller's Using to close. The output is
    ''' rewound at the end.
    ''' </summary>
    Private Shared Async Function DecompressZippedStreamAsync(zippedStream As IO.Stream, outputStream As IO.Stream) As Task

        'NOTE : Here we probably can use a task.run (DeflateStream) and it will be more efficient, but I'm not sure of 
        '       analyzing some side effect when the process manager is running within the windows service.
        Const bufferSize = 1024
        Dim buffer(bufferSize - 1) As Byte
        Dim readSize As Integer

        Try

            zippedStream.Seek(0, IO.SeekOrigin.Begin)
            Using deflateStream As New IO.Compression.DeflateStream(zippedStream, IO.Compression.CompressionMode.Decompress, True)

                Do

                    readSize = Await deflateStream.ReadAsync(buffer, 0, bufferSize)
                    Await outputStream.WriteAsync(buffer, 0, readSize)

                Loop While readSize

            End Using

            outputStream.Seek(0, IO.SeekOrigin.Begin)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' True only for a SingleFileUpdate whose LocalFilePath exists and which MatchesFile accepts.
    ''' Every other update type reports False.
    ''' </summary>
    Public Async Function IsUpdateDownloaded(update As UpdateBase) As Task(Of Boolean)

        Dim SingleUpdate As SingleFileUpdate = TryCast(update, SingleFileUpdate)
        If SingleUpdate Is Nothing Then Return False
        If IO.File.Exists(SingleUpdate.LocalFilePath) AndAlso
                SingleUpdate.MatchesFile(New IO.FileInfo(SingleUpdate.LocalFilePath)) Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Stops at the first selected update already on disk. An empty selection gives False.
    ''' </summary>
    Friend Async Function AnyUpdateDownloaded() As Task(Of Boolean)

        For Each update In SelectedUpdates
            If Await IsUpdateDownloaded(update) Then
                Return True
            End If
        Next
        Return False

    End Function

End Class
