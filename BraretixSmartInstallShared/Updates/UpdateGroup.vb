' Holds a named, ordered list of updates and keeps each update's Group and Manager back-references
' in step as updates are loaded, inserted, moved between groups or removed. FromXml builds a group
' from a Group element, creating the update kind named by each Update's Type attribute and
' filtering by display type; WriteXml emits the same structure. InsertUpdate and RemoveUpdate
' raise UpdateAdded and UpdateRemoved, while loading from XML and moving an update out of its
' former group raise neither.
Imports System.Xml
Imports Braretix.[Shared].Xml

Namespace Updates

    Public Class UpdateGroup

        Private m_Updates As List(Of UpdateBase)
        Private m_Groups As List(Of UpdateGroup)

        ''' <summary>
        ''' Setting Manager pushes the new value to every update already in the list; only this
        ''' assembly can set it.
        ''' </summary>
        Private m_Manager As UpdateManager

        Public Property Manager As UpdateManager
            Get
                Return Me.m_Manager
            End Get
            Friend Set(ByVal Value As UpdateManager)
                Me.m_Manager = Value
                For Each update As UpdateBase In Me.m_Updates
                    update.Manager = Me.m_Manager
                Next
            End Set
        End Property

        Public ReadOnly Property Updates As List(Of UpdateBase)
            Get
                If (Me.m_Updates Is Nothing) Then
                    Me.m_Updates = New List(Of UpdateBase)()
                End If
                Return Me.m_Updates
            End Get
        End Property

        Public ReadOnly Property Groups As List(Of UpdateGroup)
            Get
                If (Me.m_Groups Is Nothing) Then
                    Me.m_Groups = New List(Of UpdateGroup)()
                End If

                Return Me.m_Groups
            End Get
        End Property

        Private m_Name As String

        Public Property Name As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal Value As String)
                Me.m_Name = Value
            End Set
        End Property

        Public Sub New()
            Me.m_Updates = New List(Of UpdateBase)()
        End Sub

        ''' <summary>
        ''' Without a filter every update is kept. ShowInstalledFiles keeps only updates whose
        ''' IsInstalled returns True. ShowFilesNeedingUpdate keeps installed updates that
        ''' are not up to date. Any other filter skips every update. An unrecognised Type is always
        ''' skipped.
        ''' </summary>
        Public Shared Function FromXml(ByVal node As XmlNode, Optional ByVal filesToProcess As DisplayType = DisplayType.ShowAllFiles) As UpdateGroup
            Dim group As UpdateGroup = New UpdateGroup()
            group.Name = XmlTools.GetAttributeValue("Name", node)

            Dim updatesNode As XmlNode = node.SelectSingleNode("child::Updates")
            If (updatesNode Is Nothing) Then Return group

            Dim updateNodes As XmlNodeList = updatesNode.SelectNodes("child::Update")
            For Each updateNode As XmlNode In updateNodes
                Dim update As UpdateBase

                Select Case XmlTools.GetAttributeValue("Type", updateNode)
                    Case "Setup"
                        update = New SetupUpdate(updateNode)
                    Case "APB"
                        update = New ApbUpdate(updateNode)
                    Case "XIF"
                        update = New XifUpdate(updateNode)
                    Case "VerFile"
                        update = New VersionedFileUpdate(updateNode)
                    Case "Generic"
                        update = New GenericUpdate(updateNode)
                    Case Else
                        update = Nothing
                End Select

                ' Under ShowFilesNeedingUpdate, IsUpToDate is called before IsInstalled, even for
                ' updates that are not installed; an out-of-date update is kept only if
                ' IsInstalled then returns True.
                If filesToProcess <> DisplayType.ShowAllFiles Then
                    If filesToProcess <> DisplayType.ShowInstalledFiles OrElse Not (update IsNot Nothing AndAlso update.IsInstalled()) Then
                        Dim needsUpdate As Boolean? = If(filesToProcess <> DisplayType.ShowFilesNeedingUpdate, New Boolean?(False), Not update?.IsUpToDate())
                        If needsUpdate.HasValue AndAlso Not needsUpdate.Value Then
                            Continue For
                        End If
                        If Not (update IsNot Nothing AndAlso update.IsInstalled()) OrElse Not needsUpdate.HasValue Then
                            Continue For
                        End If
                    End If
                End If

                If update Is Nothing Then Continue For
                ' Updates loaded here get their Group but no Manager until the group's Manager
                ' setter runs, and no UpdateAdded event is raised.
                group.m_Updates.Add(update)
                update.Group = group
            Next

            Return group
        End Function

        ''' <summary>
        ''' Nested Groups are not written, and the Updates element is omitted for an empty group.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement("Group")
            writer.WriteAttributeString("Name", Me.m_Name)
            If Me.m_Updates.Count > 0 Then
                writer.WriteStartElement("Updates")
                For Each update As UpdateBase In Me.m_Updates
                    update.WriteXml(writer)
                Next
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Remove then Insert at index - 1 swaps the update with its predecessor: in A, B, C moving
        ''' C gives A, C, B. Index 0 or -1 (not found) changes nothing.
        ''' </summary>
        Public Sub MoveUpdateUp(ByVal update As UpdateBase)
            Dim index As Integer = Me.m_Updates.IndexOf(update)
            If index > 0 Then
                Me.m_Updates.Remove(update)
                Me.m_Updates.Insert(index - 1, update)
            End If
        End Sub

        Public Sub MoveUpdateDown(ByVal update As UpdateBase)
            Dim index As Integer = Me.m_Updates.IndexOf(update)
            ' An update that is last or not found stays where it is.
            If index >= 0 AndAlso index < Me.m_Updates.Count - 1 Then
                ' After Remove the list is one shorter, so index + 1 is at most Count: moving A in
                ' A, B, C gives B, A, C.
                Me.m_Updates.Remove(update)
                Me.m_Updates.Insert(index + 1, update)
            End If
        End Sub

        Public Sub AddUpdate(ByVal update As UpdateBase)
            Me.InsertUpdate(Me.Updates.Count, update)
        End Sub

        ''' <summary>
        ''' An update already here is ignored without an event. One from another group is taken out
        ''' by FastRemoveUpdate, which clears its Manager, so Manager is assigned only after that.
        ''' index must lie between 0 and the current count, as List.Insert requires.
        ''' </summary>
        Public Sub InsertUpdate(ByVal index As Integer, ByVal update As UpdateBase)
            If Me.m_Updates.Contains(update) Then
                Return
            End If

            If update.Group IsNot Nothing Then
                update.Group.FastRemoveUpdate(update)
            End If

            Me.m_Updates.Insert(index, update)
            update.Manager = Me.m_Manager
            update.Group = Me

            RaiseEvent UpdateAdded(Me, New UpdateEventArgs(update))
        End Sub

        Public Sub RemoveUpdate(ByVal update As UpdateBase)
            If Not Me.m_Updates.Contains(update) Then
                Return
            End If

            ' Group is left pointing at this group, and only updates in this group lose their
            ' dependency on the removed one.
            Me.m_Updates.Remove(update)
            update.Manager = Nothing

            'remove dependencies on others updates
            For Each o As UpdateBase In Me.m_Updates
                ' The Dependency passed is a new object, so this matches only if Dependency
                ' equality compares the wrapped update.
                o.RemoveDependency(New Dependency(update))
            Next

            RaiseEvent UpdateRemoved(Me, New UpdateEventArgs(update))
        End Sub

        ''' <summary>
        ''' Used by InsertUpdate when an update moves to another group: it clears Manager but raises
        ''' no event and leaves other updates' dependencies on it in place.
        ''' </summary>
        Private Sub FastRemoveUpdate(ByVal update As UpdateBase)
            If Not Me.m_Updates.Contains(update) Then
                Return
            End If

            Me.m_Updates.Remove(update)
            update.Manager = Nothing
        End Sub

        Public Event UpdateAdded(ByVal sender As Object, ByVal e As UpdateEventArgs)
        Public Event UpdateRemoved(ByVal sender As Object, ByVal e As UpdateEventArgs)

        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

    End Class

End Namespace
