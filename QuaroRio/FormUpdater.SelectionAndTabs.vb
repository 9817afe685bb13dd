' Keeps the updater form's update list in step with the process manager's selected updates, and
' builds one tab per package. Checking or unchecking an item adds or removes its update in
' SelectedUpdates by a group-and-name key. Outside a load, it also records the choice in
' m_UserSelections and refreshes the status bar. Switching tabs moves the single shared list view
' onto the new tab and reloads it. The flags m_ManualChange and m_LoadingUpdates are shared state
' that silence these reactions while code, not the user, changes the view.
Imports Braretix.SmartInstall
Imports Braretix.SmartInstall.Shared.Updates
Imports Braretix.Helpers
Imports Braretix.LogManagerNS
Imports Braretix.Win
Imports Braretix.Win.Controls
Imports Braretix.SmartInstall.Shared
Imports Version = Braretix.SmartInstall.Shared.Version

Partial Public Class FormUpdater
    Inherits Form

#Region "Fields"

#End Region

#Region "CheckBoxes management"
    Private Async Sub lvwUpdates_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles lvwUpdates.ItemChecked
        If e.Item IsNot Nothing Then
            Dim update = CType(e.Item.Tag, UpdateBase)
            ' m_ManualChange is true while the list view is being reparented, so check events
            ' raised then leave SelectedUpdates untouched.
            If update IsNot Nothing AndAlso Not m_ManualChange Then
                ' The key is the group name followed by the update name. It finds the update in
                ' SelectedUpdates, whichever instance was added, and is the key in m_UserSelections.
                Dim updateKey = update.Group.Name + update.UpdateName
                If e.Item.Checked Then
                    'Update is added to the list
                    If Not My.ProcessManager.SelectedUpdates.Any(Function(u) u.Group.Name + u.UpdateName = updateKey) Then
                        My.ProcessManager.SelectedUpdates.Add(update)
                    End If
                Else
                    'Update is removed from the list
                    My.ProcessManager.SelectedUpdates.RemoveAll(Function(u) u.Group.Name + u.UpdateName = updateKey)
                End If
                ' While updates are loading, check states are set by code, so they are neither
                ' stored as user choices nor shown in the status bar.
                If Not m_LoadingUpdates Then
                    If m_UserSelections.ContainsKey(updateKey) Then
                        m_UserSelections(updateKey) = e.Item.Checked
                    Else
                        m_UserSelections.Add(updateKey, e.Item.Checked)
                    End If
                End If

                If Not m_LoadingUpdates Then
                    Await UpdateStatusBar()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Items are matched by object reference, not by key. Setting Checked raises ItemChecked, which
    ''' then updates SelectedUpdates.
    ''' </summary>
    Private Async Function CheckOrUncheckUpdate(update As UpdateBase, check As Boolean) As Task
        For Each itm As ListViewItem In Me.lvwUpdates.Items
            If itm.Tag Is update Then
                itm.Checked = check
            End If
        Next
    End Function
#End Region

#Region "Managment of tabs"
    Private Async Function DisplayTabs() As Task
        ' The list view is on the selected tab: back to the first one before the others go.
        tabPlugins.SelectedIndex = 0
        'Delete all the tab pages except the first one (All)
        For i As Integer = tabPlugins.TabPages.Count - 1 To 1 Step -1
            tabPlugins.TabPages.RemoveAt(i)
        Next
        'Suppressing the layout stabilizes the interface when adding lots of tabs...
        LayoutLogic.SuspendLayout(tabPlugins)
        tabPlugins.TabPages(0).Tag = Nothing
        tabPlugins.TabPages(0).Text = "All"
        ' With a single package no extra tabs are made: the first tab is tagged with that package
        ' and takes its name instead of "All".
        If My.ProcessManager.Packages.Packages.Count = 1 Then
            tabpGeneral.Tag = My.ProcessManager.Packages.Packages(0)
            tabpGeneral.Text = My.ProcessManager.Packages.Packages(0).Name
        Else
            For Each package In My.ProcessManager.Packages.Packages
                If My.ProcessManager.UpdateManagers.ContainsKey(package) Then
                    ' All returns True for an empty Groups list, so a package whose manager has no
                    ' groups also gets no tab.
                    If Not My.ProcessManager.UpdateManagers(package).Groups.All(Function(g) g.Updates.Count = 0) Then
                        Dim tab As New TabPage(package.Name)
                        tab.Tag = package
                        ' New tabs copy padding and back-colour style from the first tab so they
                        ' look alike.
                        tab.Padding = tabpGeneral.Padding
                        tab.UseVisualStyleBackColor = tabpGeneral.UseVisualStyleBackColor
                        tabPlugins.TabPages.Add(tab)
                    End If
                End If
            Next
        End If
        LayoutLogic.ResumeLayout(tabPlugins)
    End Function

    Private Async Sub tabPlugins_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles tabPlugins.Selected
        ' After a switch, this gives the moved list view keyboard focus.
        lvwUpdates.Select()
        lvwUpdates.Focus()
    End Sub

    Private Async Sub tabPlugins_Selecting(ByVal sender As Object, ByVal e As TabControlCancelEventArgs) Handles tabPlugins.Selecting
        Await tabPlugins_Selecting(e.TabPage)
    End Sub

    ''' <summary>
    ''' Selecting runs before the switch completes, so the list view is in place and reloaded by the
    ''' time the tab shows.
    ''' </summary>
    Private Async Function tabPlugins_Selecting(tab As TabPage) As Task
        If tab IsNot Nothing Then
            m_LoadingUpdates = True
            m_ManualChange = True
            ' A control has one parent, so adding it here takes it off the previous tab. The flags
            ' mute any check events raised by the move.
            tab.Controls.Add(lvwUpdates)
            m_ManualChange = False
            m_LoadingUpdates = False
            ' Fills the list for this tab's package, or for all packages when the Tag is Nothing.
            Await LoadUpdates(tab)
        End If
    End Function
#End Region

#Region "Menu Bar"


    Private Async Sub OpenSettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenSettingsToolStripMenuItem.Click
        Await ShowSettings()
    End Sub

    Private Async Sub ShowErrorLogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowErrorLogToolStripMenuItem.Click
        Await ShowErrorLog()
    End Sub
#End Region

End Class
