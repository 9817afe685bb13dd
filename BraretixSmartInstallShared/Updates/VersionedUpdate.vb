' Adds version tracking to a single-file update: a local and a server Version, a format string,
' and a flag marking the version as unavailable. The XML constructor and WriteXmlTo round-trip
' these fields, and CopyTo carries them into clones. FindDifferences uses them, along with the
' file timestamp and total size, to decide whether the server copy changed.
Imports Braretix.Shared.Xml

Namespace Updates
    Public MustInherit Class VersionedUpdate
        Inherits SingleFileUpdate
        Implements IVersionOwner

#Region "Constructors"

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal node As Xml.XmlNode)
            MyBase.New(node)

            Dim tempString As String = XmlTools.GetElementValue("LocalVersion", node)
            ' Missing or malformed text leaves TryParse with Nothing, so each version falls back
            ' to 0.0 and is never Nothing after loading from XML. A server definition without
            ' LocalVersion therefore loads it as 0.0.
            If Not Version.TryParse(tempString, Me.LocalVersion) Then
                Me.LocalVersion = New Version()
            End If

            tempString = XmlTools.GetElementValue("ServerVersion", node)
            If Not Version.TryParse(tempString, Me.ServerVersion) Then
                Me.ServerVersion = New Version()
            End If

            Me.VersionFormat = XmlTools.GetElementValue("VersionFormat", node)
            Me.VersionIsNotAvailable = XmlTools.GetElementValue("VersionIsNotAvailable", node, False)
        End Sub

#End Region

#Region "Properties"

        Private m_ServerVersion As Version
        Public Property ServerVersion() As Version Implements IVersionOwner.ServerVersion
            Get
                Return Me.m_ServerVersion
            End Get
            Set(ByVal value As Version)
                Me.m_ServerVersion = value
            End Set
        End Property

        Private m_LocalVersion As Version
        Public Property LocalVersion() As Version Implements IVersionOwner.LocalVersion
            Get
                Return Me.m_LocalVersion
            End Get
            Set(ByVal value As Version)
                Me.m_LocalVersion = value
            End Set
        End Property

        Private m_VersionFormat As String
        Public Property VersionFormat() As String Implements IVersionOwner.VersionFormat
            Get
                Return Me.m_VersionFormat
            End Get
            Set(ByVal value As String)
                Me.m_VersionFormat = value
            End Set
        End Property

        Private m_VersionIsNotAvailable As Boolean
        Public Property VersionIsNotAvailable() As Boolean Implements IVersionOwner.VersionIsNotAvailable
            Get
                Return Me.m_VersionIsNotAvailable
            End Get
            Set(ByVal value As Boolean)
                Me.m_VersionIsNotAvailable = value
            End Set
        End Property

#End Region

#Region "Overridden methods"

        Public Overrides Function FindDifferences(ByVal serverUpdate As UpdateBase) As Boolean
            ' An update without a version never reports a change, and no fields are compared.
            If Me.VersionIsNotAvailable Then Return False

            Dim result As Boolean = False
            ' A server entry of another type never counts as different. Any single changed field
            ' is enough: the same timestamp and size, with server version 1.1 instead of 1.0,
            ' yields True.
            Dim updateOnServer As VersionedUpdate = TryCast(serverUpdate, VersionedUpdate)
            If updateOnServer IsNot Nothing Then
                If Me.LastWriteTime <> updateOnServer.LastWriteTime _
                    Or Me.TotalUpdateSize <> updateOnServer.TotalUpdateSize _
                    Or Me.ServerVersion <> updateOnServer.ServerVersion Then
                    result = True
                End If
            End If
            Return result
        End Function

        Protected Overrides Sub CopyTo(update As UpdateBase)
            MyBase.CopyTo(update)
            Dim vu = TryCast(update, VersionedUpdate)
            If vu IsNot Nothing Then
                ' Version objects are immutable, so the copy and the original can share them
                ' without one changing the other.
                vu.LocalVersion = Me.LocalVersion
                vu.ServerVersion = Me.ServerVersion
                vu.VersionFormat = Me.VersionFormat
                vu.VersionIsNotAvailable = Me.VersionIsNotAvailable
            End If
        End Sub

        Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            ' Inactive definitions are skipped unless this is a local definition, which is always
            ' written. The Type attribute VerFile tags the element.
            If IsLocalUpdateDefinition = False And Active = False Then Exit Sub

            writer.WriteStartElement("Update")
            writer.WriteAttributeString("Type", "VerFile")
            WriteXmlTo(writer)
            writer.WriteEndElement()
        End Sub

        Protected Overrides Sub WriteXmlTo(ByVal writer As System.Xml.XmlWriter)
            MyBase.WriteXmlTo(writer)

            ' LocalVersion is written only for local definitions, so server definition files omit
            ' it. Versions must be set before writing, because ToString is called on them. The XML
            ' constructor ensures this, but the parameterless constructor does not.
            If Me.IsLocalUpdateDefinition Then
                XmlTools.WriteValueAsElement("LocalVersion", writer, Me.LocalVersion.ToString())
            End If
            XmlTools.WriteValueAsElement("ServerVersion", writer, Me.ServerVersion.ToString())
            XmlTools.WriteValueAsElement("VersionFormat", writer, Me.VersionFormat)
            XmlTools.WriteValueAsElement("VersionIsNotAvailable", writer, Me.VersionIsNotAvailable)
        End Sub

#End Region

    End Class
End Namespace
