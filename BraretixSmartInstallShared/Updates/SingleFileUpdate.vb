Imports System.IO
Imports Braretix.[Shared].Tools
Imports Braretix.[Shared].Xml
Imports Braretix.[Shared].Net
Imports Braretix.[Shared].Encryption
Imports System.Xml

Namespace Updates
  Public MustInherit Class SingleFileUpdate : Inherits DownloadableUpdate

#Region " Fields "

    ''' <summary>
    ''' Set by the XML constructor, by SetupDownload (the download target) and by ToRemotePath;
    ''' CopyFiles, SetupUpload and Delete read it.
    ''' </summary>
    Private m_LocalFilePath As String
    Private m_DownloadLocation As String
    Private m_UploadLocation As String
    Private m_DownloadCredentials As System.Net.NetworkCredential 'Authentication credentials for downloading
    Private m_UpdateSize As Long 'Size in bytes of the file to be downloaded
    ''' <summary>
    ''' Modification date from the catalogue. SetDownloadedFileInfo stamps it on each downloaded
    ''' file, so IsFileAlreadyDownloaded can later match that file.
    ''' </summary>
    Private m_LastWriteTime As DateTime
    Private m_AuthenticationRequired As Boolean
    ''' <summary>
    ''' Only stored, cloned and serialized here; no logic in this class reads it.
    ''' </summary>
    Private m_CredentialMode As Integer

#End Region

#Region " Properties "

    '''<summary>Gets or sets the full path to the local file.</summary>
    Public Property LocalFilePath() As String
      Get
        Return Me.m_LocalFilePath
      End Get
      Set(ByVal value As String)
        Me.m_LocalFilePath = value
      End Set
    End Property

    '''<summary>Gets or sets the download location.</summary>
    Public Property DownloadLocation() As String
      Get
        Return Me.m_DownloadLocation
      End Get
      Set(ByVal value As String)
        Me.m_DownloadLocation = value
      End Set
    End Property

    Public Property UploadLocation() As String
      Get
        Return m_UploadLocation
      End Get
      Set(ByVal value As String)
        m_UploadLocation = value
      End Set
    End Property

    '''<summary>Gets or sets the download credentials.</summary>
    Public Property DownloadCredentials() As System.Net.NetworkCredential
      Get
        Return Me.m_DownloadCredentials
      End Get
      Set(ByVal value As System.Net.NetworkCredential)
        Me.m_DownloadCredentials = value
      End Set
    End Property

    '''<summary>Gets or sets a value indicating whether the update's download requires authentication.</summary>
    Public Property AuthenticationRequired() As Boolean
      Get
        Return Me.m_AuthenticationRequired
      End Get
      Set(ByVal value As Boolean)
        Me.m_AuthenticationRequired = value
      End Set
    End Property


    ''' <summary>
    ''' Compares against the stored m_UpdateSize field, not the UpdateSize property, so the result
    ''' does not depend on the manager or on the local file.
    ''' </summary>
    Public Function MatchesFile(ByVal fi As FileInfo) As Boolean
      Return fi.Length = m_UpdateSize
    End Function 'MatchesFile

#Region "Public Properties"

    Public Overrides Property UpdateSize() As Long
      Get
        ' In the client manager the size comes from the catalogue. Elsewhere it is measured from
        ' the local file, giving 0 when no path is set or the file is missing.
        If Manager.IsClientManager Then
          Return m_UpdateSize
        End If

        If String.IsNullOrEmpty(m_LocalFilePath) Then Return 0
        If Not File.Exists(m_LocalFilePath) Then Return 0

        Dim fi As New FileInfo(m_LocalFilePath)
        Return fi.Length
      End Get
      Set(ByVal value As Long)
        m_UpdateSize = value
      End Set
    End Property 'UpdateSize

    Public Property LastWriteTime() As DateTime
      Get
        ' The goal of the following test is to determine wether or not we are in the 
        ' ClientManager.  The only place the local file is set is in the client manager.
        ' If the manager is the ClientManager then return the m_LastWriteTime, otherwise,
        ' return the date/time of the Local file that has been downloaded.  This is done
        ' in part to prevent a file from being downloaded a 2nd time if it already exists,
        ' and has not been changed since the last time it was downloaded.
        If Manager.IsClientManager Then Return m_LastWriteTime
        If String.IsNullOrEmpty(m_LocalFilePath) Then Return Date.MinValue
        If Not File.Exists(m_LocalFilePath) Then Return Date.MinValue
        Return File.GetLastWriteTime(m_LocalFilePath)
      End Get
      Set(ByVal value As DateTime)
        Me.m_LastWriteTime = value
      End Set
    End Property 'LastWriteTime

    Public Property CredentialMode() As Integer
      Get
        Return m_CredentialMode
      End Get
      Set(ByVal value As Integer)
        m_CredentialMode = value
      End Set
    End Property

#End Region

#End Region 'Properties

#Region " Constructors "

    Protected Sub New()
      MyBase.New()
      ' No credentials yet, as for an update read from a catalogue that names none.
      Me.m_DownloadCredentials = New System.Net.NetworkCredential
    End Sub 'New

    Protected Sub New(ByVal node As XmlNode)
      MyBase.New(node)
      Me.m_DownloadLocation = XmlTools.GetElementValue("DownloadLink", node)
      Me.m_LocalFilePath = XmlTools.GetElementValue("LocalUpdatePath", node)
      ' The third argument is the fallback for a missing element: 0 here, Date.MinValue for the
      ' date, False for authentication and 1 for CredentialMode.
      Me.m_UpdateSize = XmlTools.GetElementValue("UpdateFileSize", node, 0)
      Me.m_LastWriteTime = XmlTools.GetElementValue("UpdateModificationDate", node, Date.MinValue)
      Me.m_AuthenticationRequired = XmlTools.GetElementValue("AuthenticationRequired", node, False)
      m_UploadLocation = XmlTools.GetElementValue("UploadLocation", node)
      m_CredentialMode = XmlTools.GetElementValue("CredentialMode", node, 1)

      'Get the userName and password used for authentication, if any
      Me.m_DownloadCredentials = New System.Net.NetworkCredential
      ' The user name and password are stored encrypted, and WriteXmlTo encrypts with
      ' SimpleEncrypt, so the two sides must stay symmetric.
      Me.m_DownloadCredentials.UserName = SimpleEncryptionManager.SimpleDecrypt(XmlTools.GetElementValue("DownloadUserName", node))
      Me.m_DownloadCredentials.Password = SimpleEncryptionManager.SimpleDecrypt(XmlTools.GetElementValue("DownloadPassword", node))
    End Sub 'New

#End Region

    ''' <summary>
    ''' Queues the update file, and the readme when one is named, on the transfer manager. It
    ''' returns False only when a local target path could not be built, and both items are still
    ''' queued in that case.
    ''' </summary>
    Public Overrides Function SetupDownload(ByVal transferManager As Net.WebManager, ByVal localDownloadPath As String, ByVal projectDirectory As String) As Boolean

      Dim success As Boolean = True
      Dim fi As DownloadFileInfo
      Dim readmeUri As Uri


      'The LocalFilePath variable now contains the local path
      LocalFilePath = GetLocalDownloadPath(DownloadLocation, localDownloadPath)

      If LocalFilePath = String.Empty Then
        success = False
      End If

      ' A location that is not an absolute URI is treated as a path relative to projectDirectory.
      If Uri.IsWellFormedUriString(DownloadLocation, UriKind.Absolute) Then
        fi = New DownloadFileInfo(LocalFilePath, New Uri(Me.DownloadLocation), Me.DownloadCredentials, True)
      Else
        fi = New DownloadFileInfo(LocalFilePath, New Uri(FileSystem.GetFullPath(DownloadLocation, projectDirectory)), DownloadCredentials, True)
      End If

      'Set the transfert file tag
      Dim tag As New FileDownloadInfo(Me)
      fi.Tag = tag
      ' Outside the client manager, UpdateSize now measures the file at the new LocalFilePath,
      ' because LocalFilePath was reassigned above.
      fi.SetFileSize(UpdateSize)

      ' A local file whose length and write time both equal the expected values is kept rather
      ' than fetched again. The write time matches when SetDownloadedFileInfo stamped it on a
      ' previous run.
      If IsFileAlreadyDownloaded(LocalFilePath, UpdateSize, Me.LastWriteTime) Then
        fi.OverwriteExistingFile = False
      End If
      transferManager.Files.Add(fi)

      'Update the Readme file
      If Not String.IsNullOrEmpty(Me.ReadMeFileLocation) Then
        LocalReadmePath = GetLocalDownloadPath(ReadMeFileLocation, localDownloadPath)
        If LocalReadmePath = String.Empty Then
          success = False
        End If

        If Uri.IsWellFormedUriString(ReadMeFileLocation, UriKind.Absolute) Then
          fi = New DownloadFileInfo(LocalReadmePath, New Uri(ReadMeFileLocation), DownloadCredentials)
        Else
          fi = New DownloadFileInfo(LocalReadmePath, New Uri(FileSystem.GetFullPath(ReadMeFileLocation, projectDirectory)), DownloadCredentials)
        End If

        tag = New FileDownloadInfo(Me)
        tag.IsReadmeFile = True
        fi.Tag = tag
        fi.SetFileSize(ReadMeFileSize)
        readmeUri = fi.RemoteFileUri

        ' A readme that already lives on the file system is never overwritten, whatever its size
        ' or date.
        If readmeUri.IsFile OrElse IsFileAlreadyDownloaded(LocalReadmePath, ReadMeFileSize, ReadMeModificationDate) Then
          fi.OverwriteExistingFile = False
        End If

        transferManager.Files.Add(fi)
      End If

      Return success
    End Function 'SetupDownload

    Public Overrides Function SetupUpload(ByVal uploadFileList As List(Of UploadFileInfo), ByVal uploadUsername As String, ByVal uploadPassword As String, ByVal projectDirectory As String) As Boolean
      Dim uploadPath As String
      Dim localPath As String

      localPath = FileSystem.GetFirstFileNameFromPattern(LocalFilePath)
      ' A backslash separator is used only when UploadLocation is an existing directory; URLs and
      ' other strings get a forward slash.
      If Directory.Exists(UploadLocation) Then
        uploadPath = UploadLocation & "\" & Path.GetFileName(localPath)
      Else
        uploadPath = UploadLocation & "/" & Path.GetFileName(localPath)
      End If
      Dim uiFI As New UploadFileInfo(localPath, Me.GetUriForFile(uploadPath, projectDirectory), New System.Net.NetworkCredential(uploadUsername, uploadPassword), True)
      uploadFileList.Add(uiFI)

      Return True
    End Function 'SetupUpload

    ''' <summary>
    ''' Always returns True. The date is applied only when a writer can be opened on the file, and
    ''' any exception while setting it is ignored.
    ''' </summary>
    Public Overrides Function SetDownloadedFileInfo(ByVal localFilename As String, ByVal isReadmeFile As Boolean) As Boolean
      If IsFileWritable(localFilename) Then
        Try
          If isReadmeFile Then
            File.SetLastWriteTime(localFilename, ReadMeModificationDate)
          Else
            File.SetLastWriteTime(localFilename, m_LastWriteTime)
          End If
        Catch ex As Exception
          'IO Exceptions may be thrown, do nothing if this happens
        End Try
      End If

      Return True
    End Function 'SetDownloadedFileInfo


