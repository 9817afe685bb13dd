Imports System.Text
Imports Braretix.Shared.Xml

Namespace Updates

    ''' <summary>
    ''' One entry of a package list: where to get the package, how to authenticate, and whether it
    ''' can be installed.
    ''' </summary>
    Public Class Package

#Region "Properties"

        ''' <summary>
        ''' Gets or sets the name of the update package.
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets the online/uri location type.
        ''' </summary>
        ''' <remarks>
        ''' This is to allow support for Unc location type in future versions.
        ''' </remarks>
        Public Property LocationType As String

        ''' <summary>
        ''' Gets or sets the download link that is used to retrieve the update package.
        ''' </summary>
        Public Property DownloadLink As String

        ''' <summary>
        ''' Gets or sets a value indicating whether users can install the update.
        ''' </summary>
        Public Property [Protected] As Boolean

        ''' <summary>
        ''' Gets or sets a value indicating whether user credentials are required to access the download link, regardless of
        ''' whether the update package is available to all users.
        ''' </summary>
        Public Property AuthenticationRequired As Boolean

        ''' <summary>
        ''' Gets or sets the username used to authenticate to the server.
        ''' </summary>
        Public Property AuthenticationUsername As String

        ''' <summary>
        ''' Gets or sets the password used to authenticate to the server.
        ''' </summary>
        Public Property AuthenticationPassword As String

        ''' <summary>
        ''' Gets or sets the package xml file name (used for downloaded packages).
        ''' </summary>
        Public Property FileName As String

        ''' <summary>
        ''' Gets or sets the package installation order.
        ''' </summary>
        Public Property Order As Integer

        ''' <summary>
        ''' Gets or sets a value indicating whether the update package is compressed.
        ''' </summary>
        Public Property Compressed As Boolean

        ''' <summary>
        ''' Gets or sets a list of directories separated by semi-columns.
        ''' </summary>
        ''' <remarks>
        ''' All these directories have to be present on the client computer to consider that the
        ''' package can be installed.
        ''' </remarks>
        Public Property LocationDependencies As String

#End Region

#Region "Factory methods"

        ''' <summary>
        ''' Absent elements default as follows: FileName to empty, LocationType to "web", the flags
        ''' to False, Order to 0 and LocationDependencies to empty.
        ''' </summary>
        Public Shared Function FromXmlNode(node As Xml.XmlNode) As Package
            Dim pkg As New Package With
            {
                .Name = XmlTools.GetElementValue("Name", node),
                .FileName = XmlTools.GetElementValue("FileName", node, String.Empty),
                .LocationType = XmlTools.GetElementValue("LocationType", node, "web"),
                .DownloadLink = XmlTools.GetElementValue("DownloadLink", node),
                .AuthenticationRequired = XmlTools.GetElementValue("AuthenticationRequired", node, False),
                .AuthenticationUsername = XmlTools.GetElementValue("AuthenticationUsername", node),
                .AuthenticationPassword = XmlTools.GetElementValue("AuthenticationPassword", node),
                .[Protected] = XmlTools.GetElementValue("Protected", node, False),
                .Order = XmlTools.GetElementValue("Order", node, 0),
                .Compressed = XmlTools.GetElementValue("Compressed", node, False),
                .LocationDependencies = XmlTools.GetElementValue("LocationDependencies", node, String.Empty)
            }
            Return pkg
        End Function

        Public Shared Function FromXml(xml As String) As Package
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(xml)

            ' Package must be the root element of the document.
            Dim node = doc.SelectSingleNode("child::Package")
            Return FromXmlNode(node)
        End Function

#End Region

#Region "Methods"

        Public Sub WriteXmlToFile(fileName As String)
            Dim tempString As New StringBuilder
            Dim settings As New Xml.XmlWriterSettings With {
                .OmitXmlDeclaration = False,
                .Indent = True
            }
            Dim writer = Xml.XmlWriter.Create(tempString, settings)
            WriteXml(writer)
            ' The writer is flushed and closed before the builder is read, so the builder holds
            ' the complete output.
            writer.Flush()
            writer.Close()

            My.Computer.FileSystem.WriteAllText(fileName, tempString.ToString, False)
            ' The file just written holds the previous FileName, if there was one. The new path is
            ' stored only in memory.
            Me.FileName = fileName
        End Sub

        Friend Sub WriteXml(writer As Xml.XmlWriter)
            writer.WriteStartElement("Package")

            ' An empty FileName is left out, and reading it back yields an empty string.
            If Not String.IsNullOrEmpty(Me.FileName) Then XmlTools.WriteValueAsElement("FileName", writer, Me.FileName)
            XmlTools.WriteValueAsElement("Name", writer, Me.Name)
            XmlTools.WriteValueAsElement("LocationType", writer, Me.LocationType)
            XmlTools.WriteValueAsElement("DownloadLink", writer, Me.DownloadLink)
            XmlTools.WriteValueAsElement("AuthenticationRequired", writer, Me.AuthenticationRequired)
            XmlTools.WriteValueAsElement("AuthenticationUsername", writer, Me.AuthenticationUsername)
            XmlTools.WriteValueAsElement("AuthenticationPassword", writer, Me.AuthenticationPassword)
            XmlTools.WriteValueAsElement("Protected", writer, Me.[Protected])
            XmlTools.WriteValueAsElement("Order", writer, Me.Order)
            XmlTools.WriteValueAsElement("Compressed", writer, Me.Compressed)
            XmlTools.WriteValueAsElement("LocationDependencies", writer, Me.LocationDependencies)
            writer.WriteEndElement()
        End Sub

#End Region

#Region "Overridden methods"

        ''' <summary>
        ''' Shows the package name, which is Nothing if no Name was set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

#End Region

    End Class

End Namespace
