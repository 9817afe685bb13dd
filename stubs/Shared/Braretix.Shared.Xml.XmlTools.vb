' Stand-in for Braretix.Shared.Xml.XmlTools, the maker's helper library, which can't be had here.
' Written from its callers in the library.
Namespace Braretix.Shared.Xml

    ''' <summary>
    ''' Reads and writes simple values as child elements and attributes. Values are written in the
    ''' invariant culture (dates as round-trip ISO 8601) so that they read back the same.
    ''' </summary>
    Public NotInheritable Class XmlTools

        ''' <summary>
        ''' Text of the child element name of node, or "" when it is missing.
        ''' </summary>
        Public Shared Function GetElementValue(name As String, node As XmlNode) As String
            Return GetElementValue(name, node, String.Empty)
        End Function

        ''' <summary>
        ''' Value of the child element name of node converted to the type of defaultValue, or
        ''' defaultValue when the element is missing or empty.
        ''' </summary>
        Public Shared Function GetElementValue(Of T)(name As String, node As XmlNode, defaultValue As T) As T
            Dim element As XmlElement = node(name)
            If element Is Nothing OrElse element.InnerText = String.Empty Then Return defaultValue
            Return CType(Convert.ChangeType(element.InnerText, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function

        Public Shared Function GetNodeValue(node As XmlNode) As String
            Return node.InnerText
        End Function

        ''' <summary>
        ''' Value of the attribute name of node, or defaultValue when it is missing.
        ''' </summary>
        Public Shared Function GetAttributeValue(name As String, node As XmlNode, Optional defaultValue As String = "") As String
            Dim attribute As XmlAttribute = node.Attributes(name)
            If attribute Is Nothing Then Return defaultValue
            Return attribute.Value
        End Function

        ''' <summary>
        ''' Writes value as the text of an element name (an empty element for Nothing).
        ''' </summary>
        Public Shared Sub WriteValueAsElement(name As String, writer As XmlWriter, value As Object)
            Dim text As String
            If TypeOf value Is Date Then
                text = XmlConvert.ToString(CDate(value), XmlDateTimeSerializationMode.RoundtripKind)
            Else
                text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End If
            writer.WriteElementString(name, text)
        End Sub

    End Class

End Namespace
