''' <summary>
''' Tests installing updates. It covers a versioned file found by its pattern under a lookup folder,
''' and APB and XIF updates placed under the LonWorks import folder named in the registry. It also
''' covers a setup program that is waited for and a setup update whose registry key is absent. The
''' "LonWorks Path" value is read when an instance is built. Dispose writes it back, or deletes it
''' if it was absent, so the registry test leaves that value as it found it.
''' </summary>
Public Class InstallTests
    Implements IDisposable

    ''' <summary>
    ''' On 64-bit Windows, HKLM\SOFTWARE as 32-bit programs see it lies under Wow6432Node, so that
    ''' path is used there and the plain one otherwise.
    ''' </summary>
    Private Shared ReadOnly LonWorksKey As String = If(Environment.Is64BitOperatingSystem, "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\LonWorks", "HKEY_LOCAL_MACHINE\SOFTWARE\LonWorks")

    Private ReadOnly m_Folder As New TestFolder()
    ''' <summary>
    ''' Read before any test writes it; Registry.GetValue gives Nothing when the key or the value is
    ''' absent.
    ''' </summary>
    Private ReadOnly m_OldLonWorksPath As Object = Microsoft.Win32.Registry.GetValue(LonWorksKey, "LonWorks Path", Nothing)

    Public Sub New()
        ErrorManager.ShowMessages = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_OldLonWorksPath IsNot Nothing Then
            Microsoft.Win32.Registry.SetValue(LonWorksKey, "LonWorks Path", m_OldLonWorksPath)
        Else
            ' OpenSubKey takes the path without the hive name and gives Nothing for a missing key,
            ' hence the null-conditional call; False keeps a missing value from throwing.
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(LonWorksKey.Substring("HKEY_LOCAL_MACHINE\".Length), True)
                key?.DeleteValue("LonWorks Path", False)
            End Using
        End If
        m_Folder.Dispose()
    End Sub

    <Fact>
    Public Sub VersionedFileIsFoundInItsLookupFolderAndInstalledThere()
        ' {tmp} expands to the temp folder, which holds the test folder.
        Dim installed As String = "{tmp}/" & Path.GetFileName(m_Folder.Path) & "/installed"
        Dim manager As UpdateManager = LoadCatalogue(
            <Groups><Group Name="G"><Updates><Update Type="VerFile">
                <UpdateName>App</UpdateName>
                <IsActive>True</IsActive>
                <ServerVersion>1.5.0</ServerVersion>
                <VersionPattern><%= VersionPattern("app", "bin") %></VersionPattern>
                <LookupFolder><%= installed %></LookupFolder>
                <DestinationFolder><%= installed %></DestinationFolder>
            </Update></Updates></Group></Groups>)
        Dim app = DirectCast(manager.Update("App"), VersionedFileUpdate)
        Assert.False(app.IsInstalled())
        Assert.False(app.IsUpToDate())
        Assert.Equal("0.0", app.GetVersionInfo())

        ' The highest version in the folder and its subfolders counts; other names do not.
        m_Folder.File("installed/app_1.2.bin", "1.2")
        m_Folder.File("installed/old/app_1.4.0.bin", "1.4")
        ' Right name and version form but the wrong extension: were the extension ignored, 9.9.0
        ' would win.
        m_Folder.File("installed/app_9.9.0.txt", "no")
        Assert.True(app.IsInstalled())
        Assert.False(app.IsUpToDate())
        ' 1.4.0 beats 1.2 because 4 > 2 in the minor part, yet stays below the server's 1.5.0:
        ' installed, not up to date.
        Assert.Equal("1.4.0", app.GetVersionInfo())

        ' Install copies the file into DestinationFolder under its own name, app_1.5.0.bin, which
        ' then matches the server version.
        app.LocalFilePath = m_Folder.File("download/app_1.5.0.bin", "new")
        Assert.True(app.Install())
        Assert.Equal("new", File.ReadAllText(m_Folder.File("installed/app_1.5.0.bin")))
        Assert.True(app.IsUpToDate())
        Assert.Equal("1.5.0", app.GetVersionInfo())

        ' gone.bin is never written, so Install throws FileNotFoundException rather than returning
        ' False.
        app.LocalFilePath = m_Folder.File("download/gone.bin")
        Assert.Throws(Of FileNotFoundException)(Function() app.Install())
    End Sub

    <Fact>
    Public Sub LonWorksUpdatesInstallInsideTheImportFolder()
        Dim lonWorks As String = m_Folder.File("LonWorks")
        ' Writing under HKEY_LOCAL_MACHINE needs administrator rights on Windows.
        Microsoft.Win32.Registry.SetValue(LonWorksKey, "LonWorks Path", lonWorks)
        Dim manager As UpdateManager = LoadCatalogue(
            <Groups><Group Name="G"><Updates>
                <Update Type="APB">
                    <UpdateName>Device</UpdateName>
                    <ServerVersion>2.1</ServerVersion>
                    <VersionPattern><%= VersionPattern("dev", "apb") %></VersionPattern>
                    <LookupFolder>Devices</LookupFolder>
                    <DestinationFolder>Devices</DestinationFolder>
                </Update>
                <Update Type="XIF">
                    <UpdateName>Iface</UpdateName>
                    <ServerVersion>1.0</ServerVersion>
                    <VersionPattern><%= VersionPattern("iface", "xif") %></VersionPattern>
                    <LookupFolder>Xif</LookupFolder>
                    <DestinationFolder>Xif</DestinationFolder>
                </Update>
                <Update Type="APB">
                    <UpdateName>Escape</UpdateName>
                    <DestinationFolder>../../Outside</DestinationFolder>
                </Update>
            </Updates></Group></Groups>)
        Dim device = DirectCast(manager.Update("Device"), ApbUpdate)
        Dim iface = DirectCast(manager.Update("Iface"), XifUpdate)
        Assert.False(device.IsInstalled())
        Assert.False(iface.IsInstalled())
        ' Relative destinations are joined under <LonWorks Path>\Import, so Devices becomes
        ' ...\LonWorks\Import\Devices.
        Assert.Equal(Path.Combine(lonWorks, "Import", "Devices"), device.GetAbsoluteDestinationFolder())
        Assert.Equal(Path.Combine(lonWorks, "Import", "Xif"), iface.GetAbsoluteDestinationFolder())

        device.LocalFilePath = m_Folder.File("download/dev_2.1.apb", "apb")
        device.NxeLocalFilePath = m_Folder.File("download/dev_2.1.nxe", "nxe")
        iface.LocalFilePath = m_Folder.File("download/iface_1.0.xif", "xif")
        Assert.True(device.Install())
        Assert.True(iface.Install())
        ' The NXE file lands beside the APB in the same destination folder.
        Assert.Equal("nxe", File.ReadAllText(Path.Combine(lonWorks, "Import", "Devices", "dev_2.1.nxe")))
        For Each update As VersionedFileUpdate In {device, iface}
            Assert.True(update.IsInstalled())
            Assert.True(update.IsUpToDate())
        Next
        ' 2.1 is read from the installed dev_2.1.apb through the dev/apb pattern.
        Assert.Equal("2.1", device.GetVersionInfo())

        ' ../../Outside climbs from LonWorks\Import up to the test folder itself, so the check is
        ' for m_Folder's own Outside folder, which Install must not create.
        Dim escape = DirectCast(manager.Update("Escape"), ApbUpdate)
        escape.LocalFilePath = device.LocalFilePath
        escape.NxeLocalFilePath = device.NxeLocalFilePath
        Assert.Throws(Of UnauthorizedAccessException)(Function() escape.Install())
        Assert.False(Directory.Exists(m_Folder.File("Outside")))
    End Sub

    ''' <summary>
    ''' A Setup update waits for its program; the install's cancel, pressed once it is over, changes
    ''' nothing.
    ''' </summary>
    <Fact>
    Public Async Function SetupInstallWaitsForItsProgramAndALateCancelIsHarmless() As Task
        ' /bin/sleep with argument 0.5 runs for half a second, which the elapsed-time check
        ' measures; the test needs a system that has that program.
        Dim setup As New SetupUpdate With {.LocalFilePath = "/bin/sleep", .CallArguments = "0.5"}
        Using cancel As New Threading.CancellationTokenSource()
            Dim started = DateTime.Now
            Assert.True(Await setup.InstallAsync(cancel.Token))
            ' Checking for 0.4 s rather than 0.5 leaves a margin for timer resolution.
            Assert.True(DateTime.Now - started >= TimeSpan.FromSeconds(0.4))
            cancel.Cancel()
        End Using
    End Function

    ''' <summary>
    ''' A Setup update whose version is read through a regex from a key that doesn't exist (the
    ''' program isn't installed) reports 0.0; one with no key at all is still written to a catalogue.
    ''' </summary>
    <Fact>
    Public Sub SetupUpdateWithoutItsRegistryKeyIsNotInstalledAndStillSaves()
        Dim manager As UpdateManager = LoadCatalogue(
            <Groups><Group Name="G"><Updates><Update Type="Setup">
                <UpdateName>Tool</UpdateName>
                <IsActive>True</IsActive>
                <ServerVersion>2.0</ServerVersion>
                <RegistryKeyName>HKEY_CURRENT_USER\Software\LibraryTests\NotInstalled</RegistryKeyName>
                <RegistryValueName>/regex=DisplayName:Tool (?&lt;Version&gt;[\d.]+)</RegistryValueName>
            </Update></Updates></Group></Groups>)
        Dim tool = DirectCast(manager.Update("Tool"), SetupUpdate)
        ' The regex form takes the Version group from the DisplayName value; with no key there is
        ' nothing to match.
        Assert.Equal("0.0", tool.GetVersionInfo())

        ' Only name, Active and ServerVersion are set, and every registry field is left unset.
        manager.Groups(0).AddUpdate(New SetupUpdate With {.UpdateName = "New", .Active = True, .ServerVersion = New Version(1, 0)})
        Assert.Contains("<UpdateName>New</UpdateName>", manager.GetXml())
    End Sub

End Class
