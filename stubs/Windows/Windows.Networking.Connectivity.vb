' Stand-in for Windows.Networking.Connectivity (NetworkInformation, ConnectionProfile,
' ConnectionCost), the Windows Runtime API, which can't be had here. It does the work with
' System.Net.NetworkInformation. This system keeps no metered flag, so every connection reports
' itself as not metered.

Namespace Windows.Networking.Connectivity

    Public Enum NetworkConnectivityLevel
        None = 0
        LocalAccess = 1
        ConstrainedInternetAccess = 2
        InternetAccess = 3
    End Enum

    Public Enum NetworkCostType
        Unknown = 0
        Unrestricted = 1
        Fixed = 2
        Variable = 3
    End Enum

    ''' <summary>
    ''' The state of the network, and news of its changes.
    ''' </summary>
    Public NotInheritable Class NetworkInformation

        Shared Sub New()
            AddHandler NetworkChange.NetworkAvailabilityChanged, Sub() RaiseEvent NetworkStatusChanged(Nothing)
            AddHandler NetworkChange.NetworkAddressChanged, Sub() RaiseEvent NetworkStatusChanged(Nothing)
        End Sub

        ''' <summary>
        ''' Raised (on a background thread, with no sender) when a network goes up or down or an
        ''' address changes.
        ''' </summary>
        Public Shared Event NetworkStatusChanged(sender As Object)

        ''' <summary>
        ''' The connection in use: the first running interface other than loopback, one with a
        ''' gateway first; Nothing when there is none.
        ''' </summary>
        Public Shared Function GetInternetConnectionProfile() As ConnectionProfile
            Dim running = NetworkInterface.GetAllNetworkInterfaces().Where(
                Function(n) n.OperationalStatus = OperationalStatus.Up AndAlso n.NetworkInterfaceType <> NetworkInterfaceType.Loopback)
            Dim chosen = running.OrderByDescending(Function(n) ConnectionProfile.HasGateway(n)).FirstOrDefault()
            Return If(chosen Is Nothing, Nothing, New ConnectionProfile(chosen))
        End Function

    End Class

    ''' <summary>
    ''' One network connection.
    ''' </summary>
    Public Class ConnectionProfile

        Private ReadOnly m_Interface As NetworkInterface
        Private ReadOnly m_Level As NetworkConnectivityLevel?
        Private ReadOnly m_Cost As ConnectionCost

        Friend Sub New(networkInterface As NetworkInterface)
            m_Interface = networkInterface
        End Sub

        ''' <summary>
        ''' A connection of the given level and cost (metered when Fixed or Variable), as Windows
        ''' can report it; used by the tests.
        ''' </summary>
        Public Sub New(level As NetworkConnectivityLevel, costType As NetworkCostType)
            m_Level = level
            m_Cost = New ConnectionCost(costType, False, False)
        End Sub

        ''' <summary>
        ''' InternetAccess when the connection has a gateway, LocalAccess when it only has an
        ''' address, else None. A captive portal can't be told here, so ConstrainedInternetAccess
        ''' is never given.
        ''' </summary>
        Public Function GetNetworkConnectivityLevel() As NetworkConnectivityLevel
            If m_Level.HasValue Then Return m_Level.Value
            If HasGateway(m_Interface) Then Return NetworkConnectivityLevel.InternetAccess
            If m_Interface.GetIPProperties().UnicastAddresses.Count > 0 Then Return NetworkConnectivityLevel.LocalAccess
            Return NetworkConnectivityLevel.None
        End Function

        ''' <summary>
        ''' Not metered, never roaming nor over a data limit: this system keeps no such flags.
        ''' </summary>
        Public Function GetConnectionCost() As ConnectionCost
            Return If(m_Cost, New ConnectionCost(NetworkCostType.Unrestricted, False, False))
        End Function

        Friend Shared Function HasGateway(networkInterface As NetworkInterface) As Boolean
            Return networkInterface.GetIPProperties().GatewayAddresses.Any(
                Function(g) g.Address IsNot Nothing AndAlso Not g.Address.Equals(Net.IPAddress.Any) AndAlso Not g.Address.Equals(Net.IPAddress.IPv6Any))
        End Function

    End Class

    ''' <summary>
    ''' What a connection costs.
    ''' </summary>
    Public Class ConnectionCost

        Friend Sub New(networkCostType As NetworkCostType, roaming As Boolean, overDataLimit As Boolean)
            Me.NetworkCostType = networkCostType
            Me.Roaming = roaming
            Me.OverDataLimit = overDataLimit
        End Sub

        Public ReadOnly Property NetworkCostType As NetworkCostType
        Public ReadOnly Property Roaming As Boolean
        Public ReadOnly Property OverDataLimit As Boolean

    End Class

End Namespace
