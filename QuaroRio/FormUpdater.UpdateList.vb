Imports Braretix.Shared.Runtime
Imports Braretix.SmartInstall.Shared
Imports Braretix.SmartInstall.Shared.Updates
Imports Braretix.Win.Controls
Imports System.IO

Partial Public Class FormUpdater
    Inherits Form

#Region "Methods"

    ''' <summary>
    ''' Rebuilds the list from the current tab, or from the tab passed in while a tab is being
    ''' selected. A tab whose Tag is not a Package (the "All" tab when there are several packages)
    ''' lists every package that has an update manager. m_LoadingUpdates stays True for the whole
    ''' fill. ItemChecked therefore still updates SelectedUpdates but neither records user choices
    ''' nor refreshes the status bar, so callers that need fresh counts call UpdateStatusBar
    ''' themselves.
    ''' </summary>
    Private Async Function LoadUpdates(Optional tab As TabPage = Nothing) As Task
        LayoutLogic.SuspendLayout(tabPlugins)
        ' Only the items are cleared. Groups stay and are reused by name below.
        lvwUpdates.Items.Clear()

        ' Flag to true
        m_LoadingUpdates = True

        ' Get list of update managers
        Dim updateManagers As New List(Of UpdateManager)

        ' Select all update managers (ActiveX and Plugins) or a specific one when a tab is selected
        Dim selectedPackage As Package = TryCast(If(tab, tabPlugins.SelectedTab).Tag, Package)
        ' A single package's tab carries that package in its Tag, so only its manager is listed.
        If selectedPackage Is Nothing Then
            For Each package As Package In My.ProcessManager.Packages.Packages
                If My.ProcessManager.UpdateManagers.ContainsKey(package) Then
                    updateManagers.Add(My.ProcessManager.UpdateManagers(package))
                End If
            Next
        Else
            Dim manager As UpdateManager = Nothing
            ' A package without a manager leaves the list empty, and the view shows nothing.
            If My.ProcessManager.UpdateManagers.TryGetValue(selectedPackage, manager) Then
                updateManagers.Add(manager)
            End If
        End If

        ' Add update per update manager
        For Each updateManager As UpdateManager In updateManagers
            For Each updateGroup As UpdateGroup In updateManager.Groups

                ' Group
                If lvwUpdates.Groups(updateGroup.Name) Is Nothing Then
                    ' Groups are keyed by name only, so groups with the same name from two
                    ' managers merge into one group in the view.
                    lvwUpdates.Groups.Add(updateGroup.Name, updateGroup.Name)
                End If

                ' Fill Items
                For Each update As UpdateBase In updateGroup.Updates
                    ' The display filter may leave this update out of the view.
                    ' CheckOrUncheckUpdate then finds no item with it as Tag, so nothing below
                    ' changes SelectedUpdates for it.
                    Await AddUpdateIntoView(update)
                    ' An update is auto-checked only if it is installed, out of date and
                    ' AutoSelect, and the user has no remembered choice for it. Because loading
                    ' flags are set, this check is not remembered, so the next load auto-checks it
                    ' again.
                    If update.IsInstalled AndAlso Not update.IsUpToDate AndAlso update.AutoSelect Then
                        'if "Show by" is 'Updates Available', the item is selected by default.
                        'also if the user has not manually unchecked it
                        If Not m_UserSelections.ContainsKey(update.Group.Name + update.UpdateName) Then
                            Await CheckOrUncheckUpdate(update, True)
                        End If
                    End If
                    ' A remembered choice is applied instead of the rule above; the two branches
                    ' never both run for one update, since the first needs the key to be absent.
                    If m_UserSelections.ContainsKey(update.Group.Name + update.UpdateName) Then
                        'if the user has already toggled the item, we force it to reflect the user's choices
                        Await CheckOrUncheckUpdate(update, m_UserSelections(update.Group.Name + update.UpdateName))
                    End If
                Next
            Next
        Next

        ' Select first update
        If lvwUpdates.Items.Count > 0 Then
            ' Selecting the first item gives the Select and Unselect menu items something to act
            ' on.
            lvwUpdates.Items(0).Selected = True
        End If

        ' Flag to false
        m_LoadingUpdates = False
        LayoutLogic.ResumeLayout(tabPlugins)
    End Function

    ''' <summary>
    ''' Fills the columns of an item that AddUpdateIntoView built with six cells: 0 name, 1 status,
    ''' 2 local version, 3 server version, 4 size, 5 readme link. The description is kept so column
    ''' 3 can become a link when it holds a URL.
    ''' </summary>
    Private Async Function FormatListViewItem(item As ListViewItem) As Task
        Dim description As String = Nothing
        If TypeOf item.Tag Is UpdateBase Then

            ' Description
            Dim update As UpdateBase = DirectCast(item.Tag, UpdateBase)
            If Not String.IsNullOrEmpty(update.Description) Then
                description = update.Description
            End If

            ' isInstalled / Up to date
            If update.IsInstalled Then
                ' The first five columns are coloured by status; column 5 keeps its own link
                ' style.
                If Not update.IsUpToDate Then
                    item.SubItems(1).Text = "Need update"
                    item.SubItems(0).ForeColor = Color.Red
                    item.SubItems(1).ForeColor = Color.Red
                    item.SubItems(2).ForeColor = Color.Red
                    item.SubItems(3).ForeColor = Color.Red
                    item.SubItems(4).ForeColor = Color.Red
                Else
                    item.SubItems(1).Text = "Up to date"
                    item.SubItems(0).ForeColor = Color.Green
                    item.SubItems(1).ForeColor = Color.Green
                    item.SubItems(2).ForeColor = Color.Green
                    item.SubItems(3).ForeColor = Color.Green
                    item.SubItems(4).ForeColor = Color.Green
                End If
            Else
                ' Not installed and with no version available reads "N/A" rather than "Not
                ' installed".
                If TypeOf update Is IVersionOwner AndAlso DirectCast(update, IVersionOwner).VersionIsNotAvailable Then
                    item.SubItems(1).Text = "N/A"
                Else
                    item.SubItems(1).Text = "Not installed"
                End If
                item.SubItems(0).ForeColor = Color.Black
                item.SubItems(1).ForeColor = Color.Black
                item.SubItems(2).ForeColor = Color.Black
                item.SubItems(3).ForeColor = Color.Black
                item.SubItems(4).ForeColor = Color.Black
            End If

            ' In Visual Basic, Nothing compares equal to String.Empty, so a missing location also
            ' means no readme link.
            If Not update.ReadMeFileLocation = String.Empty Then
                ' Without this, the item's own font and colour override the sub-item settings that
                ' follow.
                item.UseItemStyleForSubItems = False
                item.SubItems(5).Text = "View readme"
                item.SubItems(5).Font = m_ReadmeFont
                item.SubItems(5).ForeColor = ColorTranslator.FromHtml("#0A99D5")
                ' lvwUpdates_TextLinkClick reads this Tag back when column 5 is clicked.
                item.SubItems(5).Tag = update.ReadMeFileLocation
                lvwUpdates.AddTextLink(item, 5)
            End If
        End If

        ' Compare available versions to version numbers
        If TypeOf item.Tag Is IVersionOwner Then

            ' Local version
            Dim owner As IVersionOwner = DirectCast(item.Tag, IVersionOwner)
            If owner.VersionIsNotAvailable Then
                item.SubItems(2).Text = "N/A"
            Else
                ' A new System.Version is 0.0, so a version of 0.0 or lower leaves the column
                ' blank.
                If owner.LocalVersion > m_EmptyVersion Then
                    If String.IsNullOrEmpty(owner.VersionFormat) Then
                        item.SubItems(2).Text = owner.LocalVersion.ToString
                    Else
                        ' Components of System.Version that were never set are -1, so a trailing
                        ' ".-1" is cut repeatedly. For example, format "{0}.{1}.{2}.{3}" with
                        ' version 2.5 gives "2.5.-1.-1", then "2.5".
                        Dim version As String = String.Format(owner.VersionFormat, owner.LocalVersion.Major, owner.LocalVersion.Minor, owner.LocalVersion.Build, owner.LocalVersion.Revision)
                        Do While version.EndsWith(".-1")
                            version = version.Remove(version.Length - 3, 3)
                        Loop
                        item.SubItems(2).Text = version
                    End If
                End If
            End If

            ' Server version
            If owner.ServerVersion > m_EmptyVersion Then
                If String.IsNullOrEmpty(owner.VersionFormat) Then
                    item.SubItems(3).Text = owner.ServerVersion.ToString
                Else
                    Dim version As String = String.Format(owner.VersionFormat, owner.ServerVersion.Major, owner.ServerVersion.Minor, owner.ServerVersion.Build, owner.ServerVersion.Revision)
                    Do While version.EndsWith(".-1")
                        version = version.Remove(version.Length - 3, 3)
                    Loop
                    item.SubItems(3).Text = version
                    ' Only with a VersionFormat and an absolute URL as description does the server
                    ' version become a link, opened by Process.Start from its Tag.
                    If Not String.IsNullOrEmpty(description) AndAlso Uri.IsWellFormedUriString(description, UriKind.Absolute) Then
                        item.UseItemStyleForSubItems = False
                        lvwUpdates.AddTextLink(item, 3)
                        item.SubItems(3).Text = version + ", see what's new"
                        item.SubItems(3).Font = m_ReadmeFont
                        item.SubItems(3).ForeColor = ColorTranslator.FromHtml("#0A99D5")
                        item.SubItems(3).Tag = description
                    End If
                End If
            End If

            If TypeOf item.Tag Is DownloadableUpdate Then
                Dim update As DownloadableUpdate = DirectCast(item.Tag, DownloadableUpdate)
                ' The size includes the readme, as in UpdateStatusBar, and zero shows "Empty".
                item.SubItems(4).Text = Await GetFormattedFileSize(update.UpdateSize + update.ReadMeFileSize, "Empty")
            End If

            ' Add some text to tooltip if the item is a setup file
            If (TypeOf item.Tag Is SetupUpdate) AndAlso CType(item.Tag, SetupUpdate).IsSmartInstaller Then
                item.ToolTipText = "The latest version of the this Braretix Software Update application is available." + vbCrLf + "If this file is selected, it will be installed at the end."
            End If
        End If
    End Function

    ''' <summary>
    ''' Compute file size into readable string
    ''' </summary>
    ''' <param name="size">The file size in bytes</param>
    Private Async Function GetFormattedFileSize(size As Long, zeroText As String) As Task(Of String)
        ' Units step by 1024. For example, 1536 gives "1.5 kB" and 5242880 gives "5.0 MB"; the /
        ' operator divides as Double, so fractions survive.
        If size = 0 Then
            Return zeroText
        ElseIf size < 1024 Then
            Return size & " B"
        ElseIf size < 1048576 Then
            Return String.Format("{0:#,0.0} kB", size / 1024)
        ElseIf size < 1073741824 Then
            Return String.Format("{0:#,0.0} MB", size / 1048576)
        Else
            Return String.Format("{0:#,0.0} GB", size / 1073741824)
        End If
    End Function

    ''' <summary>
    ''' Column 3 opens the URL stored in its Tag, and column 5 downloads the readme to the temp
    ''' folder and opens it. Column 0 shows the description in a popup link.
    ''' </summary>
    Private Async Sub lvwUpdates_TextLinkClick(sender As Object, e As TextLinkClickEventArgs) Handles lvwUpdates.TextLinkClick
        If e.Column = 0 Then
            Dim description As New UpdateDescription()
            description.UltraFormattedLinkLabel1.TreatValueAs = Infragistics.Win.FormattedLinkLabel.TreatValueAs.FormattedText
            description.Description = $"<a href='{CType(e.Item.Tag, UpdateBase).Description}'>Show ""What's New?"" page.</a>"
            description.Location = MousePosition
            description.Show()
        ElseIf e.Column = 3 Then
            Process.Start(e.Item.SubItems(3).Tag)
        ElseIf e.Column = 5 Then
            Dim filepath As String = e.Item.SubItems(5).Tag
            ' The file name is the last path segment after turning backslashes into slashes, so
            ' "docs\a/readme.txt" gives "readme.txt".
            Dim parts As Array = filepath.Replace("\", "/").Split("/")
            Dim destination = System.IO.Path.GetTempPath() + parts(parts.GetUpperBound(0))
            ' A stale copy is deleted first, and any failure to delete is ignored, so the download
            ' is still attempted.
            Try
                If File.Exists(destination) Then
                    File.Delete(destination)
                End If
            Catch ex As IOException
            Catch ex As Exception
            End Try

            Dim downloadFileInfo = New Braretix.Shared.Net.DownloadFileInfo(destination, New Uri(filepath), False)
            Dim manager = New Braretix.SmartInstall.Shared.Net.WebManager()
            manager.Files.Add(downloadFileInfo)

            ' The transfer is synchronous and blocks the UI thread, hence the wait cursor. Errors
            ' are logged, and Finally always restores the cursor.
            Try
                Me.Cursor = Cursors.WaitCursor
                manager.StartTransferSync()
                Process.Start(downloadFileInfo.LocalFileName)
            Catch ex As Exception
                ErrorManager.LogError(ex)
            Finally
                manager.Files.Clear()
                Me.Cursor = Cursors.Default
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Builds the item with five empty sub-items, so every column index used by FormatListViewItem
    ''' exists. It adds the item only when the update passes the selected display filter. A
    ''' filtered-out item has no ListView and is neither formatted nor kept.
    ''' </summary>
    Private Async Function AddUpdateIntoView(update As UpdateBase) As Task
        Dim item As New ListViewItem(update.UpdateName)
        item.Tag = update
        ' The group must already exist; LoadUpdates adds it by name first.
        item.Group = lvwUpdates.Groups(update.Group.Name)
        item.SubItems.Add("")
        item.SubItems.Add("")
        item.SubItems.Add("")
        item.SubItems.Add("")
        item.SubItems.Add("")
        ' Under ShowFilesNeedingUpdate, an installed, up-to-date update is not added; any display
        ' type not listed here adds nothing.
        Select Case SelectedTypeOfDisplay
            Case DisplayType.ShowAllFiles
                lvwUpdates.Items.Add(item)
            Case DisplayType.ShowFilesNeedingUpdate
                If update.IsInstalled AndAlso Not update.IsUpToDate Then
                    lvwUpdates.Items.Add(item)
                End If
            Case DisplayType.ShowInstalledFiles
                If update.IsInstalled Then
                    lvwUpdates.Items.Add(item)
                End If
        End Select
        If Not item.ListView Is Nothing Then
            Await FormatListViewItem(item)
        End If
    End Function

#End Region

End Class
