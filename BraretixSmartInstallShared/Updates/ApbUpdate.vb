' Represents an update made of an APB file paired with an NXE file, built on the versioned-file
' update so that both files are downloaded, installed, uploaded, copied and serialized together.
' The NXE link, local path and size are read from the update XML and written back next to the base
' fields. SetupDownload queues the APB, the NXE and an optional readme on a transfer manager, and
' Install copies both files into a folder under the LonWorks Import directory. Destination and
' lookup folders are expanded and then checked to stay inside that Import folder before they are
' used. Sizes depend on Manager.IsClientManager: the client side trusts the stored NXE size,
' otherwise the file on disk is measured.
Imports Braretix.Shared
Imports Braretix.Shared.Xml
Imports Braretix.Shared.Net
Imports Braretix.Shared.Tools
Imports System.IO
Imports Braretix.Shared.Net.DownloadUpdateUtility

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace Updates

    Public Class ApbUpdate
        Inherits VersionedFileUpdate

        ''' <summary>
        ''' Local path of the NXE file. It is set from the XML, by SetupDownload or by ToRemotePath,
        ''' and used by install, delete, copy and upload.
        ''' </summary>
        Private m_NxeLocalFilePath As String
        Public Property NxeLocalFilePath As String
            Get
                Return m_NxeLocalFilePath
            End Get
            Set(ByVal value As String)
                m_NxeLocalFilePath = value
            End Set
        End Property

        Private m_NxeDownloadLocation As String
        Public Property NxeDownloadLocation As String
            Get
                Return m_NxeDownloadLocation
            End Get
            Set(ByVal value As String)
                m_NxeDownloadLocation = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the size, in bytes, of the APB file.
        ''' </summary>
        Public Overrides Property UpdateSize() As Long
            Get
                ' On the client manager the reported size covers both files. For example, an APB
                ' of 1000 bytes and an NXE of 250 give 1250 on the client and 1000 elsewhere.
                If Manager.IsClientManager Then
                    Return MyBase.UpdateSize + NxeSize
                Else
                    Return MyBase.UpdateSize
                End If
            End Get
            Set(ByVal value As Long)
                MyBase.UpdateSize = value
            End Set
        End Property

        Private m_NxeSize As Long
        ''' <summary>
        ''' Gets or sets the size, in bytes, of the NXE file.
        ''' </summary>
        Public Property NxeSize() As Long
            Get
                ' The client manager returns the stored size. Otherwise the NXE on disk is
                ' measured, and 0 is returned when no path is set or the file is missing.
                If Manager.IsClientManager Then
                    Return m_NxeSize
                Else
                    If String.IsNullOrEmpty(m_NxeLocalFilePath) Then
                        Return 0
                    Else
                        If Not File.Exists(m_NxeLocalFilePath) Then
                            Return 0
                        Else
                            Dim fInfo As New FileInfo(m_NxeLocalFilePath)
                            Return fInfo.Length
                        End If
                    End If
                End If
            End Get
            Set(ByVal value As Long)
                m_NxeSize = value
            End Set
        End Property

        Public Overrides ReadOnly Property TotalUpdateSize As Long
            Get
                ' Unlike UpdateSize, this always adds the NXE size, whichever manager is running.
                Return MyBase.UpdateSize + NxeSize
            End Get
        End Property

        Public Sub New()
        End Sub

        Friend Sub New(ByVal node As System.Xml.XmlNode)
            MyBase.New(node)

            m_NxeDownloadLocation = XmlTools.GetElementValue("NxeDownloadLink", node)
            m_NxeLocalFilePath = XmlTools.GetElementValue("NxeLocalUpdatePath", node)
            ' CLng converts the element text, so non-numeric text makes this constructor throw.
            m_NxeSize = CLng(XmlTools.GetElementValue("NxeFileSize", node, 0))
        End Sub

        Public Overrides Function Install() As Boolean
            Try
                ' Here we install both the APB and NXE file.

                ' Get the destination path.
                Dim destinationPath As String = getTargetDestinationFolder()

                'Create the destination path
                If Not Directory.Exists(destinationPath) Then
                    Directory.CreateDirectory(destinationPath)
                End If

                'We copy both APB and NXE files.

                'Gets both filename
                Dim nxeFileName As String = CStr(IIf(String.IsNullOrEmpty(NxeLocalFilePath), Path.GetFileName(NxeDownloadLocation), Path.GetFileName(NxeLocalFilePath)))
                Dim apbFilePath As String = Path.Combine(destinationPath, Path.GetFileName(LocalFilePath))
                Dim nxeFilePath As String = Path.Combine(destinationPath, nxeFileName)

                'Reset read only attributes to files before copying.
                If File.Exists(apbFilePath) Then
                    ' Clearing read-only attributes lets the overwriting copies below replace
                    ' files installed earlier.
                    File.SetAttributes(apbFilePath, FileAttributes.Normal)
                End If
                If File.Exists(nxeFilePath) Then
                    File.SetAttributes(nxeFilePath, FileAttributes.Normal)
                End If

                ' The APB is copied before the NXE. If the NXE copy fails, the APB is already in
                ' place and the exception propagates.
                My.Computer.FileSystem.CopyFile(LocalFilePath, apbFilePath, True)
                My.Computer.FileSystem.CopyFile(NxeLocalFilePath, nxeFilePath, True)

            Catch ex As Exception

                Throw ex
            End Try
            ' True is returned only after both copies succeed. Failures reach the caller as
            ' exceptions, not as False.
            Return True
        End Function

        Public Overloads Function GetAbsoluteDestinationFolder() As String
            Return GetAbsoluteDestinationFolder(getTargetDestinationFolder())
        End Function

        Private Function getTargetDestinationFolder() As String
            ' For example, with LonWorks at C:\LonWorks and DestinationFolder "Vendor\Apb", the
            ' target is C:\LonWorks\Import\Vendor\Apb. A rooted DestinationFolder would replace
            ' the whole path in Path.Combine.
            Dim importFolder As String = Path.Combine(LonworksHelper.GetLonWorksPath(), "Import")
            Dim targetFolder As String = Path.Combine(importFolder, DestinationFolder)
            targetFolder = ExpandVariables(targetFolder)
            ' Variables are expanded before the check, so values that expand to ".." segments or
            ' absolute paths are still caught.
            ensureInsideFolder(targetFolder, ExpandVariables(importFolder))

            Return targetFolder
        End Function

        Private Shared Sub ensureInsideFolder(ByVal folder As String, ByVal baseFolder As String)
            ' Both paths are normalized to full form with exactly one trailing separator. For
            ' example, base C:\L\Import\ rejects C:\L\ImportX\a\, which a bare prefix test would
            ' accept. A folder equal to the base passes, and the comparison ignores case as
            ' Windows paths do.
            Dim fullBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullFolder As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            If Not fullFolder.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then
                Throw New UnauthorizedAccessException("The folder '" & folder & "' is outside of '" & baseFolder & "'.")
            End If
        End Sub

        Public Overrides Function Delete() As Boolean
            Try
                ' File.Delete does not throw for a missing file, so the base delete still runs
                ' when the NXE is already gone. Only IOException is mapped to False; other
                ' exceptions propagate.
                File.Delete(NxeLocalFilePath)
                Return MyBase.Delete()
            Catch ioex As IOException
                Return False
            End Try
        End Function

        Public Overrides Function GenerateInstallScript(ByVal fileDirectory As String) As String
            Dim sb As New Text.StringBuilder
            Dim targetFolder As String = LonworksHelper.GetLonWorksPath()

            ' Any exception, including a destination outside Import, is swallowed. The method then
            ' returns whatever lines were appended before the failure, possibly an empty string.
            Try
                targetFolder = getTargetDestinationFolder()

                sb.Append("echo INSTALLING ")
                sb.Append(UpdateName.ToUpper)
                sb.AppendLine("...")

                ' Paths are written relative to fileDirectory. /B copies in binary mode and /Y
                ' overwrites without prompting.
                sb.AppendLine("md """ & FileSystem.GetRelativePath(targetFolder, fileDirectory) & """")
                sb.AppendLine("copy /B /Y """ & FileSystem.GetRelativePath(LocalFilePath, fileDirectory) & """  """ & FileSystem.GetRelativePath(targetFolder, fileDirectory) & """")
                sb.AppendLine("copy /B /Y """ & FileSystem.GetRelativePath(NxeLocalFilePath, fileDirectory) & """  """ & FileSystem.GetRelativePath(targetFolder, fileDirectory) & """")

                sb.AppendLine("echo COMPLETED")
                sb.AppendLine("echo.")
                sb.AppendLine("echo.")
                sb.AppendLine()

            Catch ex As Exception

            End Try
            Return sb.ToString
        End Function

        Public Overrides Function SetupDownload(ByVal transferManager As Braretix.SmartInstall.Shared.Net.WebManager, ByVal localDownloadPath As String, ByVal projectDirectory As String) As Boolean
            ' An empty local path only clears success. The remaining entries are still queued, and
            ' False is reported at the end.
            Dim success As Boolean = True

            LocalFilePath = GetLocalDownloadPath(DownloadLocation, localDownloadPath)
            If LocalFilePath = String.Empty Then
                success = False
            End If

            Dim fileInfo As DownloadFileInfo
            ' A well-formed absolute URI is used as is. Anything else is resolved as a path relative to
            ' projectDirectory.
            If Uri.IsWellFormedUriString(DownloadLocation, UriKind.Absolute) Then
                fileInfo = New DownloadFileInfo(LocalFilePath, New Uri(DownloadLocation), DownloadCredentials, True)
            Else
                fileInfo = New DownloadFileInfo(LocalFilePath, New Uri(FileSystem.GetFullPath(DownloadLocation, projectDirectory)), DownloadCredentials, True)
            End If

            Dim fdi As New FileDownloadInfo(Me)
            ' The suffix tells the two entries apart, since both FileDownloadInfo objects are
            ' built from this same update.
            fdi.Filename &= " (APB)"
            ' The base size is used here because the overridden UpdateSize would include the NXE
            ' on the client manager.
            fdi.FileSize = MyBase.UpdateSize
            fileInfo.Tag = fdi

            fileInfo.SetFileSize(fdi.FileSize)
            ' check if already downloaded.
            If IsFileAlreadyDownloaded(LocalFilePath, MyBase.UpdateSize, LastWriteTime) Then
                fileInfo.OverwriteExistingFile = False
            End If

            transferManager.Files.Add(fileInfo)


            ' Add NXE file 
            m_NxeLocalFilePath = GetLocalDownloadPath(m_NxeDownloadLocation, localDownloadPath)
            If m_NxeLocalFilePath = String.Empty Then
                success = False
            End If

            If Uri.IsWellFormedUriString(m_NxeDownloadLocation, UriKind.Absolute) Then
                fileInfo = New DownloadFileInfo(m_NxeLocalFilePath, New Uri(m_NxeDownloadLocation), DownloadCredentials, True)
            Else
                fileInfo = New DownloadFileInfo(m_NxeLocalFilePath, New Uri(FileSystem.GetFullPath(m_NxeDownloadLocation, projectDirectory)), DownloadCredentials, True)
            End If

            fdi = New FileDownloadInfo(Me)
            fdi.Filename &= " (NXE)"
            fdi.FileSize = NxeSize
            fileInfo.Tag = fdi
            fileInfo.SetFileSize(fdi.FileSize)
            ' The check uses the stored m_NxeSize. The size set above comes from NxeSize, which
            ' off the client manager is the on-disk length.
            If IsFileAlreadyDownloaded(m_NxeLocalFilePath, m_NxeSize, LastWriteTime) Then
                fileInfo.OverwriteExistingFile = False
            End If

            transferManager.Files.Add(fileInfo)

            ' Add readme file
            If Not String.IsNullOrEmpty(ReadMeFileLocation) Then
                LocalReadmePath = GetLocalDownloadPath(ReadMeFileLocation, localDownloadPath)

                If LocalReadmePath = String.Empty Then
                    success = False
                End If

                If Uri.IsWellFormedUriString(ReadMeFileLocation, UriKind.Absolute) Then
                    ' Readme entries are built without the trailing True argument that the APB and
                    ' NXE entries pass.
                    fileInfo = New DownloadFileInfo(LocalReadmePath, New Uri(ReadMeFileLocation), DownloadCredentials)
                Else
                    fileInfo = New DownloadFileInfo(LocalReadmePath, New Uri(FileSystem.GetFullPath(ReadMeFileLocation, projectDirectory)), DownloadCredentials)
                End If

                fdi = New FileDownloadInfo(Me)
                fdi.IsReadmeFile = True
                fdi.FileSize = ReadMeFileSize
                fileInfo.Tag = fdi
                fileInfo.SetFileSize(fdi.FileSize)
                ' always download a local readme file.

                If (fileInfo.RemoteFileUri.IsFile OrElse IsFileAlreadyDownloaded(LocalReadmePath, ReadMeFileSize, ReadMeModificationDate)) Then


                    fileInfo.OverwriteExistingFile = False
                End If

                transferManager.Files.Add(fileInfo)
            End If

            Return success
        End Function

        Public Overrides Function SetupUpload(ByVal uploadFileList As List(Of UploadFileInfo), ByVal uploadUsername As String, ByVal uploadPassword As String, ByVal projectDirectory As String) As Boolean
            ' Only the first file matching LocalFilePath taken as a pattern is uploaded.
            Dim filePath As String = FileSystem.GetFirstFileNameFromPattern(LocalFilePath)
            Dim ftpPath As String
            If Directory.Exists(UploadLocation) Then
                ftpPath = UploadLocation & "\" & Path.GetFileName(filePath)
            Else
                ftpPath = UploadLocation & "/" & Path.GetFileName(filePath)
            End If
            Dim uploadFileInfo As New UploadFileInfo(filePath, GetUriForFile(ftpPath, projectDirectory), New System.Net.NetworkCredential(uploadUsername, uploadPassword), True)
            uploadFileList.Add(uploadFileInfo)

            filePath = FileSystem.GetFirstFileNameFromPattern(NxeLocalFilePath)
            If Directory.Exists(UploadLocation) Then
                ftpPath = UploadLocation & "\" & Path.GetFileName(filePath)
            Else
                ftpPath = UploadLocation & "/" & Path.GetFileName(filePath)
            End If

            uploadFileInfo = New UploadFileInfo(filePath, GetUriForFile(ftpPath, projectDirectory), New System.Net.NetworkCredential(uploadUsername, uploadPassword), True)
            uploadFileList.Add(uploadFileInfo)

            ' Always returns True; failures surface as exceptions from the calls above.
            Return True
        End Function

        Public Overrides Function CopyFiles(directory As System.IO.DirectoryInfo) As Boolean
            ' add nxe file.
            If File.Exists(NxeLocalFilePath) Then
                File.Copy(NxeLocalFilePath,
                          Path.Combine(directory.FullName, Path.GetFileName(NxeLocalFilePath)), True)
            End If
            Return MyBase.CopyFiles(directory)
        End Function

        Public Overrides Sub UpdateFilesLink(ByVal directoryPath As String, ByVal currentDirectory As System.IO.DirectoryInfo)
            MyBase.UpdateFilesLink(directoryPath, currentDirectory)

            ' Update NXE file's link
            NxeDownloadLocation = Path.Combine(directoryPath, Path.GetFileName(NxeLocalFilePath))
            NxeDownloadLocation = FileSystem.GetRelativePath(NxeDownloadLocation, currentDirectory.FullName)
        End Sub

        Public Overrides Sub ToFileSystemPath(ByVal packageLink As String)
            MyBase.ToFileSystemPath(packageLink)

            Try
                Dim link As String = m_NxeDownloadLocation
                link = FileSystem.GetFullPath(link, Path.GetDirectoryName(packageLink))
                ' Add file prefix
                If Not link.StartsWith("file:///") Then link = "file:///" & link
                m_NxeDownloadLocation = link.Replace("\", "/")
            Catch ex As Exception
                ' Lets leave this link alone
            End Try
        End Sub

        Public Overrides Sub ToRemotePath()
            MyBase.ToRemotePath()

            m_NxeLocalFilePath = m_NxeDownloadLocation.Replace("file:///", "").Replace("/", "\")
        End Sub

        Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
            ' Inactive updates are left out of the XML unless this is a local definition.
            If Not IsLocalUpdateDefinition And Not Me.Active Then Return

            writer.WriteStartElement("Update")
            writer.WriteAttributeString("Type", "APB")

            WriteXmlTo(writer)

            writer.WriteEndElement()
        End Sub

        Protected Overrides Sub WriteXmlTo(ByVal writer As System.Xml.XmlWriter)
            MyBase.WriteXmlTo(writer)

            XmlTools.WriteValueAsElement("NxeDownloadLink", writer, NxeDownloadLocation)
            ' This goes through the NxeSize getter, so off the client manager the on-disk length
            ' is written.
            XmlTools.WriteValueAsElement("NxeFileSize", writer, NxeSize)

            ' The local path is written only for local definitions. It matches the
            ' NxeLocalUpdatePath element the XML constructor reads.
            If IsLocalUpdateDefinition Then
                XmlTools.WriteValueAsElement("NxeLocalUpdatePath", writer, NxeLocalFilePath)
            End If
        End Sub

        Public Overrides Function Clone() As UpdateBase
            Dim apb As New ApbUpdate
            ' CopyTo fills in both the base fields and the NXE fields on the new instance.
            CopyTo(apb)
            Return apb
        End Function

        Protected Overrides Sub CopyTo(ByVal update As UpdateBase)
            MyBase.CopyTo(update)

            ' TryCast lets any UpdateBase be passed in. The NXE fields are copied only when the
            ' target is an ApbUpdate.
            Dim apbUpdate As ApbUpdate = TryCast(update, ApbUpdate)
            If apbUpdate IsNot Nothing Then
                apbUpdate.NxeDownloadLocation = NxeDownloadLocation
                apbUpdate.NxeLocalFilePath = NxeLocalFilePath
                apbUpdate.NxeSize = NxeSize
            End If
        End Sub

        Public Overrides Sub GetFileSizeFromServer(ByVal localUpdate As DownloadableUpdate, ByVal projectDirectory As String)
            MyBase.GetFileSizeFromServer(localUpdate, projectDirectory)
            If TypeOf localUpdate Is ApbUpdate Then
                Dim localApb As ApbUpdate = DirectCast(localUpdate, ApbUpdate)
                ' The NXE size is asked from the server using the local update's link and
                ' credentials, then stored on this object.
                Me.NxeSize = Braretix.SmartInstall.Shared.Net.WebManager.GetRemoteFileSize(New UploadFileInfo(String.Empty, GetUriForFile(localApb.NxeDownloadLocation, projectDirectory), New System.Net.NetworkCredential(localApb.DownloadCredentials.UserName, localApb.DownloadCredentials.Password), False))
            End If
        End Sub

        ''' <summary>
        ''' Cache filled on the first successful lookup; later calls return it even if the folder's
        ''' contents change. It stays Nothing when the folder is missing or an error occurs, so the
        ''' lookup is tried again on the next call.
        ''' </summary>
        Private m_LookupFolderFiles As ReadOnlyCollection(Of String)
        Protected Overrides Function GetLookupFolderFiles() As ReadOnlyCollection(Of String)
            Dim lookupPath As String = LonworksHelper.GetLonWorksPath()
            ' If GetLonWorksPath returns Nothing, the current cache is returned, which may be
            ' Nothing.
            If lookupPath IsNot Nothing AndAlso m_LookupFolderFiles Is Nothing Then
                Try
                    Dim importFolder As String = Path.Combine(lookupPath, "Import")
                    lookupPath = Path.Combine(importFolder, LookupFolder)

                    lookupPath = ExpandVariables(lookupPath)
                    ' Expanded LookupFolder values that leave the Import folder throw here, and
                    ' the exception is swallowed by the empty Catch.
                    ensureInsideFolder(lookupPath, ExpandVariables(importFolder))
                    If Directory.Exists(lookupPath) Then
                        m_LookupFolderFiles = My.Computer.FileSystem.GetFiles(lookupPath, FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                    End If
                Catch ex As Exception

                End Try
            End If

            Return m_LookupFolderFiles
        End Function

    End Class
End Namespace
