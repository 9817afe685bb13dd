''' <summary>
''' Tests how updates queue their files on a WebManager and how WebManager then fetches them, from a
''' local folder path or from a TestServer over HTTP. Each test builds a catalogue or a file list
''' and runs a synchronous or asynchronous transfer. It then checks the queue order, the events
''' raised and what ends up on disk. The server and the temporary folder belong to one test instance
''' and are disposed in Dispose, server first. ErrorManager.ShowMessages is switched off in the
''' constructor.
''' </summary>
Public Class DownloadTests
    Implements IDisposable

    Private ReadOnly m_Folder As New TestFolder()
    Private ReadOnly m_Server As New TestServer()

    Public Sub New()
        ErrorManager.ShowMessages = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Dispose()
        m_Folder.Dispose()
    End Sub

    <Fact>
    Public Sub UpdatesQueueTheirFilesAndWebManagerFetchesThemSkippingThoseAlreadyThere()
        ' Main files come from a local folder (a path, not a URI), readmes and the NXE over HTTP.
        Dim source As String = m_Folder.File("server files")
        ' The byte counts matter later: "app!" is 4 bytes and "apb" 3, the same as the
        ' UpdateFileSize values in the catalogue.
        m_Folder.File("server files/app_1.5.0.bin", "app!")
        m_Folder.File("server files/dev_2.1.apb", "apb")
        ' Both readmes are 9 bytes and the NXE is 3; the catalogue gives no readme size.
        m_Server.Files("app.txt") = "about app"
        m_Server.Files("dev.txt") = "about dev"
        m_Server.Files("dev_2.1.nxe") = "nxe"
        Dim manager As UpdateManager = LoadCatalogue(
            <Groups><Group Name="G"><Updates>
                <Update Type="VerFile">
                    <UpdateName>App</UpdateName>
                    <IsActive>True</IsActive>
                    <DownloadLink><%= Path.Combine(source, "app_1.5.0.bin") %></DownloadLink>
                    <UpdateFileSize>4</UpdateFileSize>
                    <ReadMeFileLocation><%= m_Server.BaseUri %>app.txt</ReadMeFileLocation>
                </Update>
                <Update Type="APB">
                    <UpdateName>Device</UpdateName>
                    <IsActive>True</IsActive>
                    <DownloadLink><%= Path.Combine(source, "dev_2.1.apb") %></DownloadLink>
                    <UpdateFileSize>3</UpdateFileSize>
                    <UpdateModificationDate>2024-05-06T07:08:09</UpdateModificationDate>
                    <NxeDownloadLink><%= m_Server.BaseUri %>dev_2.1.nxe</NxeDownloadLink>
                    <NxeFileSize>3</NxeFileSize>
                    <ReadMeFileLocation><%= m_Server.BaseUri %>dev.txt</ReadMeFileLocation>
                </Update>
            </Updates></Group></Groups>)
        ' The APB file is already downloaded: same size and date as in the catalogue.
        Dim apbFile As String = m_Folder.File("download/dev_2.1.apb", "old")
        ' This date equals UpdateModificationDate, and "old" is 3 bytes like UpdateFileSize, so
        ' the file matches the catalogue; the content check at the end finds "old" kept, not
        ' "apb".
        File.SetLastWriteTime(apbFile, New Date(2024, 5, 6, 7, 8, 9))

        Dim web As New WebManager()
        ' Each update queues its main file, then the APB's NXE, then its readme, giving the five
        ' names in the order asserted next.
        For Each update As DownloadableUpdate In manager.Groups(0).Updates
            Assert.True(update.SetupDownload(web, m_Folder.File("download"), m_Folder.Path))
        Next
        Assert.Equal({"app_1.5.0.bin", "app.txt", "dev_2.1.apb", "dev_2.1.nxe", "dev.txt"}, web.Files.Select(Function(f) Path.GetFileName(f.LocalFileName)))
        Assert.Equal(New Uri(m_Server.BaseUri & "app.txt"), web.Files(1).RemoteFileUri)
        Assert.Equal(New Uri(m_Server.BaseUri & "dev.txt"), web.Files(4).RemoteFileUri)
        ' The APB file already present is queued without overwriting, which is how "old" survives
        ' the transfer.
        Assert.False(web.Files(2).OverwriteExistingFile)

        Dim started As FileTransferInfoEventArgs = Nothing
        Dim completed As New List(Of String)
        AddHandler web.BatchOperationStarted, Sub(sender, e) started = e
        AddHandler web.FileDownloadCompleted, Sub(sender, e) completed.Add(Path.GetFileName(e.File.LocalFileName))
        ' The call returns only after the whole batch, so every handler above has run by the next
        ' assertion.
        web.StartTransferSync()

        ' The readme sizes (not in the catalogue) were asked from the server.
        Assert.Equal(4 + 9 + 3 + 3 + 9, started.TotalBytes)
        ' Files complete in the order they were queued.
        Assert.Equal(web.Files.Select(Function(f) Path.GetFileName(f.LocalFileName)), completed)
        Assert.Equal({"app!", "about app", "old", "nxe", "about dev"}, web.Files.Select(Function(f) File.ReadAllText(f.LocalFileName)))
    End Sub

    ''' <summary>
    ''' A link that is no absolute address is taken from the catalogue's folder, whatever form the
    ''' update's other links have.
    ''' </summary>
    <Fact>
    Public Sub RelativeLinksAreTakenFromTheCataloguesFolder()
        ' The links "files/..." resolve against m_Folder.Path, the last argument given to
        ' SetupDownload.
        m_Folder.File("files/about.txt", "about")
        m_Folder.File("files/doc_1.0.txt", "doc")
        m_Folder.File("files/dev_2.1.apb", "apb")
        m_Folder.File("files/dev_2.1.nxe", "nxe")
        m_Folder.File("files/dev.txt", "about dev")
        m_Server.Files("app_1.5.0.bin") = "app!"
        ' App pairs an absolute HTTP main link with a relative readme, Doc has a single relative
        ' link, and Device's main, NXE and readme links are all relative.
        Dim manager As UpdateManager = LoadCatalogue(
            <Groups><Group Name="G"><Updates>
                <Update Type="VerFile">
                    <UpdateName>App</UpdateName>
                    <DownloadLink><%= m_Server.BaseUri %>app_1.5.0.bin</DownloadLink>
                    <ReadMeFileLocation>files/about.txt</ReadMeFileLocation>
                </Update>
                <Update Type="VerFile">
                    <UpdateName>Doc</UpdateName>
                    <DownloadLink>files/doc_1.0.txt</DownloadLink>
                </Update>
                <Update Type="APB">
                    <UpdateName>Device</UpdateName>
                    <DownloadLink>files/dev_2.1.apb</DownloadLink>
                    <NxeDownloadLink>files/dev_2.1.nxe</NxeDownloadLink>
                    <ReadMeFileLocation>files/dev.txt</ReadMeFileLocation>
                </Update>
            </Updates></Group></Groups>)

        Dim web As New WebManager()
        For Each update As DownloadableUpdate In manager.Groups(0).Updates
            ' Each update downloads into a folder of its own, named after the update.
            Assert.True(update.SetupDownload(web, m_Folder.File("download/" & update.UpdateName), m_Folder.Path))
        Next
        web.StartTransferSync()
        ' Six files in queue order: App's two, Doc's one, then Device's main file, NXE and readme.
        Assert.Equal({"app!", "about", "doc", "apb", "nxe", "about dev"}, web.Files.Select(Function(f) File.ReadAllText(f.LocalFileName)))
    End Sub

    <Fact>
    Public Async Function TransferAsyncReportsProgressAndGoesOnAfterAnError() As Task
        ' a.bin is 3000 bytes and b.bin 2, so the counted total below is 3000 + 2 = 3002.
        m_Server.Files("a.bin") = New String("a"c, 3000)
        m_Server.Files("b.bin") = "bb"
        ' With this flag the failure of missing.bin does not stop b.bin, queued after it.
        Dim web As New WebManager() With {.ContinueTransferOnError = True}
        For Each name As String In {"a.bin", "missing.bin", "b.bin"}
            web.Files.Add(New DownloadFileInfo(m_Folder.File("download/" & name), New Uri(m_Server.BaseUri & name), True))
        Next
        Dim errors As New List(Of TransferErrorEventArgs)
        Dim progress As New List(Of Long)
        Dim completed As FileTransferInfoEventArgs = Nothing
        AddHandler web.TransferError, Sub(sender, e) errors.Add(e)
        AddHandler web.FileDownloadProgress, Sub(sender, e) progress.Add(e.BytesTransferred)
        AddHandler web.BatchOperationCompleted, Sub(sender, e) completed = e

        Await web.TransferAsync()

        ' The error event names the queued entry that failed, the second of three, and carries the
        ' WebException.
        Assert.Same(web.Files(1), errors.Single().File)
        Assert.IsType(Of WebException)(errors.Single().Error)
        ' At least one progress report reached 3000 bytes, all of a.bin.
        Assert.Contains(3000L, progress)
        ' The missing file's size lookup failed, so it counts in neither total.
        Assert.Equal(3002, completed.TotalBytes)
        ' Transferred equals the total, so both counted files arrived in full.
        Assert.Equal(3002, completed.BytesTransferred)
        Assert.Equal("bb", File.ReadAllText(m_Folder.File("download/b.bin")))
    End Function

    <Fact>
    Public Sub StartTransferSyncStopsAtTheFirstErrorUnlessToldToGoOn()
        ' Only b.bin exists on the server, and missing.bin is queued ahead of it.
        m_Server.Files("b.bin") = "bb"
        Dim web As New WebManager()
        For Each name As String In {"missing.bin", "b.bin"}
            web.Files.Add(New DownloadFileInfo(m_Folder.File("download/" & name), New Uri(m_Server.BaseUri & name), True))
        Next
        ' Without ContinueTransferOnError the first failure escapes StartTransferSync and the
        ' later file is never fetched.
        Assert.Throws(Of WebException)(Sub() web.StartTransferSync())
        Assert.False(File.Exists(m_Folder.File("download/b.bin")))

        Dim errors As New List(Of TransferErrorEventArgs)
        AddHandler web.TransferError, Sub(sender, e) errors.Add(e)
        ' The same queue runs again with the flag set: now the failure goes to TransferError and
        ' b.bin is fetched.
        web.ContinueTransferOnError = True
        web.StartTransferSync()
        Assert.Same(web.Files(0), errors.Single().File)
        Assert.True(File.Exists(m_Folder.File("download/b.bin")))
    End Sub

End Class
