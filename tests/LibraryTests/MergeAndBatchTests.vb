''' <summary>
''' Checks that merging one update manager into another moves its groups and updates into the
''' target, and that an install batch file gets one command per installable update, in list order.
''' Each test gets a fresh temporary folder, which Dispose deletes. The constructor turns off
''' ErrorManager's message boxes and registers RecordingLogger, so a failing call's reason can be
''' read back from RecordingLogger.Messages.
''' </summary>
Public Class MergeAndBatchTests
    Implements IDisposable

    Private ReadOnly m_Folder As New TestFolder()

    Public Sub New()
        ErrorManager.ShowMessages = False
        ' Messages is Shared and only grows, so tests look at its last entry, which the call just
        ' made wrote.
        ErrorManager.RegisterLogger(GetType(RecordingLogger))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Folder.Dispose()
    End Sub

    <Fact>
    Public Sub MergedGroupsAndUpdatesKeepTheirOrderAheadOfTheTargets()
        Dim source As UpdateManager = LoadCatalogue(SampleCatalogue())
        ' The target spells its group PLUGINS while the source has Plugins; the asserts below
        ' expect one merged group under the target's spelling, so group names match ignoring case.
        Dim target As UpdateManager = LoadCatalogue(
            <Groups>
                <Group Name="PLUGINS"><Updates><Update Type="Generic"><UpdateName>Existing</UpdateName></Update></Updates></Group>
                <Group Name="Extras"/>
            </Groups>)
        Dim package As New Package With {.Name = "Remote", .LocationType = "web"}
        ' Taken before the merge, because afterwards the source holds no updates.
        Dim app As UpdateBase = source.Update("App")

        source.MergeManager(target, package)

        ' Tools, which is new to the target, comes first, and Extras, which only the target has,
        ' stays last.
        Assert.Equal({"Tools", "PLUGINS", "Extras"}, target.Groups.Select(Function(g) g.Name))
        Assert.Equal({"Setup Tool", "Gen Old", "Gen New", "Old Doc"}, target.Groups(0).Updates.Select(Function(u) u.UpdateName))
        ' Merged updates go ahead of the target's own Existing, in source order.
        Assert.Equal({"App", "Iface", "Device", "Existing"}, target.Groups(1).Updates.Select(Function(u) u.UpdateName))
        ' The same object moves across: its Manager is now the target, and the merge package is
        ' recorded in its Tag list.
        Assert.Same(target, app.Manager)
        Assert.Equal({package}, DirectCast(app.Tag, List(Of Package)))
        Assert.Equal(0, source.GetTotalUpdateCount(True))
        ' Merging with a web package leaves App's DownloadLocation at its catalogue DownloadLink.
        Assert.Equal("http://127.0.0.1/app_1.5.0.bin", DirectCast(app, SingleFileUpdate).DownloadLocation)
    End Sub

    <Fact>
    Public Sub InstallBatchRunsEachUpdateInListOrderFromTheBatchFolder()
        Dim manager As UpdateManager = LoadCatalogue(
            <Groups><Group Name="G"><Updates>
                <Update Type="Setup">
                    <UpdateName>Smart</UpdateName>
                    <IsSmartInstaller>True</IsSmartInstaller>
                </Update>
                <Update Type="VerFile">
                    <UpdateName>App</UpdateName>
                    <LocalUpdatePath><%= m_Folder.File("download/app_1.5.0.bin") %></LocalUpdatePath>
                    <DestinationFolder><%= m_Folder.File("installed") %></DestinationFolder>
                </Update>
                <Update Type="Generic">
                    <UpdateName>Gen</UpdateName>
                </Update>
                <Update Type="Setup">
                    <UpdateName>Setup Tool</UpdateName>
                    <LocalUpdatePath><%= m_Folder.File("download/setup.exe") %></LocalUpdatePath>
                    <CallArguments>/quiet</CallArguments>
                </Update>
            </Updates></Group></Groups>)
        Dim batch As String = m_Folder.File("batch/install.bat")
        ' The batch sits in batch/, so each path it writes is relative to that folder and begins
        ' with .. and the separator.
        Dim up As String = ".." & Path.DirectorySeparatorChar
        ' A copy of the smart installer adds nothing either.
        Dim updates As New List(Of UpdateBase)(manager.Groups(0).Updates) From {manager.Update("Smart").Clone()}

        Assert.True(UpdateManager.GenerateInstallBatchFile(updates, batch))

        Dim lines As String() = File.ReadAllLines(batch).Where(Function(l) l <> "" AndAlso Not l.StartsWith("echo")).ToArray()
        ' Only App (md of its destination, then a binary copy) and Setup Tool (run with its
        ' arguments) yield commands; Smart, its clone and Gen add none.
        Assert.Equal({"@echo off",
                      $"md ""{up}installed""",
                      $"copy /B /Y ""{up}download{Path.DirectorySeparatorChar}app_1.5.0.bin""  ""{up}installed""",
                      $"""{up}download{Path.DirectorySeparatorChar}setup.exe"" /quiet",
                      "PAUSE"}, lines)

        ' A batch folder that can't be made (a file of that name is in the way) is logged.
        m_Folder.File("blocked", "a file")
        ' Returns False instead of throwing when the batch folder can't be made.
        Assert.False(UpdateManager.GenerateInstallBatchFile(manager.Groups(0).Updates, m_Folder.File("blocked/install.bat")))
        Assert.Contains("blocked", RecordingLogger.Messages.Last())
    End Sub

End Class
