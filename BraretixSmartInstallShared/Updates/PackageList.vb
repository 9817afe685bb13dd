Imports System.Text
Imports System.Xml

Namespace Updates
    Public Class PackageList

#Region "Declarations"
        Private m_Packages As New List(Of Package)
#End Region 'Declarations

#Region "Properties"

        Public ReadOnly Property Packages() As List(Of Package)
            Get
                Return m_Packages
            End Get
        End Property

        Public Property MaintenanceEnabled() As Boolean
        'This property is only available for the runtime instance. It is used to
        '1. bypass the runtime version check, and only verify whether the specified application can be launched.(used by the frontend application)
        '2. disable the installation of failed packages.(used by the backend agent)

#End Region 'Properties

#Region "Methods"

        Public Shared Function FromXml(xml As String) As PackageList
            Dim doc As New XmlDocument
            doc.LoadXml(xml)
            ' The first Packages element at any depth is used, so it need not be the root; input
            ' without one is rejected.
            Dim parentNode As XmlNode = doc.SelectSingleNode("descendant::Packages")
            If parentNode Is Nothing Then
                Throw New XmlException("Invalid file format.")
            Else
                Dim nodes As XmlNodeList = parentNode.SelectNodes("child::Package")
                Dim pkg As Package
                Dim list As New PackageList
                ' A missing maintenance attribute means False; any text other than True or False
                ' makes Boolean.Parse throw.
                list.MaintenanceEnabled = Boolean.Parse(Braretix.Shared.Xml.XmlTools.GetAttributeValue("maintenance", parentNode, "False"))
                For Each aNode As XmlNode In nodes
                    pkg = Package.FromXmlNode(aNode)
                    list.Packages.Add(pkg)
                Next
                Return list
            End If
        End Function

        Public Sub WriteXmlToFile(ByVal fileName As String)

            Dim writer As XmlWriter
            Dim strBuilder As New StringBuilder()

            Dim settings As New XmlWriterSettings()
            settings.OmitXmlDeclaration = False 'we want the xml declaration node
            settings.Indent = True 'add cr and tab

            'creates the xml writer and uses the settings defined previously
            writer = XmlWriter.Create(strBuilder, settings)

            writer.WriteStartElement("Packages") 'start packages node

            ' Written as "True" or "False" so that FromXml can read it back with Boolean.Parse.
            writer.WriteAttributeString("maintenance", IIf(Me.MaintenanceEnabled, Boolean.TrueString, Boolean.FalseString))

            'writes each update to xml
            For Each pkg In Me.Packages
                pkg.WriteXml(writer)
            Next

            writer.WriteEndElement() 'End packages node

            ' Close flushes the writer into strBuilder; reading it before this may miss the
            ' closing tag.
            writer.Flush()
            writer.Close()

            Try
                ' A failed write is logged and rethrown, so callers know the file was not saved.
                My.Computer.FileSystem.WriteAllText(fileName, strBuilder.ToString(), False) 'writes to the updates file
            Catch ex As Exception
                Braretix.Shared.Runtime.ErrorManager.LogError(ex)
                Throw
            End Try

        End Sub

        Public Function GetPackageByName(name As String) As Package
            For Each pkg As Package In m_Packages
                ' Names match ignoring case; with duplicate names the first in list order wins,
                ' and no match returns Nothing.
                If String.Equals(pkg.Name, name, StringComparison.InvariantCultureIgnoreCase) Then
                    Return pkg
                End If
            Next
            Return Nothing
        End Function

        Public Sub SortPackages()
            ' List.Sort is not stable, so packages with equal Order may swap places.
            Me.m_Packages.Sort(AddressOf ComparePackagesByOrder)
        End Sub

        ''' <summary>
        ''' Nothing entries sort before any package, and two Nothing entries compare equal.
        ''' </summary>
        Private Function ComparePackagesByOrder(package1 As Package, package2 As Package) As Integer
            If package1 Is Nothing Then
                If package2 Is Nothing Then Return 0 Else Return -1
            Else
                If package2 Is Nothing Then
                    Return 1
                Else
                    Return package1.Order.CompareTo(package2.Order)
                End If
            End If
        End Function

#End Region 'Methods

    End Class

End Namespace
