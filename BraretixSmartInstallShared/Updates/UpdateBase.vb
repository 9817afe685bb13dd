' Defines the abstract base for one installable update: the settings every update kind shares,
' read from an XML element by the protected constructor and written back by WriteXmlTo under
' matching element names. Dependencies are first loaded as bare names and become Dependency
' objects only when RelinkInformation resolves them against a manager's groups, so that call comes
' after all groups are loaded. The readme size and date come from stored values on a client
' manager and from the local file otherwise, so Manager must be set before they are read.
Imports System.IO
Imports System.Xml
Imports Braretix.[Shared].Xml
Imports System.Security.Cryptography

Namespace Updates

    Public MustInherit Class UpdateBase

        Implements ICloneable

#Region "Minimal update definition"

        ''' <summary>
        ''' Set by UpdateGroup when the update joins a group or the group's manager changes, and set
        ''' to Nothing when it leaves; the readme getters dereference it.
        ''' </summary>
        Private m_Manager As UpdateManager

        Public Property Manager As UpdateManager
            Get
                Return Me.m_Manager
            End Get
            Set(ByVal Value As UpdateManager)
                Me.m_Manager = Value
            End Set
        End Property

        ''' <summary>
        ''' Owning group; UpdateGroup.FromXml and InsertUpdate set it, and GetVersionedHash reads
        ''' its Name.
        ''' </summary>
        Private m_Group As UpdateGroup

        Public Property Group As UpdateGroup
            Get
                Return Me.m_Group
            End Get
            Set(ByVal Value As UpdateGroup)
                Me.m_Group = Value
            End Set
        End Property

        ''' <summary>
        ''' Resolved dependencies, created lazily by the property so callers never get Nothing;
        ''' filled by RelinkInformation, AddDependancy and CopyTo.
        ''' </summary>
        Private m_Dependencies As List(Of Dependency)

        Public ReadOnly Property Dependencies As List(Of Dependency)
            Get
                If (Me.m_Dependencies Is Nothing) Then
                    Me.m_Dependencies = New List(Of Dependency)()
                End If
                Return Me.m_Dependencies
            End Get
        End Property

        ''' <summary>
        ''' Dependency names read by the XML constructor, kept until RelinkInformation turns them
        ''' into Dependency objects and empties the list.
        ''' </summary>
        Private m_TemporaryDependencies As List(Of String) = New List(Of String)()
        Private m_LocationDependencies As String = String.Empty
        ''' <summary>
        ''' Cache for GetVersionedHash; an empty string means it has not been computed.
        ''' </summary>
        Private m_VersionedHash As String = String.Empty

        Public Property LocationDependencies As String
            Get
                Return Me.m_LocationDependencies
            End Get
            Set(ByVal Value As String)
                Me.m_LocationDependencies = Value
            End Set
        End Property

        Public ReadOnly Property TemporaryDependencies As List(Of String)
            Get
                Return m_TemporaryDependencies
            End Get
        End Property

        Private m_Active As Boolean

        Public Property Active As Boolean
            Get
                Return Me.m_Active
            End Get
            Set(ByVal Value As Boolean)
                Me.m_Active = Value
            End Set
        End Property

        Private m_AutoSelect As Boolean

        Public Property AutoSelect As Boolean
            Get
                Return m_AutoSelect
            End Get
            Set(value As Boolean)
                m_AutoSelect = value
            End Set
        End Property

        Private m_DownloadInSubFolder As Boolean

        Public Property DownloadInSubFolder As Boolean
            Get
                Return Me.m_DownloadInSubFolder
            End Get
            Set(ByVal value As Boolean)
                Me.m_DownloadInSubFolder = value
            End Set
        End Property

        Private m_MustBeAlone As Boolean

        Public Property MustBeAlone As Boolean
            Get
                Return Me.m_MustBeAlone
            End Get
            Set(ByVal Value As Boolean)
                Me.m_MustBeAlone = Value
            End Set
        End Property

        Private m_UpdateName As String

        Public Property UpdateName As String
            Get
                Return Me.m_UpdateName
            End Get
            Set(ByVal Value As String)
                Me.m_UpdateName = Value
            End Set
        End Property

        Private m_LocalReadmePath As String

        Public Property LocalReadmePath As String
            Get
                Return Me.m_LocalReadmePath
            End Get
            Set(ByVal Value As String)
                Me.m_LocalReadmePath = Value
            End Set
        End Property

        Public Property ReadMeFileLocation As String
            Get
                Return Me.m_ReadMeFileLocation
            End Get
            Set(ByVal Value As String)
                Me.m_ReadMeFileLocation = Value
            End Set
        End Property

        Private m_ReadMeFileLocation As String

        ''' <summary>
        ''' On a client manager this returns the stored value; otherwise it measures the file at
        ''' LocalReadmePath and returns 0 when the path is empty or the file is missing, ignoring
        ''' whatever the setter stored.
        ''' </summary>
        Public Property ReadMeFileSize As Long
            Get
                If (Me.Manager.IsClientManager) Then
                    Return Me.m_ReadMeFileSize
                Else
                    If String.IsNullOrEmpty(Me.m_LocalReadmePath) Then
                        Return 0
                    End If

                    If (Not File.Exists(Me.m_LocalReadmePath)) Then
                        Return 0
                    End If

                    Dim info As FileInfo = New FileInfo(Me.m_LocalReadmePath)
                    Return info.Length
                End If
            End Get
            Set(ByVal Value As Long)
                Me.m_ReadMeFileSize = Value
            End Set
        End Property

        Private m_ReadMeFileSize As Long

        ''' <summary>
        ''' Same rule as ReadMeFileSize: the stored value on a client manager, else the local file's
        ''' last write time, with Date.MinValue for no path or no file.
        ''' </summary>
        Public Property ReadMeModificationDate As Date
            Get
                If (Me.Manager.IsClientManager) Then
                    Return Me.m_ReadMeModificationDate
                Else
                    If String.IsNullOrEmpty(Me.m_LocalReadmePath) Then
                        Return Date.MinValue
                    End If

                    If (Not File.Exists(Me.m_LocalReadmePath)) Then
                        Return Date.MinValue
                    End If

                    Return File.GetLastWriteTime(Me.m_LocalReadmePath)
                End If
            End Get
            Set(ByVal Value As Date)
                Me.m_ReadMeModificationDate = Value
            End Set
        End Property

        Private m_ReadMeModificationDate As Date
        Private m_IsLocalUpdateDefinition As Boolean

        Public Property IsLocalUpdateDefinition As Boolean
            Get
                Return Me.m_IsLocalUpdateDefinition
            End Get
            Set(ByVal Value As Boolean)
                Me.m_IsLocalUpdateDefinition = Value
            End Set
        End Property

        Private m_Tag As Object

        Public Property Tag As Object
            Get
                Return m_Tag
            End Get
            Set(ByVal Value As Object)
                m_Tag = Value
            End Set
        End Property

        ''' <summary>
        ''' Typed clone implemented by each subclass; the ICloneable member Clone_ forwards to it.
        ''' </summary>
        Public MustOverride Function Clone() As UpdateBase
        Public MustOverride Function Install() As Boolean
        Public MustOverride Function Delete() As Boolean
        Public MustOverride Function CopyFiles(ByVal directory As DirectoryInfo) As Boolean
        Public MustOverride Sub UpdateFilesLink(ByVal directoryPath As String, ByVal currentDirectory As DirectoryInfo)
        Public MustOverride Function IsUpToDate() As Boolean
        Public MustOverride Function GetVersionInfo() As String
        Public MustOverride Function IsInstalled() As Boolean
        Public MustOverride Function FindDifferences(ByVal serverUpdate As UpdateBase) As Boolean
        Public MustOverride Sub ToFileSystemPath(ByVal packageLink As String)
        Public MustOverride Sub ToRemotePath()
        Public MustOverride Sub WriteXml(ByVal writer As XmlWriter)

        Public Property Description As String
            Get
                Return Me.m_Description
            End Get
            Set(ByVal Value As String)
                Me.m_Description = Value
            End Set
        End Property

        Private m_Description As String

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Reads the shared settings from the update's XML element. AutoSelect alone passes True as
        ''' its default where the other flags pass False, and the XML name InstallInSubFolder feeds
        ''' DownloadInSubFolder. Each child Dependency element adds only its text to the temporary
        ''' name list, because resolving names needs the manager that RelinkInformation receives.
        ''' </summary>
        Protected Sub New(ByVal node As XmlNode)
            Me.m_UpdateName = XmlTools.GetElementValue("UpdateName", node)
            Me.m_LocalReadmePath = XmlTools.GetElementValue("LocalReadmePath", node)
            Me.m_ReadMeFileSize = CLng(XmlTools.GetElementValue("ReadMeFileSize", node, 0))
            Me.m_ReadMeModificationDate = XmlTools.GetElementValue("ReadMeModificationDate", node, Date.MinValue)
            Me.m_ReadMeFileLocation = XmlTools.GetElementValue("ReadMeFileLocation", node)
            Me.m_Active = XmlTools.GetElementValue("IsActive", node, False)
            Me.m_MustBeAlone = XmlTools.GetElementValue("MustBeAlone", node, False)
            Me.m_AutoSelect = XmlTools.GetElementValue("AutoSelect", node, True)
            Me.m_DownloadInSubFolder = XmlTools.GetElementValue("InstallInSubFolder", node, False)

            Me.m_Description = XmlTools.GetElementValue("Description", node, String.Empty)

            Dim dependenciesNodes As XmlNodeList = node.SelectNodes("child::Dependency")

            For Each dependencyNode As XmlNode In dependenciesNodes
                Dim dependencyName As String = XmlTools.GetNodeValue(dependencyNode)
                Me.m_TemporaryDependencies.Add(dependencyName)
            Next

            Me.m_LocationDependencies = XmlTools.GetElementValue("LocationDependencies", node, String.Empty)
        End Sub

        ''' <summary>
        ''' Replaces Dependencies with the updates named in the temporary list; names with no match
        ''' are dropped silently. The name list is then cleared, so a second call finds no names and
        ''' leaves Dependencies empty. Example: names Runtime and Docs where only Runtime exists
        ''' give one Dependency wrapping that update.
        ''' </summary>
        Public Sub RelinkInformation(ByVal manager As UpdateManager)
            Me.Dependencies.Clear()
            For Each temporaryDependency As String In Me.m_TemporaryDependencies
                Dim matchingUpdate As UpdateBase = Me.GetUpdateFromName(temporaryDependency, manager)
                If matchingUpdate IsNot Nothing Then
                    Me.Dependencies.Add(New Dependency(matchingUpdate))
                End If
            Next
            Me.m_TemporaryDependencies.Clear()
        End Sub

        ''' <summary>
        ''' Returns the first update whose name matches ignoring case, scanning source.Groups in
        ''' order and each group's Updates; a group's own Groups are not searched, and Nothing means
        ''' no match.
        ''' </summary>
        Private Function GetUpdateFromName(ByVal name As String, ByVal source As UpdateManager) As UpdateBase
            For Each currentGroup As UpdateGroup In source.Groups
                For Each candidate As UpdateBase In currentGroup.Updates
                    If name.Equals(candidate.UpdateName, StringComparison.InvariantCultureIgnoreCase) Then
                        Return candidate
                    End If
                Next
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Explicit ICloneable implementation so that cloning through the interface still returns
        ''' the subclass's copy.
        ''' </summary>
        Private Function Clone_() As Object Implements ICloneable.Clone
            Return Me.Clone()
        End Function

        ''' <summary>
        ''' ReadMeFileSize and ReadMeModificationDate are read through their getters, so outside a
        ''' client manager the copy receives the local file's current size and date as stored
        ''' values. Manager is not copied. Dependencies are added by reference, so both updates
        ''' share the same Dependency objects.
        ''' </summary>
        Protected Overridable Sub CopyTo(ByVal update As UpdateBase)
            update.UpdateName = Me.UpdateName
            update.LocalReadmePath = Me.LocalReadmePath
            update.ReadMeFileSize = Me.ReadMeFileSize
            update.ReadMeModificationDate = Me.ReadMeModificationDate
            update.Group = Me.Group
            update.ReadMeFileLocation = Me.ReadMeFileLocation
            update.Active = Me.Active
            update.IsLocalUpdateDefinition = Me.IsLocalUpdateDefinition
            update.MustBeAlone = Me.MustBeAlone
            update.AutoSelect = Me.AutoSelect
            update.DownloadInSubFolder = Me.DownloadInSubFolder
            update.Description = Me.Description
            update.LocationDependencies = Me.LocationDependencies
            For Each dependency As Dependency In Me.Dependencies
                update.AddDependancy(dependency)
            Next
        End Sub

        ''' <summary>
        ''' Adds only when no equal Dependency is present, so repeated calls, including those from
        ''' CopyTo, leave a single entry.
        ''' </summary>
        Public Sub AddDependancy(ByVal dependency As Dependency)
            If Not Me.Dependencies.Contains(dependency) Then
                Me.Dependencies.Add(dependency)
            End If
        End Sub

        ''' <summary>
        ''' Matches by Dependency equality, not identity; UpdateGroup.RemoveUpdate passes a newly
        ''' created Dependency here.
        ''' </summary>
        Public Sub RemoveDependency(ByVal dependency As Dependency)
            If Me.Dependencies.Contains(dependency) Then
                Me.Dependencies.Remove(dependency)
            End If
        End Sub

        ''' <summary>
        ''' Uses the element names the XML constructor reads. LocalReadmePath is written only for a
        ''' local update definition. Each dependency becomes a Dependency element holding the
        ''' depended-on update's name, which is the form the constructor collects and
        ''' RelinkInformation resolves. The readme size and date come from the getters, so outside a
        ''' client manager they reflect the file on disk at write time.
        ''' </summary>
        Protected Overridable Sub WriteXmlTo(ByVal writer As XmlWriter)
            XmlTools.WriteValueAsElement("UpdateName", writer, Me.UpdateName)
            XmlTools.WriteValueAsElement("IsActive", writer, Me.Active)
            XmlTools.WriteValueAsElement("MustBeAlone", writer, Me.MustBeAlone)
            XmlTools.WriteValueAsElement("AutoSelect", writer, Me.AutoSelect)
            XmlTools.WriteValueAsElement("InstallInSubFolder", writer, Me.DownloadInSubFolder)

            XmlTools.WriteValueAsElement("ReadMeFileLocation", writer, Me.ReadMeFileLocation)
            XmlTools.WriteValueAsElement("ReadMeFileSize", writer, Me.ReadMeFileSize)
            XmlTools.WriteValueAsElement("ReadMeModificationDate", writer, Me.ReadMeModificationDate)
            XmlTools.WriteValueAsElement("Description", writer, Me.Description)
            If Me.m_IsLocalUpdateDefinition Then
                XmlTools.WriteValueAsElement("LocalReadmePath", writer, Me.LocalReadmePath)
            End If

            For Each dependency As Dependency In Me.Dependencies
                writer.WriteStartElement("Dependency")
                writer.WriteValue(dependency.Update.UpdateName)
                writer.WriteEndElement()
            Next
            XmlTools.WriteValueAsElement("LocationDependencies", writer, Me.LocationDependencies)
        End Sub

        ''' <summary>
        ''' Default for update kinds with no install script.
        ''' </summary>
        Public Overridable Function GenerateInstallScript(ByVal fileDirectory As String) As String
            Return String.Empty
        End Function

        Public Overrides Function ToString() As String
            Return Me.UpdateName
        End Function

        ''' <summary>
        ''' Joins group name, update name and version info with plus signs, hashes the UTF-8 bytes
        ''' with MD5 and returns Base64 plus a semicolon. Example: Tools, Viewer and 1.2 give
        ''' Tools+Viewer+1.2; the 16-byte digest becomes 24 Base64 characters, 25 with the
        ''' semicolon. The first result is cached, so later changes to group, name or version do not
        ''' change it; Group must be set before the first call.
        ''' </summary>
        Public Function GetVersionedHash() As String
            If Not (String.IsNullOrEmpty(Me.m_VersionedHash)) Then Return Me.m_VersionedHash
            Dim hashInputString As String = $"{Me.Group.Name}+{Me.UpdateName}+{Me.GetVersionInfo()}"
            Using hashMD5 As MD5 = MD5.Create()
                Dim hashBytes() As Byte = hashMD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(hashInputString))
                Me.m_VersionedHash = Convert.ToBase64String(hashBytes) & ";"
                Return Me.m_VersionedHash
            End Using
        End Function

        ''' <summary>
        ''' Compares by reference with Is, unlike AddDependancy and RemoveDependency, which rely on
        ''' Dependency equality.
        ''' </summary>
        Public Function HasDependency(ByVal update As UpdateBase) As Boolean
            For Each dependency As Dependency In Me.Dependencies
                If (dependency.Update Is update) Then Return True
            Next
            Return False
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Carries the affected update for UpdateGroup's UpdateAdded and UpdateRemoved events.
    ''' </summary>
    Public Class UpdateEventArgs

        Private m_Update As UpdateBase

        Public ReadOnly Property Update As UpdateBase
            Get
                Return Me.m_Update
            End Get
        End Property

        Public Sub New(ByVal update As UpdateBase)
            Me.m_Update = update
        End Sub

    End Class

End Namespace