#Region " File Transfert Setup "

    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    '+ Bug #1231
    '+
    '+ Add ToFileSystemPath and ToRemotePath functions
    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Overrides Sub ToFileSystemPath(ByVal packageLink As String)
      ' If any step throws, the fields already assigned keep their new values and the rest stay
      ' unchanged.
      Try
        Dim location As String = m_DownloadLocation
        location = FileSystem.GetFullPath(location, Path.GetDirectoryName(packageLink))

        'Qualify a file:/// URI
        If Not location.StartsWith("file:///") Then
          location = "file:///" & location
        End If
        m_DownloadLocation = location.Replace("\", "/")

        If Not String.IsNullOrEmpty(ReadMeFileLocation) Then
          location = ReadMeFileLocation
          location = FileSystem.GetFullPath(location, Path.GetDirectoryName(packageLink))

          'Qualify a file:/// URI
          If Not location.StartsWith("file:///") Then
            location = "file:///" & location
          End If
          ReadMeFileLocation = location.Replace("\", "/")
        End If
      Catch ex As Exception

      End Try
    End Sub

    Public Overrides Sub ToRemotePath()
      LocalReadmePath = ReadMeFileLocation.Replace("file:///", "").Replace("/", "\")
      m_LocalFilePath = m_DownloadLocation.Replace("file:///", "").Replace("/", "\")
    End Sub

    ''' <summary>
    ''' Reads the remote sizes using the other update's link and credentials and stores them on this
    ''' instance. Updates of any other type are ignored.
    ''' </summary>
    Public Overrides Sub GetFileSizeFromServer(ByVal localUpdate As DownloadableUpdate, ByVal projectDirectory As String)
      If Not TypeOf localUpdate Is SingleFileUpdate Then Exit Sub

      Dim singleFileLocalUpdate As SingleFileUpdate = CType(localUpdate, SingleFileUpdate)

      UpdateSize = Net.WebManager.GetRemoteFileSize( _
        New UploadFileInfo( _
          String.Empty, _
          GetUriForFile(singleFileLocalUpdate.DownloadLocation, projectDirectory), _
          New System.Net.NetworkCredential(singleFileLocalUpdate.DownloadCredentials.UserName, singleFileLocalUpdate.DownloadCredentials.Password), _
          False))
      If Not String.IsNullOrEmpty(singleFileLocalUpdate.ReadMeFileLocation) Then
        ReadMeFileSize = Net.WebManager.GetRemoteFileSize( _
          New UploadFileInfo( _
            String.Empty, _
            GetUriForFile(singleFileLocalUpdate.ReadMeFileLocation, projectDirectory), _
            New System.Net.NetworkCredential(singleFileLocalUpdate.DownloadCredentials.UserName, singleFileLocalUpdate.DownloadCredentials.Password), _
            False))
      End If

    End Sub

    ''' <summary>
    ''' Copies the file and the readme into the directory, overwriting same-named files. A missing
    ''' source is skipped, and the result is always True.
    ''' </summary>
    Public Overrides Function CopyFiles(ByVal directory As DirectoryInfo) As Boolean

      If File.Exists(LocalFilePath) Then
        File.Copy(LocalFilePath, Path.Combine(directory.FullName, Path.GetFileName(LocalFilePath)), True)
      End If

      If File.Exists(LocalReadmePath) Then
        File.Copy(LocalReadmePath, Path.Combine(directory.FullName, Path.GetFileName(LocalReadmePath)), True)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Meant to follow CopyFiles: each link is pointed at the file's name inside directoryPath,
    ''' then made relative to currentDirectory.
    ''' </summary>
    Public Overrides Sub UpdateFilesLink(ByVal directoryPath As String, ByVal currentDirectory As DirectoryInfo)

      'Udate the download link of the update
      DownloadLocation = Path.Combine(directoryPath, Path.GetFileName(LocalFilePath))
      DownloadLocation = FileSystem.GetRelativePath(DownloadLocation, currentDirectory.FullName)

      'Update the Readme file
      If File.Exists(LocalReadmePath) Then
        ReadMeFileLocation = Path.Combine(directoryPath, Path.GetFileName(LocalReadmePath))
        ReadMeFileLocation = FileSystem.GetRelativePath(ReadMeFileLocation, currentDirectory.FullName)
      End If

    End Sub


    ''' <summary>
    ''' Returns False when no local readme path is set. Otherwise it applies the same name and
    ''' separator rules as SetupUpload.
    ''' </summary>
    Public Overrides Function SetupReadmeUpload(ByVal uploadFileList As List(Of UploadFileInfo), ByVal uploadUsername As String, ByVal uploadPassword As String, ByVal projectDirectory As String) As Boolean
      Dim uploadPath As String
      Dim localPath As String
      If String.IsNullOrEmpty(LocalReadmePath) Then Return False
      localPath = FileSystem.GetFirstFileNameFromPattern(LocalReadmePath)
      If Directory.Exists(UploadLocation) Then
        uploadPath = UploadLocation & "\" & Path.GetFileName(localPath)
      Else
        uploadPath = UploadLocation & "/" & Path.GetFileName(localPath)
      End If

      Dim rdIFI As New UploadFileInfo(localPath, Me.GetUriForFile(uploadPath, projectDirectory), New System.Net.NetworkCredential(uploadUsername, uploadPassword), True)
      uploadFileList.Add(rdIFI)
      Return True
    End Function 'SetupReadmeUpload
#End Region

#Region " Path methods "

    Protected Function GetUriForFile(ByVal filePath As String, ByVal projectDirectory As String) As Uri
      Dim fileUri As Uri
      Try
        ' Any exception while building the FileInfo or resolving the full path sends the string to
        ' the Uri constructor instead, which handles inputs such as URLs.
        Dim f As New FileInfo(filePath)
        filePath = FileSystem.GetFullPath(filePath, projectDirectory)
        fileUri = New Uri("file:///" & filePath.Replace("\", "/"))
      Catch ex As Exception
        fileUri = New Uri(filePath)
      End Try

      Return fileUri
    End Function

    ''' <summary>
    ''' Returns String.Empty when the target directory cannot be created, and SetupDownload treats
    ''' that as failure.
    ''' </summary>
    Protected Function GetLocalDownloadPath(ByVal remotePath As String, ByVal directoryPath As String) As String
      Dim localPath As String
      Dim remoteUri As Uri

      If Uri.IsWellFormedUriString(remotePath, UriKind.Absolute) Then
        remoteUri = New Uri(remotePath)
      Else
        ' Non-URI paths are wrapped as file URIs only so that Segments can extract the file name.
        remoteUri = New Uri("file:///" & remotePath)
      End If

      If Not Directory.Exists(directoryPath) Then
        Try
          Directory.CreateDirectory(directoryPath)
        Catch ex As Exception
          Return String.Empty
        End Try
      End If

      'Build the local file path
      localPath = Path.Combine(directoryPath, Path.GetFileName(Uri.UnescapeDataString(remoteUri.Segments(remoteUri.Segments.Length - 1))))
      Return localPath
    End Function


    Protected Function IsFileAlreadyDownloaded(ByVal fileName As String, ByVal fileSize As Long, ByVal fileDate As Date) As Boolean
      If Not System.IO.File.Exists(fileName) Then Return False

      Try
        Dim fi As New FileInfo(fileName)
        ' Both the length and the timestamp must match exactly; a one-tick difference forces a new
        ' download.
        If fi.Length <> fileSize Or Date.Compare(fi.LastWriteTime, fileDate) <> 0 Then
          Return False
        Else
          Return True
        End If
      Catch ex As Exception
        ' A file whose properties cannot be read counts as not downloaded, so it is fetched again.
        Return False
      End Try
    End Function 'IsFileAlreadyDownloaded

    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    '+ Bug #1137
    '+ Bug #1159. Must avoid overwriting of 
    '+            existing readme file, even if locked for writting.
    '+
    '+ Tests if the pointed file can be overwritten.
    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Function IsFileWritable(ByVal localFile As String) As Boolean
      ' Up to three immediate attempts, with no delay between them.
      Dim cnt As Integer = 3
      Dim WriteOK As Boolean = False
      Dim FileWriter As StreamWriter = Nothing


      While cnt > 0 AndAlso Not WriteOK
        Try
          ' Opening in append mode tests write access without truncating or changing the file's
          ' contents.
          FileWriter = New StreamWriter(localFile, True)
          WriteOK = True
        Catch ex As IOException
          'the file may be locked by the OS. this should be rare, but it
          'is possible.
          cnt -= 1
        End Try
      End While
      If Not FileWriter Is Nothing Then
        ' The writer is closed before returning, so the probe does not keep the file locked while
        ' its write time is set.
        FileWriter.Close()
        FileWriter.Dispose()
      End If

      Return WriteOK
    End Function

#End Region

#Region " Clone and Copy "

    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    '+ Bug #1067
    '+
    '+ Changes to return the appropriate new cloned instance.
    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    Protected Overrides Sub CopyTo(ByVal update As UpdateBase)
      ' The base class copies its own state first, and then the fields of this class are added.
      MyBase.CopyTo(update)

      'Current "this" object is a SingleFileUpdate
      Dim updateInstance As SingleFileUpdate = TryCast(update, SingleFileUpdate)

      'New instance is a SingleFileUpdate
      If Not updateInstance Is Nothing Then
        updateInstance.DownloadLocation = Me.DownloadLocation
        updateInstance.LocalFilePath = Me.LocalFilePath
        ' The values are copied through the property getters. Outside the client manager, the
        ' clone therefore receives the local file's measured size and date rather than the stored
        ' fields.
        updateInstance.UpdateSize = Me.UpdateSize
        updateInstance.LastWriteTime = Me.LastWriteTime
        updateInstance.AuthenticationRequired = Me.AuthenticationRequired
        updateInstance.CredentialMode = Me.CredentialMode

        ' The clone gets its own credential object, which stays empty when the source has no
        ' credentials.
        Dim credentials As New System.Net.NetworkCredential
        If Me.DownloadCredentials IsNot Nothing Then
          credentials.UserName = Me.DownloadCredentials.UserName
          credentials.Password = Me.DownloadCredentials.Password
        End If

        updateInstance.DownloadCredentials = credentials
        updateInstance.UploadLocation = Me.UploadLocation
      End If
    End Sub

#End Region

    ''' <summary>
    ''' The element names must match those read by the XML constructor.
    ''' </summary>
    Protected Overrides Sub WriteXmlTo(ByVal writer As XmlWriter)
      MyBase.WriteXmlTo(writer)
      XmlTools.WriteValueAsElement("DownloadLink", writer, Me.DownloadLocation)
      XmlTools.WriteValueAsElement("AuthenticationRequired", writer, Me.AuthenticationRequired)

      XmlTools.WriteValueAsElement("DownloadUserName", writer, SimpleEncryptionManager.SimpleEncrypt(Me.DownloadCredentials.UserName))
      XmlTools.WriteValueAsElement("DownloadPassword", writer, SimpleEncryptionManager.SimpleEncrypt(Me.DownloadCredentials.Password))
      ' MyClass calls this class's UpdateSize getter even if a subclass overrides it. Like
      ' LastWriteTime, it writes measured values when outside the client manager.
      XmlTools.WriteValueAsElement("UpdateFileSize", writer, MyClass.UpdateSize)
      XmlTools.WriteValueAsElement("UpdateModificationDate", writer, LastWriteTime)

      ' The local path, upload location and credential mode are written only for local
      ' definitions, so they are left out of other definitions.
      If Me.IsLocalUpdateDefinition Then
        XmlTools.WriteValueAsElement("LocalUpdatePath", writer, Me.LocalFilePath)
        XmlTools.WriteValueAsElement("UploadLocation", writer, UploadLocation)
        XmlTools.WriteValueAsElement("CredentialMode", writer, CredentialMode)
      End If
    End Sub 'WriteXmlTo

    Public Overrides Function Delete() As Boolean
      Try
        ' The update file is deleted before the readme, so a failure there leaves the readme in
        ' place. Only an IOException is turned into False.
        File.Delete(LocalFilePath)
        If Not String.IsNullOrEmpty(LocalReadmePath) Then
          File.Delete(LocalReadmePath)
        End If
        Return True
      Catch ex As IOException
        Return False
      End Try

    End Function
  End Class
End Namespace
