' Keeps an ordered list of update groups, saves and loads it as XML text or files, merges groups
' into another manager and writes a batch install script for a set of updates. Loading clears the
' list, builds a group from each Group child of the first Groups element, and attaches each group
' to this manager. It then hooks the group's update events so they re-raise from here, and calls
' RelinkInformation on every update once all groups exist. InsertGroup, RemoveGroup and
' FastRemoveGroup keep each group's Manager back-reference and event hooks in step with list
' membership. Removing a group that still holds updates moves them into a group named "Default".
Imports System.Xml
Imports System.Text
Imports System.IO
Imports Braretix.[Shared].Runtime

Namespace Updates
    Public Class UpdateManager

#Region " Private Fields "
        ''' <summary>
        ''' Created in the constructor, and also lazily by Groups, but most methods use the field
        ''' directly.
        ''' </summary>
        Private m_Groups As List(Of UpdateGroup)
        ''' <summary>
        ''' Set only by the constructor and exposed read-only; nothing else in this class reads it.
        ''' </summary>
        Private m_IsClientManager As Boolean
        Private m_LocalFilePath As String
#End Region

#Region " Events "
        Public Event UpdateAdded(ByVal sender As Object, ByVal e As UpdateEventArgs)
        Public Event UpdateRemoved(ByVal sender As Object, ByVal e As UpdateEventArgs)
        Public Event GroupAdded(ByVal sender As Object, ByVal e As GroupEventArgs)
        Public Event GroupRemoved(ByVal sender As Object, ByVal e As GroupEventArgs)
        ''' <summary>
        ''' Attached to each owned group's UpdateAdded and UpdateRemoved, and forward the sender and
        ''' arguments unchanged, so subscribers see the group's own sender rather than the manager.
        ''' </summary>
        Private Sub OnUpdateAdded(ByVal sender As Object, ByVal e As UpdateEventArgs)
            RaiseEvent UpdateAdded(sender, e)
        End Sub
        Private Sub OnUpdateRemoved(ByVal sender As Object, ByVal e As UpdateEventArgs)
            RaiseEvent UpdateRemoved(sender, e)
        End Sub
#End Region

#Region " Public Properties "
        Public Property LocalFilePath() As String
            Get
                Return m_LocalFilePath
            End Get
            Set(ByVal value As String)
                m_LocalFilePath = value
            End Set
        End Property
        Public ReadOnly Property Groups() As List(Of UpdateGroup)
            Get
                If m_Groups Is Nothing Then
                    m_Groups = New List(Of UpdateGroup)
                End If
                Return Me.m_Groups
            End Get
        End Property
        Public ReadOnly Property IsClientManager() As Boolean
            Get
                Return m_IsClientManager
            End Get
        End Property
#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Writes a Groups element wrapping each group's own XML in list order, which is the shape
        ''' LoadFromXml reads back; the caller owns the writer and any document start or end.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            writer.WriteStartElement("Groups")
            For Each g As UpdateGroup In m_Groups
                g.WriteXml(writer)
            Next
            writer.WriteEndElement()
        End Sub
        ''' <summary>
        ''' An empty string means failure, either creating the writer or flushing it, and
        ''' WriteXmlToFile relies on that to report False; the writer is closed in Finally either
        ''' way.
        ''' </summary>
        Public Function GetXml() As String
            Dim sb As New StringBuilder
            Dim settings As XmlWriterSettings = New XmlWriterSettings
            settings.OmitXmlDeclaration = False
            settings.Indent = True
            Dim writer As XmlWriter
            Try
                writer = XmlWriter.Create(sb, settings)
            Catch ex As Exception
                Return String.Empty
            End Try
            WriteXml(writer)
            Dim s As String = String.Empty
            Dim bIsError As Boolean
            Try
                writer.Flush()
                s = sb.ToString()
                bIsError = False
            Catch ex As Exception
                bIsError = True
            Finally
                writer.Close()
            End Try
            If Not bIsError Then
                Return s
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' The list is cleared before parsing, so malformed XML or a missing Groups element leaves
        ''' the manager empty and returns False; filesToProcess is handed to every
        ''' UpdateGroup.FromXml call.
        ''' </summary>
        Public Function LoadFromXml(ByVal xml As String, Optional ByVal filesToProcess As DisplayType = DisplayType.ShowAllFiles) As Boolean
            m_Groups.Clear()
            Dim doc As New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the text are not fetched.
            doc.XmlResolver = Nothing
            Try
                doc.LoadXml(xml)
            Catch ex As Exception
                Return False
            End Try
            ' The descendant axis finds the first Groups element at any depth, not only the root,
            ' and only its direct Group children are read.
            Dim rootNode As XmlNode = doc.SelectSingleNode("descendant::Groups")
            If rootNode Is Nothing Then Return False
            Dim nodes As XmlNodeList = rootNode.SelectNodes("child::Group")
            For Each node As Xml.XmlNode In nodes
                ' A node for which FromXml returns Nothing is skipped silently, and no GroupAdded
                ' event is raised for loaded groups.
                Dim g As UpdateGroup = UpdateGroup.FromXml(node, filesToProcess)
                If Not g Is Nothing Then
                    m_Groups.Add(g)
                    g.Manager = Me
                    AddHandler g.UpdateAdded, AddressOf OnUpdateAdded
                    AddHandler g.UpdateRemoved, AddressOf OnUpdateRemoved
                End If
            Next
            ' This pass runs only after every group has been added, so the manager passed to
            ' RelinkInformation already holds all loaded groups.
            For Each g As UpdateGroup In m_Groups
                For Each u As UpdateBase In g.Updates
                    u.RelinkInformation(Me)
                Next
            Next
            Return True
        End Function

        ''' <summary>
        ''' A read failure returns False without touching the current groups; otherwise the result
        ''' is that of LoadFromXml.
        ''' </summary>
        Public Function LoadXmlFromFile(ByVal fileName As String, Optional ByVal filesToProcess As DisplayType = DisplayType.ShowAllFiles) As Boolean
            Dim s As String
            Try
                s = My.Computer.FileSystem.ReadAllText(fileName)
            Catch ex As Exception
                Return False
            End Try
            Return LoadFromXml(s, filesToProcess)
        End Function
        Public Function WriteXmlToFile(ByVal fileName As String) As Boolean
            Dim s As String = GetXml()
            ' GetXml signals failure with an empty string; the file is overwritten, not appended
            ' to.
            If s = String.Empty Then Return False
            Try
                My.Computer.FileSystem.WriteAllText(fileName, s, False)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Both loops go back to front and insert at index 0, so items keep their source order at
        ''' the front of the target; with updates A, B, C, C is inserted first, then B, then A,
        ''' giving A, B, C ahead of existing ones. Groups are matched by name without case, and a
        ''' missing one is created and put first.
        ''' </summary>
        Public Sub MergeManager(ByVal intoManager As UpdateManager, ByVal currentPackage As Package)
            Dim groupToAddTo As UpdateGroup
            For i As Integer = Groups.Count - 1 To 0 Step -1
                Dim nextGroup As UpdateGroup = Groups(i)
                groupToAddTo = DirectCast(intoManager.GetGroupByName(nextGroup.Name), UpdateGroup)
                If groupToAddTo Is Nothing Then
                    groupToAddTo = New UpdateGroup
                    groupToAddTo.Name = nextGroup.Name
                    intoManager.InsertGroup(0, groupToAddTo)
                End If
                For j As Integer = nextGroup.Updates.Count - 1 To 0 Step -1
                    Dim u As UpdateBase = nextGroup.Updates(j)
                    ' The comparison is exact and case-sensitive, so only "filesystem" triggers
                    ' the path rewrite against DownloadLink.
                    If currentPackage.LocationType = "filesystem" Then
                        u.ToFileSystemPath(currentPackage.DownloadLink)
                    End If
                    groupToAddTo.InsertUpdate(0, u)
                    ' Tag collects every package an update was merged from, so merging the same
                    ' update from two packages adds both; a Tag holding any other type makes the
                    ' cast fail.
                    If u.Tag Is Nothing Then
                        u.Tag = New List(Of Package)
                    End If
                    DirectCast(u.Tag, List(Of Package)).Add(currentPackage)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Appending is inserting at the current count.
        ''' </summary>
        Public Sub AddGroup(ByVal group As UpdateGroup)
            InsertGroup(Groups.Count, group)
        End Sub
        Public Sub InsertGroup(ByVal index As Integer, ByVal group As UpdateGroup)
            ' A group already in this list is ignored. Otherwise it is inserted first and then
            ' detached from its previous manager without that manager raising GroupRemoved.
            If m_Groups.Contains(group) Then Return
            m_Groups.Insert(index, group)
            If Not group.Manager Is Nothing Then group.Manager.FastRemoveGroup(group)
            group.Manager = Me
            AddHandler group.UpdateAdded, AddressOf OnUpdateAdded
            AddHandler group.UpdateRemoved, AddressOf OnUpdateRemoved
            RaiseEvent GroupAdded(Me, New GroupEventArgs(group))
        End Sub
        ''' <summary>
        ''' Groups not in the list are ignored.
        ''' </summary>
        Public Sub RemoveGroup(ByVal group As UpdateGroup)
            If Not m_Groups.Contains(group) Then Return
            m_Groups.Remove(group)
            group.Manager = Nothing
            If group.Updates.Count > 0 Then
                ' If the removed group is itself named "Default", it is already out of the list,
                ' so a fresh "Default" group is created and appended, raising GroupAdded.
                Dim defaultGroup As UpdateGroup = DirectCast(GetGroupByName("Default"), UpdateGroup)
                If defaultGroup Is Nothing Then
                    defaultGroup = New UpdateGroup
                    defaultGroup.Name = "Default"
                    Me.AddGroup(defaultGroup)
                End If
                ' Walking backwards keeps the remaining indices valid while updates are removed.
                For i As Integer = group.Updates.Count - 1 To 0 Step -1
                    Dim u As UpdateBase = group.Updates(i)
                    group.RemoveUpdate(u)
                    defaultGroup.AddUpdate(u)
                Next
            End If
            ' Handlers are detached only after the move, so the UpdateRemoved events the move
            ' raises are still forwarded from this manager.
            RemoveHandler group.UpdateAdded, AddressOf OnUpdateAdded
            RemoveHandler group.UpdateRemoved, AddressOf OnUpdateRemoved
            RaiseEvent GroupRemoved(Me, New GroupEventArgs(group))
        End Sub
        ''' <summary>
        ''' Used by InsertGroup on a group's previous owner: it raises no event and leaves the
        ''' group's updates with it.
        ''' </summary>
        Private Sub FastRemoveGroup(ByVal group As UpdateGroup)
            If Not m_Groups.Contains(group) Then Return
            m_Groups.Remove(group)
            group.Manager = Nothing
            RemoveHandler group.UpdateAdded, AddressOf OnUpdateAdded
            RemoveHandler group.UpdateRemoved, AddressOf OnUpdateRemoved
        End Sub
        Public Sub MoveGroupUp(ByVal group As UpdateGroup)
            Dim i As Integer = m_Groups.IndexOf(group)
            ' A group not in the list (-1) or already first stays where it is.
            If i <= 0 Then Return
            m_Groups.Remove(group)
            m_Groups.Insert(i - 1, group)
        End Sub
        Public Sub MoveGroupDown(ByVal group As UpdateGroup)
            Dim i As Integer = m_Groups.IndexOf(group)
            If i >= (m_Groups.Count - 1) Then Return
            m_Groups.Remove(group)
            m_Groups.Insert(i + 1, group)
        End Sub
        ''' <summary>
        ''' Returns the first group whose name matches under invariant, case-insensitive comparison,
        ''' typed as Object, so callers cast it.
        ''' </summary>
        Public Function GetGroupByName(ByVal name As String) As Object
            For Each g As UpdateGroup In m_Groups
                If String.Equals(g.Name, name, StringComparison.InvariantCultureIgnoreCase) Then Return g
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' With countInactive True every update counts; otherwise only those whose Active is True.
        ''' </summary>
        Public Function GetTotalUpdateCount(ByVal countInactive As Boolean) As Integer
            Dim i As Integer = 0
            For Each g As UpdateGroup In Groups
                If countInactive Then
                    i += g.Updates.Count
                Else
                    For Each up As UpdateBase In g.Updates
                        If up.Active Then i += 1
                    Next
                End If
            Next
            Return i
        End Function
#End Region

#Region " Public Shared Methods "
        ''' <summary>
        ''' GetFullPath resolves a relative fileName against the current directory. That directory
        ''' is created if missing, and each update's script is generated for it between a fixed echo
        ''' header and a footer ending in PAUSE. Failures are logged through ErrorManager and return
        ''' False.
        ''' </summary>
        Public Shared Function GenerateInstallBatchFile(ByVal updates As List(Of UpdateBase), ByVal fileName As String) As Boolean
            Dim s As New StringBuilder
            Dim directoryPath As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
            If Not Directory.Exists(directoryPath) Then
                Try
                    Directory.CreateDirectory(directoryPath)
                Catch ex As Exception
                    ErrorManager.LogError(ex)
                    Return False
                End Try
            End If

            s.AppendLine("@echo off")
            s.AppendLine()
            s.AppendLine("echo ----------------------------------------------------")
            s.AppendLine("echo AUTOMATED SOFTWARE INSTALLATION")
            s.AppendLine("echo ----------------------------------------------------")
            s.AppendLine("echo.")
            s.AppendLine()
            For Each u As UpdateBase In updates
                s.Append(u.GenerateInstallScript(directoryPath))
            Next
            s.AppendLine()
            s.AppendLine("echo INSTALLATION COMPLETED")
            s.AppendLine("echo.")
            s.AppendLine("echo.")
            s.AppendLine("PAUSE")
            ' The writer is disposed in Finally even when writing fails, and the result is True
            ' only if no exception occurred.
            Dim sw As StreamWriter = Nothing
            Dim bIsError As Boolean = False
            Try
                sw = New StreamWriter(fileName, False)
                sw.Write(s.ToString)
            Catch ex As Exception
                ErrorManager.LogError(ex)
                bIsError = True
            Finally
                If Not sw Is Nothing Then sw.Dispose()
            End Try
            Return Not bIsError
        End Function
#End Region

#Region " Constructors "
        Public Sub New(ByVal isClientManager As Boolean)
            m_IsClientManager = isClientManager
            m_Groups = New List(Of UpdateGroup)
        End Sub
#End Region

    End Class
End Namespace
