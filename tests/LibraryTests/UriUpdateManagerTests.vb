''' <summary>
''' Checks that UriUpdateManager fetches a catalogue over HTTP, from a folder and over FTP, and
''' publishes one to a folder or an FTP server. When a fetch fails, it returns Nothing, keeps its
''' current manager and logs the cause. Each test has its own temporary folder and HTTP server, and
''' Dispose shuts the server before deleting the folder. Fetched catalogues are compared through
''' GetXml with a manager loaded directly from the same XML.
''' </summary>
Public Class UriUpdateManagerTests
    Implements IDisposable

    Private ReadOnly m_Folder As New TestFolder()
    ''' <summary>
    ''' The server starts on construction, so tests only fill in Files before fetching.
    ''' </summary>
    Private ReadOnly m_Server As New TestServer()

    Public Sub New()
        ErrorManager.ShowMessages = False
        ErrorManager.RegisterLogger(GetType(RecordingLogger))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Dispose()
        m_Folder.Dispose()
    End Sub

    <Fact>
    Public Sub CatalogueIsFetchedOverHttp()
        m_Server.Files("catalogue.xml") = SampleCatalogue().ToString()
        Dim package As New Package With {.Name = "Remote", .LocationType = "Web", .DownloadLink = m_Server.BaseUri & "catalogue.xml"}
        ' No current manager is given; DownloadUpdates builds a new one and stores it as
        ' UpdatesManager.
        Dim fetcher As New UriUpdateManager(Nothing, package)
        Dim fetched As UpdateManager = fetcher.DownloadUpdates()
        Assert.Same(fetched, fetcher.UpdatesManager)
        Assert.True(fetched.IsClientManager)
        Assert.Equal(LoadCatalogue(SampleCatalogue()).GetXml(), fetched.GetXml())
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub CataloguePublishedToAFolderIsFetchedBack(compress As Boolean)
        Dim link As String = m_Folder.File("published/catalogue.xml")
        Dim package As New Package With {.Name = "Local", .LocationType = "filesystem", .DownloadLink = link, .Compressed = compress}
        Dim manager As UpdateManager = LoadCatalogue(SampleCatalogue())
        Dim expected As String = manager.GetXml()

        Assert.True(New UriUpdateManager(manager, package).UploadUpdates(compress))
        ' A compressed upload is a zip archive, whose text starts with PK; an uncompressed one is
        ' the plain XML.
        Assert.Equal(compress, File.ReadAllText(link).StartsWith("PK"))
        ' Fetching into a fresh, empty manager must rebuild the same XML that was uploaded.
        Dim fetched As UpdateManager = New UriUpdateManager(New UpdateManager(True), package).DownloadUpdates()
        Assert.Equal(expected, fetched.GetXml())
    End Sub

    ''' <summary>
    ''' Published to an FTP server, in its root or in folders made on the way, the catalogue is
    ''' fetched back the same.
    ''' </summary>
    <Fact>
    Public Sub CataloguePublishedOverFtpIsFetchedBack()
        Dim manager As UpdateManager = LoadCatalogue(SampleCatalogue())
        Dim expected As String = manager.GetXml()
        Using server As New FtpServer(Directory.CreateDirectory(m_Folder.File("ftp")).FullName)
            ' For the second link, folders a and b don't exist yet on the server, so the upload
            ' has to create them.
            For Each link As String In {"catalogue.xml", "a/b/catalogue.xml"}
                Dim package As New Package With {.Name = "Ftp", .LocationType = "web", .DownloadLink = server.BaseUri & link}
                Assert.True(New UriUpdateManager(manager, package).UploadUpdates(False))
                Assert.Equal(expected, New UriUpdateManager(Nothing, package).DownloadUpdates().GetXml())
            Next
        End Using
    End Sub

    <Theory>
    <InlineData("gone.xml", "The package ""Remote"" is unavailable.")>
    <InlineData("junk.xml", "Unable to load configuration")>
    <InlineData("junk.zip", "EOF in header")>
    <InlineData("", "You must configure a valid web address")>
    Public Sub FailedFetchKeepsTheCurrentManagerAndLogsWhy(name As String, message As String)
        ' junk.xml is XML without the expected catalogue, and junk.zip is not an archive, so each
        ' case fails at a different step.
        m_Server.Files("junk.xml") = "<Catalogue/>"
        m_Server.Files("junk.zip") = "no zip archive"
        ' An empty name becomes a single-space link, which is not a usable address; a .zip name
        ' turns compression on, so the archive reader runs.
        Dim package As New Package With {.Name = "Remote", .LocationType = "web", .DownloadLink = If(name = "", " ", m_Server.BaseUri & name), .Compressed = name.EndsWith(".zip")}
        Dim current As New UpdateManager(True)
        Dim fetcher As New UriUpdateManager(current, package)
        Assert.Null(fetcher.DownloadUpdates())
        Assert.Same(current, fetcher.UpdatesManager)
        Assert.Contains(message, RecordingLogger.Messages.Last())
    End Sub

End Class
