' Models an update that only delivers a file and tracks no install or version state. IsInstalled,
' IsUpToDate and FindDifferences always return False, GetVersionInfo returns an empty string, and
' Install reports success without doing anything. Deployment happens through the batch script
' built by GenerateInstallScript. Persistence goes through the shared WriteXmlTo, with the type
' tag Any.
Namespace Updates

    Public Class AnyFileUpdate
        Inherits SingleFileUpdate

#Region "Constructors"

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(ByVal node As Xml.XmlNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Public Methods"

        Public Overrides Function Install() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Removes the local file, and also the readme when a readme path is set. Only IOException
        ''' is caught, and it turns into a False result. If deleting the main file throws, the
        ''' readme stays in place.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            Dim result As Boolean = False
            Try
                IO.File.Delete(LocalFilePath)
                If Not String.IsNullOrEmpty(LocalReadmePath) Then
                    IO.File.Delete(LocalReadmePath)
                End If
                result = True
            Catch ex As IO.IOException
            End Try
            Return result
        End Function

        Public Overrides Function IsInstalled() As Boolean
            Return False
        End Function

        Public Overrides Function IsUpToDate() As Boolean
            Return False
        End Function

        Public Overrides Function GetVersionInfo() As String
            Return String.Empty
        End Function

        ''' <summary>
        ''' Builds a batch fragment that echoes the upper-cased update name, runs md, and copies the
        ''' file in binary mode with overwrite. It then prints COMPLETED and two blank lines. Every
        ''' path is made relative to fileDirectory, so the script is meant to run from there.
        ''' </summary>
        Public Overrides Function GenerateInstallScript(fileDirectory As String) As String
            Dim sb As New Text.StringBuilder
            Dim targetDir As String = String.Empty
            sb.Append("echo INSTALLING ")
            sb.Append(UpdateName.ToUpper)
            sb.AppendLine("...")

            sb.AppendLine("md """ & Braretix.Shared.Tools.FileSystem.GetRelativePath(targetDir, fileDirectory) & """")
            sb.AppendLine("copy /B /Y """ & Braretix.Shared.Tools.FileSystem.GetRelativePath(LocalFilePath, fileDirectory) & """  """ & Braretix.Shared.Tools.FileSystem.GetRelativePath(targetDir, fileDirectory) & """")
            sb.AppendLine("echo COMPLETED")
            sb.AppendLine("echo.")
            sb.AppendLine("echo.")
            sb.AppendLine()
            Return sb.ToString
        End Function

        Public Overrides Function FindDifferences(ByVal serverUpdate As UpdateBase) As Boolean
            Return False
        End Function

        Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            ' Inactive definitions are left out of the XML, except local definitions, which are
            ' always written.
            If IsLocalUpdateDefinition = False And Active = False Then Exit Sub

            writer.WriteStartElement("Update")
            writer.WriteAttributeString("Type", "Any")
            WriteXmlTo(writer)
            writer.WriteEndElement()
        End Sub

        Public Overrides Function Clone() As UpdateBase
            Dim ufu = New AnyFileUpdate
            CopyTo(ufu)

            Return ufu
        End Function

#End Region

    End Class

End Namespace
