''' <summary>
''' A fresh folder under the temp folder, deleted on Dispose.
''' </summary>
Public NotInheritable Class TestFolder
    Implements IDisposable

    Public Sub New()
        Directory.CreateDirectory(Me.Path)
    End Sub

    Public ReadOnly Property Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "LibraryTests-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Full path of name in the folder; with content, the file is written (its folder created).
    ''' </summary>
    Public Function File(name As String, Optional content As String = Nothing) As String
        Dim fullName As String = IO.Path.Combine(Me.Path, name)
        If content IsNot Nothing Then
            Directory.CreateDirectory(IO.Path.GetDirectoryName(fullName))
            IO.File.WriteAllText(fullName, content)
        End If
        Return fullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Me.Path, True)
    End Sub

End Class

''' <summary>
''' Serves the bodies in Files over HTTP on 127.0.0.1 at a free port; any other path answers 404.
''' </summary>
Public NotInheritable Class TestServer
    Implements IDisposable

    Private ReadOnly m_Listener As New HttpListener()

    Public Sub New()
        Me.BaseUri = $"http://127.0.0.1:{FreePort()}/"
        m_Listener.Prefixes.Add(Me.BaseUri)
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf Me.Answer, Nothing)
    End Sub

    Public ReadOnly Property BaseUri As String

    Public ReadOnly Property Files As New Dictionary(Of String, String)

    ''' <summary>
    ''' A port of 127.0.0.1 that nothing listens on now.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Private Sub Answer(request As IAsyncResult)
        Try
            Dim context As HttpListenerContext = m_Listener.EndGetContext(request)
            m_Listener.BeginGetContext(AddressOf Me.Answer, Nothing)
            Dim body As String = Nothing
            If Me.Files.TryGetValue(context.Request.Url.AbsolutePath.TrimStart("/"c), body) Then
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
                context.Response.ContentLength64 = bytes.Length
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Catch
            ' A size lookup closes the connection after the headers; a closed listener ends here.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Close()
    End Sub

End Class

''' <summary>
''' An FTP server (pyftpdlib, of the system's python3) on 127.0.0.1 at a free port, serving a folder
''' with anonymous write access.
''' </summary>
Public NotInheritable Class FtpServer
    Implements IDisposable

    Private ReadOnly m_Process As Diagnostics.Process

    Public Sub New(folder As String)
        Dim port As Integer = TestServer.FreePort()
        Me.BaseUri = $"ftp://127.0.0.1:{port}/"
        m_Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {port} -w -d ""{folder}""") With {
                                              .UseShellExecute = False, .RedirectStandardError = True})
        m_Process.BeginErrorReadLine()
        Dim deadline As Date = DateTime.Now.AddSeconds(30)
        Do
            Try
                Using New Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit Do
            Catch ex As Sockets.SocketException When DateTime.Now < deadline AndAlso Not m_Process.HasExited
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public ReadOnly Property BaseUri As String

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Process.Kill()
        m_Process.WaitForExit()
    End Sub

End Class

Public Module Catalogues

    ''' <summary>
    ''' Regex for VerFile/APB/XIF lookups: prefix, then Major.Minor[.Build], then the extension.
    ''' </summary>
    Public Function VersionPattern(prefix As String, extension As String) As String
        Return prefix & "_(?<Major>\d+)\.(?<Minor>\d+)(\.(?<Build>\d+))?\." & extension & "$"
    End Function

    ''' <summary>
    ''' One update of each type in two groups. "App" depends on "setup tool" (names match ignoring
    ''' case) and on an update that does not exist; "Old Doc" is inactive. Only the Generic updates
    ''' are installed: their version is the literal VersionParameters, "Gen Old" 1.0 behind its
    ''' server version 2.0, "Gen New" 3.0 not. "Plain" has a Type that the catalogue doesn't load.
    ''' </summary>
    Public Function SampleCatalogue() As XElement
        Dim nowhere As String = "{tmp}/LibraryTests-nowhere"
        Return <Groups>
                   <Group Name="Tools">
                       <Updates>
                           <Update Type="Setup">
                               <UpdateName>Setup Tool</UpdateName>
                               <IsActive>True</IsActive>
                               <ServerVersion>2.0</ServerVersion>
                               <DownloadLink>http://127.0.0.1/setup.exe</DownloadLink>
                               <RegistryKeyName>HKEY_LOCAL_MACHINE\SOFTWARE\LibraryTests\SetupTool</RegistryKeyName>
                               <RegistryValueName>Version</RegistryValueName>
                               <CallArguments>/quiet</CallArguments>
                           </Update>
                           <Update Type="Generic">
                               <UpdateName>Gen Old</UpdateName>
                               <IsActive>True</IsActive>
                               <ServerVersion>2.0</ServerVersion>
                               <VersionParameters>1.0</VersionParameters>
                           </Update>
                           <Update Type="Generic">
                               <UpdateName>Gen New</UpdateName>
                               <IsActive>True</IsActive>
                               <ServerVersion>2.0</ServerVersion>
                               <VersionParameters>3.0</VersionParameters>
                           </Update>
                           <Update Type="VerFile">
                               <UpdateName>Old Doc</UpdateName>
                               <IsActive>False</IsActive>
                               <LookupFolder><%= nowhere %></LookupFolder>
                           </Update>
                           <Update Type="Any">
                               <UpdateName>Plain</UpdateName>
                               <IsActive>True</IsActive>
                           </Update>
                       </Updates>
                   </Group>
                   <Group Name="Plugins">
                       <Updates>
                           <Update Type="VerFile">
                               <UpdateName>App</UpdateName>
                               <IsActive>True</IsActive>
                               <ServerVersion>1.5.0</ServerVersion>
                               <DownloadLink>http://127.0.0.1/app_1.5.0.bin</DownloadLink>
                               <AuthenticationRequired>True</AuthenticationRequired>
                               <DownloadUserName><%= SimpleEncryptionManager.SimpleEncrypt("reader") %></DownloadUserName>
                               <UpdateFileSize>4</UpdateFileSize>
                               <UpdateModificationDate>2024-05-06T07:08:09</UpdateModificationDate>
                               <VersionPattern><%= VersionPattern("app", "bin") %></VersionPattern>
                               <LookupFolder><%= nowhere %></LookupFolder>
                               <Dependency>setup tool</Dependency>
                               <Dependency>Missing</Dependency>
                           </Update>
                           <Update Type="XIF">
                               <UpdateName>Iface</UpdateName>
                               <IsActive>True</IsActive>
                               <ServerVersion>1.0</ServerVersion>
                               <LookupFolder>Xif</LookupFolder>
                           </Update>
                           <Update Type="APB">
                               <UpdateName>Device</UpdateName>
                               <IsActive>True</IsActive>
                               <ServerVersion>2.1</ServerVersion>
                               <DownloadLink>http://127.0.0.1/dev_2.1.apb</DownloadLink>
                               <UpdateFileSize>3</UpdateFileSize>
                               <NxeDownloadLink>http://127.0.0.1/dev_2.1.nxe</NxeDownloadLink>
                               <NxeFileSize>5</NxeFileSize>
                               <LookupFolder>Devices</LookupFolder>
                           </Update>
                       </Updates>
                   </Group>
               </Groups>
    End Function

    ''' <summary>
    ''' A client manager loaded from the catalogue.
    ''' </summary>
    Public Function LoadCatalogue(catalogue As XElement) As UpdateManager
        Dim manager As New UpdateManager(True)
        Assert.True(manager.LoadFromXml(catalogue.ToString()))
        Return manager
    End Function

    ''' <summary>
    ''' The update of the manager with that name (in any group).
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function Update(manager As UpdateManager, name As String) As UpdateBase
        Return manager.Groups.SelectMany(Function(g) g.Updates).Single(Function(u) u.UpdateName = name)
    End Function

End Module

''' <summary>
''' Keeps the text of every error ErrorManager logs (ErrorManager makes one, by type).
''' </summary>
Public Class RecordingLogger
    Implements ILogger

    Public Shared ReadOnly Property Messages As New List(Of String)

    Public Sub Log(message As String, ex As Exception) Implements ILogger.Log
        SyncLock Messages
            Messages.Add(message)
        End SyncLock
    End Sub

End Class
