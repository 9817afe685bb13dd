Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the update-server stand-in (stubs/server/serve.sh) on a free port of 127.0.0.1, and the
''' program as it starts itself (FormLauncher, without startMinimized), pointed at that server.
''' One per test run: the program's forms and models are single instances.
''' </summary>
Public NotInheritable Class StandInServer
    Implements IDisposable

    Private Shared ReadOnly m_Lock As New Object
    Private Shared m_Process As Process

    Public Shared ReadOnly Property RepositoryRoot As String = FindRepositoryRoot()
    Public Shared Property BaseUri As String
    Public Shared Property Launcher As QuaroRio.FormLauncher

    ''' <summary>
    ''' The folder where serve.sh lays out the installed files, under the test run's temporary folder.
    ''' </summary>
    Public Shared ReadOnly Property InstalledFolder As String = Path.Combine(Path.GetTempPath(), "quarorio-demo")

    Public Sub New()
        SyncLock m_Lock
            If m_Process IsNot Nothing Then Return
            Dim port As Integer
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            port = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            BaseUri = $"http://127.0.0.1:{port}"
            m_Process = Process.Start(New ProcessStartInfo("bash", $"""{Path.Combine(RepositoryRoot, "stubs", "server", "serve.sh")}"" {port}") With {
                                      .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            m_Process.BeginOutputReadLine()
            m_Process.BeginErrorReadLine()
            Using client As New WebClient()
                Dim deadline = DateTime.Now.AddMinutes(3)
                Do
                    Try
                        client.DownloadString(BaseUri & "/PackageList.pkl")
                        Exit Do
                    Catch ex As WebException When DateTime.Now < deadline AndAlso Not m_Process.HasExited
                        Thread.Sleep(500)
                    End Try
                Loop
            End Using

            Braretix.Shared.Runtime.ErrorManager.ShowMessages = False
            QuaroRio.My.Settings.PackageListDownloadLink = BaseUri & "/PackageList.pkl"
            QuaroRio.My.Settings.EulaDownloadLink = BaseUri & "/eula.rtf"
            QuaroRio.My.Settings.UpgradeRequired = False
            Launcher = Ui.Run(Async Function()
                                  Dim program As New QuaroRio.FormLauncher()
                                  Await Ui.WaitUntil(Function() Updater.Visible AndAlso Updater.StatusBarMain.Panels("status").Text = "")
                                  Return program
                              End Function)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The server's copy of its files, where serve.sh filled in the catalogues.
    ''' </summary>
    Public Shared ReadOnly Property ServedFolder As String
        Get
            Return Path.Combine(Path.GetTempPath(), "quarorio-www-" & New Uri(BaseUri).Port)
        End Get
    End Property

    Public Shared ReadOnly Property Updater As QuaroRio.FormUpdater
        Get
            Return QuaroRio.My.MyExtension.FormUpdater
        End Get
    End Property

    Private Shared Function FindRepositoryRoot() As String
        Dim folder = New DirectoryInfo(Path.GetDirectoryName(GetType(StandInServer).Assembly.Location))
        Do Until File.Exists(Path.Combine(folder.FullName, "QuaroRio.sln"))
            folder = folder.Parent
        Loop
        Return folder.FullName
    End Function

    ''' <summary>
    ''' Ends the program's forms (and so its tray icon) on their own thread before the run ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock m_Lock
            If m_Process IsNot Nothing AndAlso Not m_Process.HasExited Then m_Process.Kill()
            If Launcher IsNot Nothing Then Ui.Run(Function()
                                                      Launcher.Dispose()
                                                      Application.ExitThread()
                                                      Return Task.CompletedTask
                                                  End Function)
        End SyncLock
    End Sub

End Class

''' <summary>
''' The tests that use the stand-in server and the program run one after another, in one collection.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of StandInServer)
End Class
