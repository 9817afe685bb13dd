Imports Braretix.Shared.Runtime
Imports System.IO
Imports Braretix.Shared.Tools
Imports Braretix.Shared.Net
Imports System.Windows.Forms

''' <summary>
''' Moves the update catalogue between a temp file and the package's download link, unzipping after
''' download and zipping before upload when requested.
''' </summary>
Public Class UriUpdateManager

    Inherits UpdateFileManagerBase

#Region " Attributes "

    Dim m_LocalFileName As String

#End Region

#Region " Constructors "

    Public Sub New(ByVal manager As Updates.UpdateManager, ByVal updatePackage As Updates.Package)
        MyBase.New(manager, updatePackage)
    End Sub

#End Region

#Region " Public Functions "

    ''' --------------------------------------------------------------------------
    ''' -------------------- Printable Region Start -----------------------------
    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Load the update description from Uri address using the provided program
    ''' </summary>    
    ''' --------------------------------------------------------------------------
    Public Overrides Function DownloadUpdates() As Updates.UpdateManager

        ' Each call picks a new random name in the temp folder, so the field always points at this
        ' call's file.
        m_LocalFileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

        Dim manager As Updates.UpdateManager = Nothing

        ' Every failure below, including a blank address, is logged rather than thrown, and the
        ' caller receives Nothing.
        Try

            If DownloadFile(m_LocalFileName) Then

                manager = New Updates.UpdateManager(True)

                'Checking the compression method 
                If Package.Compressed Then

                    'Unzip the file
                    Using output As New MemoryStream()

                        Using sr = New FileStream(m_LocalFileName, FileMode.Open, FileAccess.Read)

                            CompressionTools.DecompressZippedStream(sr, output)

                        End Using

                        ' Setting Capacity to Length trims the internal buffer, so GetBuffer
                        ' returns only the unzipped bytes, e.g. 1,000 bytes rather than a larger
                        ' buffer padded with zeros.
                        output.Seek(0, SeekOrigin.Begin)
                        output.Capacity = output.Length
                        File.WriteAllBytes(m_LocalFileName, output.GetBuffer())

                    End Using

                End If

                'Load the xml configuration
                If Not manager.LoadXmlFromFile(m_LocalFileName, Updates.DisplayType.ShowAllFiles) Then
                    ' Cleared before throwing so the failed manager is never returned and
                    ' SetManager is never reached.
                    manager = Nothing
                    Throw New Exception("Unable to load configuration from specified file.")
                End If

                ' Only a catalogue that loaded successfully replaces the current manager.
                SetManager(manager)

            End If

        Catch ex As Exception
            manager = Nothing
            ErrorManager.LogError(ex)
        End Try

        'Finally try to delete the temp file

        DeleteLocalTempFile()

        ' Nothing when the download failed or the catalogue could not be loaded.
        Return manager

    End Function

    Public Overrides Function UploadUpdates(ByVal compress As Boolean) As Boolean

        ' An empty catalogue or a write error stops the upload before any transfer.
        If WriteTempLocalFile(compress) = False Then
            Return False
        End If

        Dim result As Boolean = UploadFile(m_LocalFileName)

        'Delete the local temp file
        DeleteLocalTempFile()

        Return result

    End Function

#End Region

