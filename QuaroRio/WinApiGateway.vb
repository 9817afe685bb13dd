Imports Windows.Networking.Connectivity

''' <summary>
''' The program's access to the network state and to the task scheduler that starts it at logon.
''' </summary>
Public Class WinApiGateway

    Public Enum NetworkAvailibility
        Normal
        Limited
        Unavailable
    End Enum

    Private Const AutostartTaskName As String = "Braretix Controls Software Center"

    Private Shared m_ConnectionProfile As ConnectionProfile

    Public Shared Event NetworkStatusChanged(sender As Object, e As NetworkStateChangeEventArgs)

    ''' <summary>
    ''' Keeps the profile (Nothing when there is no connection) and tells the listeners.
    ''' </summary>
    Public Shared Sub SetCurrentConnectionProfile(profile As ConnectionProfile)
        m_ConnectionProfile = profile
        RaiseEvent NetworkStatusChanged(Nothing, New NetworkStateChangeEventArgs(GetNetworkAvailibility()))
    End Sub

    Private Shared Function GetNetworkAvailibility() As NetworkAvailibility
        If m_ConnectionProfile Is Nothing Then Return NetworkAvailibility.Unavailable
        Select Case m_ConnectionProfile.GetNetworkConnectivityLevel()
            Case NetworkConnectivityLevel.InternetAccess
                Return NetworkAvailibility.Normal
            Case NetworkConnectivityLevel.None
                Return NetworkAvailibility.Unavailable
            Case Else
                Return NetworkAvailibility.Limited
        End Select
    End Function

    ''' <summary>
    ''' A network is needed, and a metered one only where the setting allows it.
    ''' </summary>
    Private Shared Function IsPermitted(allowedOnMetered As Boolean) As Boolean
        If GetNetworkAvailibility() = NetworkAvailibility.Unavailable Then Return False
        Dim cost As ConnectionCost = m_ConnectionProfile.GetConnectionCost()
        Dim metered = cost IsNot Nothing AndAlso (cost.Roaming OrElse cost.OverDataLimit OrElse
            cost.NetworkCostType = NetworkCostType.Fixed OrElse cost.NetworkCostType = NetworkCostType.Variable)
        Return allowedOnMetered OrElse Not metered
    End Function

    ''' <summary>
    ''' A check needs a network, and a metered one only where CheckUpdatesOnMeteredWifi allows it.
    ''' </summary>
    Public Shared Async Function IsCheckingPermitted() As Task(Of Boolean)
        Return IsPermitted(My.Settings.CheckUpdatesOnMeteredWifi)
    End Function

    ''' <summary>
    ''' A download needs a network, and a metered one only where DownloadUpdatesOnMeteredWifi allows it.
    ''' </summary>
    Public Shared Async Function IsDownloadPermitted() As Task(Of Boolean)
        Return IsPermitted(My.Settings.DownloadUpdatesOnMeteredWifi)
    End Function

    ''' <summary>
    ''' Enables or disables the autostart task that the installer created.
    ''' </summary>
    Public Shared Async Function ManageTaskInTaskScheduler(enable As Boolean) As Task
        Await RunSchtasks($"/Change /TN ""{AutostartTaskName}"" {If(enable, "/ENABLE", "/DISABLE")}")
    End Function

    ''' <summary>
    ''' Nothing when the task doesn't exist (or the scheduler can't be asked).
    ''' </summary>
    Public Shared Async Function IsAutostartTaskEnabledInTheScheduler() As Task(Of Boolean?)
        Dim result = Await RunSchtasks($"/Query /TN ""{AutostartTaskName}"" /FO LIST")
        If result.Item1 <> 0 Then Return Nothing
        Return Not result.Item2.Contains("Disabled")
    End Function

    Private Shared Async Function RunSchtasks(arguments As String) As Task(Of Tuple(Of Integer, String))
        Try
            Using schTaskProcess As Process = Process.Start(New ProcessStartInfo("schtasks.exe", arguments) With {
                                                            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True})
                Dim output As String = Await schTaskProcess.StandardOutput.ReadToEndAsync()
                Await Task.Run(Sub() schTaskProcess.WaitForExit())
                Return Tuple.Create(schTaskProcess.ExitCode, output)
            End Using
        Catch ex As ComponentModel.Win32Exception
            Braretix.Shared.Runtime.ErrorManager.LogErrorBackgroundOnly(ex, "Unable to reach the task scheduler.")
            Return Tuple.Create(1, String.Empty)
        End Try
    End Function

    Public Shared Function CheckIfAdmin() As Boolean
        Dim principal As New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
        Return principal.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
    End Function

End Class

Public Class NetworkStateChangeEventArgs
    Inherits EventArgs

    Public Sub New(availibility As WinApiGateway.NetworkAvailibility)
        Me.NetworkAvailibility = availibility
    End Sub

    Public ReadOnly Property NetworkAvailibility As WinApiGateway.NetworkAvailibility

End Class
