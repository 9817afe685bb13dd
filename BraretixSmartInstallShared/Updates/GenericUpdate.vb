' Describes an update whose installed version comes from VersionParameters, passed through
' ExpandVariables. A non-empty expansion counts as installed, and parsing it as a Version gives
' the LocalVersion that is compared with ServerVersion. Installing and script generation do
' nothing unless DestinationFolder is set. VersionParameters round-trips through the XML
' constructor, WriteXmlTo and CopyTo.
Imports Braretix.Shared.Xml

Namespace Updates

    Public Class GenericUpdate
        Inherits VersionedFileUpdate

#Region "Constructors"

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(ByVal node As Xml.XmlNode)
            MyBase.New(node)
            Me.VersionParameters = XmlTools.GetElementValue("VersionParameters", node)
        End Sub

#End Region

#Region "Properties"

        Private m_VersionParameters As String
        Public Property VersionParameters() As String
            Get
                Return m_VersionParameters
            End Get
            Set(ByVal value As String)
                m_VersionParameters = value
            End Set
        End Property

#End Region

#Region "Xml handling"

        Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            If IsLocalUpdateDefinition = False And Active = False Then Exit Sub

            writer.WriteStartElement("Update")
            writer.WriteAttributeString("Type", "Generic")
            WriteXmlTo(writer)
            writer.WriteEndElement()
        End Sub

        Protected Overrides Sub WriteXmlTo(ByVal writer As System.Xml.XmlWriter)
            MyBase.WriteXmlTo(writer)
            XmlTools.WriteValueAsElement("VersionParameters", writer, VersionParameters)
        End Sub

#End Region

#Region "Public Methods"

        Public Overrides Function IsInstalled() As Boolean
            If VersionIsNotAvailable Then Return False
            If String.IsNullOrEmpty(VersionParameters) Then Return False
            Return Not String.IsNullOrEmpty(ExpandVariables(VersionParameters))
        End Function

        Public Overrides Function Install() As Boolean
            ' With no DestinationFolder there is nothing to copy, so success is reported without
            ' calling the base install.
            If Not String.IsNullOrEmpty(DestinationFolder) Then
                Return MyBase.Install()
            Else
                Return True
            End If
        End Function

        Public Overrides Function GenerateInstallScript(fileDirectory As String) As String
            ' An empty result means the update adds nothing to the batch script. Otherwise the
            ' destination is expanded before the overload builds the copy commands.
            If String.IsNullOrEmpty(DestinationFolder) Then Return String.Empty

            Return GenerateInstallScript(fileDirectory, ExpandVariables(DestinationFolder))
        End Function

        Public Overrides Function IsUpToDate() As Boolean
            ' Both operands of Or are evaluated, so IsInstalled runs even when ServerVersion is
            ' Nothing. Either condition gives False.
            If Not IsInstalled() Or ServerVersion Is Nothing Then Return False
            If String.IsNullOrEmpty(VersionParameters) Then Return False

            ' Overwrites LocalVersion as a side effect. An expansion that is not a valid version
            ' falls back to 0.0 and so ranks below a server version of 1.0. An expansion of 2.1
            ' against server version 2.0 gives True.
            Try
                LocalVersion = New Version(ExpandVariables(VersionParameters))
            Catch ex As Exception
                LocalVersion = New Version("0.0")
            End Try
            Return LocalVersion >= ServerVersion
        End Function


        Public Overrides Function Clone() As UpdateBase
            Dim gu = New GenericUpdate
            CopyTo(gu)

            Return gu
        End Function

#End Region

#Region "Copy"

        Protected Overrides Sub CopyTo(update As UpdateBase)
            ' Base fields are copied first. VersionParameters is added only when the target is a
            ' GenericUpdate, which Clone guarantees.
            MyBase.CopyTo(update)
            Dim gu = TryCast(update, GenericUpdate)
            If gu IsNot Nothing Then
                gu.VersionParameters = Me.VersionParameters
            End If
        End Sub

#End Region

    End Class

End Namespace