#Region " Private Functions "

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Upload the file to the server using a specified transfert protocol.
    ''' </summary>
    ''' <returns>Returns true if upload suceed.</returns>
    ''' --------------------------------------------------------------------------
    Private Function UploadFile(ByVal localFileName As String) As Boolean

        Dim hasFailed As Boolean = False

        ' A link that is no valid address, like a transfer error, is logged and reported as False
        ' instead of propagating.
        Try

            'Build transfert information
            Dim uriAddress As Uri = New Uri(GetUriAddressForUpdates())

            Dim client As Net.WebManager = New Net.WebManager

            If Not Proxy Is Nothing Then
                client.Proxy = Proxy
            End If

            Dim file As UploadFileInfo = New UploadFileInfo(localFileName, uriAddress, GetCredentials(), True)
            file.CreateFolder = True

            client.Files.Add(file)

            'Upload the file
            client.StartTransferSync()

        Catch ex As Exception
            hasFailed = True
            ErrorManager.LogError(ex)
        End Try

        Return Not hasFailed


    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Download the file using the specified transfert protocol.
    ''' </summary>
    ''' --------------------------------------------------------------------------
    Private Function DownloadFile(ByVal localFileName As String) As Boolean

        Dim address As String = GetUriAddressForUpdates()

        ' A blank or whitespace-only link is rejected before Uri parsing.
        If address.Trim() = String.Empty Then
            Throw New InvalidOperationException("You must configure a valid web address before downloading updates.")
        End If

        Dim uriAddress As Uri = New Uri(address)

        Dim client As DcWebClient = New DcWebClient

        If Not Proxy Is Nothing Then
            client.Proxy = Proxy
        End If

        client.Credentials = GetCredentials()

        Dim hasFailed As Boolean = False

        Try

            client.DownloadFile(uriAddress, m_LocalFileName)

        Catch ex As Exception
            hasFailed = True
            ErrorManager.LogError(ex, " The package """ & Package.Name & """ is unavailable.")

        Finally
            ' The client is disposed whether or not the download succeeded.
            client.Dispose()
        End Try

        Return Not hasFailed

    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Return the full path of the packaging file
    ''' </summary>
    ''' --------------------------------------------------------------------------
    Private Function GetUriAddressForUpdates() As String

        Dim result As String

        ' ToLower makes the match case-insensitive; an unknown type falls back to the raw link.
        Select Case Package.LocationType.ToLower()

            Case "web"

                result = Package.DownloadLink

            Case "filesystem"

                ' Backslashes become forward slashes so the path can be used as a file URI.
                result = Package.DownloadLink.Replace("\", "/")

                result = FileSystem.GetFullPath(result, Application.StartupPath)

                If Not result.StartsWith("file:///") Then
                    result = New Uri(result).AbsoluteUri
                End If

            Case Else
                result = Package.DownloadLink
        End Select

        Return result

    End Function

    Private Function WriteTempLocalFile(ByVal compress As Boolean) As Boolean

        'Build a new file to upload.

        'First convert this updates object to xml data

        'Set the flag IsLocalUpdateDefinition to false. 
        'We don't whant to save the local update reference into the xml file.
        'This update objects will be attached to the local version of the file only.

        For Each group As Updates.UpdateGroup In UpdatesManager.Groups
            ' Cleared only while serialising so the uploaded xml carries no local reference; it is
            ' set back right after GetXml.
            For Each update As Updates.UpdateBase In group.Updates
                update.IsLocalUpdateDefinition = False
            Next
        Next

        Dim contents As String = UpdatesManager.GetXml()

        For Each group As Updates.UpdateGroup In UpdatesManager.Groups
            For Each update As Updates.UpdateBase In group.Updates
                update.IsLocalUpdateDefinition = True
            Next
        Next

        If contents = String.Empty Then
            Return False
        End If

        'Get a local file path
        m_LocalFileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

        Try

            My.Computer.FileSystem.WriteAllText(m_LocalFileName, contents, False)

            If compress = True Then

                Using output As New MemoryStream()

                    Using sr = New FileStream(m_LocalFileName, FileMode.Open, FileAccess.Read)

                        CompressionTools.CompressStreamToZip(sr, output)

                    End Using

                    output.Seek(0, SeekOrigin.Begin)
                    ' Same trim as after unzipping, so only the zipped bytes are written.
                    output.Capacity = output.Length
                    File.WriteAllBytes(m_LocalFileName, output.GetBuffer())

                End Using

            End If

        Catch ex As Exception

            ErrorManager.LogError(ex, "Unable to write temporary file, please check your system rights. The error was: ")
            Return False

        End Try

        Return True

    End Function

    Private Sub DeleteLocalTempFile()

        Try
            ' Failures are ignored so cleanup never changes the download or upload result.
            File.Delete(m_LocalFileName)

        Catch ex As Exception

            'Do nothing

        End Try

    End Sub

#End Region

End Class
