Imports System.IO
Imports System.Security.Permissions
Imports Braretix.Shared.IO.FileDirectoryOperations
Imports System.Xml

Namespace Updates
    Public Class XifUpdate
        Inherits VersionedFileUpdate

        ''' <summary>
        ''' Hides the base field. This list is filled once by GetLookupFolderFiles and is never
        ''' refreshed.
        ''' </summary>
        Private m_LookupFolderFiles As ObjectModel.ReadOnlyCollection(Of String)

#Region " Public Methods "

        Public Overrides Function Install() As Boolean
            Dim LonWorksDestinationFolder As String

            'import folder is not in the database definition. This is set by the application.
            LonWorksDestinationFolder = getTargetDestinationFolder()

            Return MyBase.Install(LonWorksDestinationFolder)
        End Function

        ''' <summary>
        ''' Builds &lt;LonWorks path&gt;\Import\&lt;DestinationFolder&gt; and expands tokens after
        ''' combining, so DestinationFolder may contain tokens. A rooted DestinationFolder replaces
        ''' the LonWorks part, since Path.Combine drops everything before a rooted segment.
        ''' </summary>
        Private Function getTargetDestinationFolder() As String
            Dim LonWorksDestinationFolder As String

            'import folder is not in the database definition. This is set by the application.
            LonWorksDestinationFolder = Path.Combine(LonworksHelper.GetLonWorksPath, "Import")
            LonWorksDestinationFolder = Path.Combine(LonWorksDestinationFolder, DestinationFolder)
            'expand variable in the destination folder.
            Return ExpandVariables(LonWorksDestinationFolder)
        End Function

        Public Overloads Function GetAbsoluteDestinationFolder() As String
            Return GetAbsoluteDestinationFolder(getTargetDestinationFolder())
        End Function

        ''' <summary>
        ''' Left unexpanded here because the base overload expands the folder.
        ''' </summary>
        Public Overrides Function GenerateInstallScript(ByVal fileDirectory As String) As String
            Dim LonworksImportDirectory As String

            LonworksImportDirectory = LonworksHelper.GetLonWorksPath()
            LonworksImportDirectory = Path.Combine(LonworksImportDirectory, "Import")
            LonworksImportDirectory = Path.Combine(LonworksImportDirectory, DestinationFolder)

            Return MyBase.GenerateInstallScript(fileDirectory, LonworksImportDirectory)
        End Function
        Public Overrides Sub WriteXml(ByVal writer As XmlWriter)
            If Not Me.IsLocalUpdateDefinition And Not Active Then Exit Sub
            writer.WriteStartElement("Update")
            writer.WriteAttributeString("Type", "XIF")
            WriteXmlTo(writer)
            writer.WriteEndElement()
        End Sub
        Public Overrides Function Clone() As UpdateBase
            Dim obj As New XifUpdate
            CopyTo(obj)
            Return obj
        End Function

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' Only "*.xif" files count. The first successful scan is cached and returned on every
        ''' later call; with no LonWorks path or no import folder, Nothing is returned until a scan
        ''' succeeds.
        ''' </summary>
        Protected Overrides Function GetLookupFolderFiles() As ObjectModel.ReadOnlyCollection(Of String)
            Dim importFolder As String

            'the base method overriden takes care of checking if the lookup folder is present in the database index.
            'It assumes that the lookup folder path is relative to the Updates folder. But in this case the Updates folder
            'is something possibly different from client to client and not to be recorded in the database.
            'The application used to run the update will take care of setting the correct path to what the user wants to be
            'the Updates folder.
            importFolder = LonworksHelper.GetLonWorksPath()

            If importFolder IsNot Nothing AndAlso m_LookupFolderFiles Is Nothing Then
                Try
                    importFolder = Path.Combine(importFolder, "Import")
                    importFolder = Path.Combine(importFolder, LookupFolder)
                    importFolder = ExpandVariables(importFolder)
                    If Directory.Exists(importFolder) Then
                        m_LookupFolderFiles = My.Computer.FileSystem.GetFiles(importFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.xif")
                    End If
                Catch ex As Exception
                End Try
            End If

            Return m_LookupFolderFiles
        End Function

#End Region

#Region " Constructors & Destructors "

        Public Sub New()
        End Sub

        Friend Sub New(ByVal node As XmlNode)
            MyBase.New(node)
        End Sub

#End Region
    End Class
End Namespace
