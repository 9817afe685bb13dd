''' <summary>
''' Checks how UpdateManager reads and writes catalogues. One test loads a sample catalogue from a
''' file and checks groups, update types, dependency links, credentials, dates and sizes, then
''' writes it back and reloads it for comparison. Another applies each display filter, and a third
''' feeds it input that cannot be read. Each instance owns a TestFolder, freed in Dispose, and
''' switches off ErrorManager.ShowMessages before any test runs.
''' </summary>
Public Class CatalogueTests
    Implements IDisposable

    Private ReadOnly m_Folder As New TestFolder()

    Public Sub New()
        ErrorManager.ShowMessages = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Folder.Dispose()
    End Sub

    <Fact>
    Public Sub CatalogueLoadsEachUpdateTypeAndWritesBackTheSame()
        Dim fileName As String = m_Folder.File("catalogue.xml", SampleCatalogue().ToString())
        Dim manager As New UpdateManager(True)
        Assert.True(manager.LoadXmlFromFile(fileName))

        Assert.Equal({"Tools", "Plugins"}, manager.Groups.Select(Function(g) g.Name))
        ' Seven updates across both groups, listed group by group in catalogue order; the one left
        ' out on write-back makes the reloaded count six.
        Assert.Equal({GetType(SetupUpdate), GetType(GenericUpdate), GetType(GenericUpdate), GetType(VersionedFileUpdate), GetType(VersionedFileUpdate), GetType(XifUpdate), GetType(ApbUpdate)},
                     manager.Groups.SelectMany(Function(g) g.Updates).Select(Function(u) u.GetType()))
        Dim app = DirectCast(manager.Update("App"), VersionedFileUpdate)
        Assert.Same(manager.Update("Setup Tool"), app.Dependencies.Single().Update)
        Assert.Same(manager, app.Manager)
        Assert.Equal("reader", app.DownloadCredentials.UserName)
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), app.LastWriteTime)
        Assert.Equal(New Version(1, 5, 0), app.ServerVersion)
        Assert.Equal("/quiet", DirectCast(manager.Update("Setup Tool"), SetupUpdate).CallArguments)
        Dim device = DirectCast(manager.Update("Device"), ApbUpdate)
        Assert.Equal("http://127.0.0.1/dev_2.1.nxe", device.NxeDownloadLocation)
        ' The expected 8 is written as two sizes added, 3 + 5.
        Assert.Equal(3 + 5, device.UpdateSize)

        ' Written back, the inactive update is left out; the rest loads again the same.
        Dim copyName As String = m_Folder.File("copy.xml")
        Assert.True(manager.WriteXmlToFile(copyName))
        Dim copy As New UpdateManager(True)
        Assert.True(copy.LoadXmlFromFile(copyName))
        Assert.Equal(6, copy.GetTotalUpdateCount(True))
        ' Comparing both managers' whole XML covers the fields not asserted one by one above.
        Assert.Equal(manager.GetXml(), copy.GetXml())
        ' Assert.Same needs the copy's own Setup Tool object, so the dependency is linked again on
        ' the new load rather than carried over.
        Assert.Same(copy.Update("Setup Tool"), DirectCast(copy.Update("App"), VersionedFileUpdate).Dependencies.Single().Update)
    End Sub

    ''' <summary>
    ''' Both groups stay even when a filter empties them, as the NothingSelected row shows with no
    ''' updates at all.
    ''' </summary>
    <Theory>
    <InlineData(DisplayType.ShowAllFiles, "Setup Tool,Gen Old,Gen New,Old Doc,App,Iface,Device")>
    <InlineData(DisplayType.ShowInstalledFiles, "Gen Old,Gen New")>
    <InlineData(DisplayType.ShowFilesNeedingUpdate, "Gen Old")>
    <InlineData(DisplayType.NothingSelected, "")>
    Public Sub DisplayFilterKeepsTheMatchingUpdates(filter As DisplayType, expected As String)
        Dim manager As New UpdateManager(True)
        Assert.True(manager.LoadFromXml(SampleCatalogue().ToString(), filter))
        Assert.Equal({"Tools", "Plugins"}, manager.Groups.Select(Function(g) g.Name))
        Assert.Equal(expected, String.Join(",", manager.Groups.SelectMany(Function(g) g.Updates).Select(Function(u) u.UpdateName)))
    End Sub

    <Fact>
    Public Sub UnreadableCatalogueLeavesTheManagerEmpty()
        ' The manager starts filled, so the failed load below is seen to clear it rather than
        ' merely leave it untouched.
        Dim manager As UpdateManager = LoadCatalogue(SampleCatalogue())
        Assert.False(manager.LoadFromXml("<Groups>"))
        Assert.Empty(manager.Groups)
        ' XML that is well formed but is not a Groups catalogue also gives False.
        Assert.False(manager.LoadFromXml("<Catalogue/>"))
        ' A file that was never written gives False rather than an exception.
        Assert.False(manager.LoadXmlFromFile(m_Folder.File("missing.xml")))
    End Sub

End Class
