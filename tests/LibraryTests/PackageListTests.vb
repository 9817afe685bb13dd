''' <summary>
''' Checks reading, sorting, writing and downloading of package lists through both
''' PackageListManaged and PackageList. PackagesXml lists Plugins before General although their
''' Order values are the other way round, so document order and sorted order can be told apart.
''' Written and downloaded files go to a fresh temporary folder that Dispose removes. The
''' constructor turns off ErrorManager's message boxes.
''' </summary>
Public Class PackageListTests
    Implements IDisposable

    Private ReadOnly m_Folder As New TestFolder()

    Public Sub New()
        ErrorManager.ShowMessages = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Folder.Dispose()
    End Sub

    ''' <summary>
    ''' Plugins leaves out LocationType and AuthenticationRequired so that their defaults are
    ''' tested; General is the package with a file-system link and a username.
    ''' </summary>
    Private Shared ReadOnly PackagesXml As XElement =
        <PackageList>
            <Packages maintenance="True">
                <Package>
                    <Name>Plugins</Name>
                    <DownloadLink>http://127.0.0.1/plugins.zip</DownloadLink>
                    <Order>2</Order>
                    <Compressed>True</Compressed>
                    <LocationDependencies>C:\LonWorks</LocationDependencies>
                </Package>
                <Package>
                    <Name>General</Name>
                    <LocationType>filesystem</LocationType>
                    <DownloadLink>packages\general.xml</DownloadLink>
                    <AuthenticationRequired>True</AuthenticationRequired>
                    <AuthenticationUsername>reader</AuthenticationUsername>
                    <Order>1</Order>
                </Package>
            </Packages>
        </PackageList>

    <Fact>
    Public Sub PackageListIsReadInDocumentOrderAndWrittenBack()
        ' Both classes parse the same text, so the loop checks that they agree on the maintenance
        ' flag and on package order.
        Dim managed As PackageListManaged = PackageListManaged.FromXml(PackagesXml.ToString())
        Dim plain As PackageList = PackageList.FromXml(PackagesXml.ToString())
        For Each list As PackageList In {managed, plain}
            Assert.True(list.MaintenanceEnabled)
            Assert.Equal({"Plugins", "General"}, list.Packages.Select(Function(p) p.Name))
        Next
        ' Looked up as PLUGINS, so the name match ignores case.
        Dim plugins As Package = managed.GetPackageByName("PLUGINS")
        ' LocationType is absent from the XML, so web is the default; AuthenticationRequired
        ' likewise defaults to off.
        Assert.Equal("web", plugins.LocationType)
        Assert.True(plugins.Compressed)
        Assert.False(plugins.AuthenticationRequired)
        Assert.Equal("reader", managed.Packages(1).AuthenticationUsername)
        ' Sorting goes by Order: General (1) comes before Plugins (2).
        managed.SortPackages()
        Assert.Equal({"General", "Plugins"}, managed.Packages.Select(Function(p) p.Name))

        Dim fileName As String = m_Folder.File("packages.xml")
        ' Flipped before writing, so a False on reread can only come from the written file.
        managed.MaintenanceEnabled = False
        managed.WriteXmlToFile(fileName)
        Dim reread As PackageList = PackageList.FromXml(IO.File.ReadAllText(fileName))
        Assert.False(reread.MaintenanceEnabled)
        ' Each package is compared as one joined string of its fields, so the file must keep the
        ' sorted order and every value.
        Assert.Equal(managed.Packages.Select(Function(p) $"{p.Name}|{p.LocationType}|{p.DownloadLink}|{p.Order}|{p.Compressed}|{p.AuthenticationRequired}|{p.LocationDependencies}"),
                     reread.Packages.Select(Function(p) $"{p.Name}|{p.LocationType}|{p.DownloadLink}|{p.Order}|{p.Compressed}|{p.AuthenticationRequired}|{p.LocationDependencies}"))
    End Sub

    ''' <summary>
    ''' Each package is downloaded to a file of its own; one that the server doesn't have fails the
    ''' download, and no error page stands in for its file.
    ''' </summary>
    <Fact>
    Public Async Function PackagesAreDownloadedAndAMissingOneFailsTheDownload() As Task
        ' Links are built from the server's address, which is known only once the server has
        ' started.
        Using server As New TestServer(), list As PackageListManaged = PackageListManaged.FromXml(
                <Packages>
                    <Package><Name>A</Name><DownloadLink><%= server.BaseUri %>a.pkg</DownloadLink></Package>
                    <Package><Name>B</Name><DownloadLink><%= server.BaseUri %>b.pkg</DownloadLink></Package>
                </Packages>.ToString())
            ' Only a.pkg is served; a request for b.pkg answers 404.
            server.Files("a.pkg") = "package a"
            ' Any exception type is accepted; the test only needs the missing package to fail the
            ' whole call.
            Await Assert.ThrowsAnyAsync(Of Exception)(Function() list.DownloadCompressedPackages())
            ' A's file holds exactly what the server sent, so a package fetched before the failing
            ' one is kept.
            Assert.Equal("package a", IO.File.ReadAllText(list.Packages(0).FileName))
            Assert.False(IO.File.Exists(list.Packages(1).FileName))
        End Using
    End Function

    <Fact>
    Public Sub PackageListWithoutPackagesOrWithAnUnreadableMaintenanceFlagIsRejected()
        ' <Catalogue/> has no Packages element, and both parsers raise XmlException for it.
        Assert.Throws(Of Xml.XmlException)(Function() PackageListManaged.FromXml("<Catalogue/>"))
        Assert.Throws(Of Xml.XmlException)(Function() PackageList.FromXml("<Catalogue/>"))
        ' The maintenance attribute must parse as a Boolean; yes fails with FormatException rather
        ' than counting as false.
        Assert.Throws(Of FormatException)(Function() PackageListManaged.FromXml("<Packages maintenance=""yes""/>"))
    End Sub

End Class
