' Stand-in for WMI (System.Management), a Windows service that this machine lacks. It is built
' into the program in place of the framework's System.Management and answers the one class that
' GetIPlist asks for, Win32_NetworkAdapterConfiguration, from this machine's real adapters.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace Global.System.Management

    Public Class ManagementClass
        Private m_path As String

        Public Sub New(ByVal path As String)
            m_path = path
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            If m_path <> "Win32_NetworkAdapterConfiguration" Then
                Throw New NotSupportedException("WMI class " & m_path & " is not answered here.")
            End If
            Dim rows As New ManagementObjectCollection
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                rows.Add(New ManagementObject(nic))
            Next
            Return rows
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    ''' <summary>
    ''' One adapter's row. IPAddress and IPSubnet list the IPv4 addresses, and are Nothing when
    ''' there are none, as WMI gives them.
    ''' </summary>
    Public Class ManagementObject
        Private m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal nic As NetworkInterface)
            Dim mac() As Byte = nic.GetPhysicalAddress().GetAddressBytes()
            If mac.Length > 0 Then
                m_values("MacAddress") = String.Join(":", Array.ConvertAll(mac, Function(b) b.ToString("X2")))
            End If
            m_values("IPEnabled") = nic.Supports(NetworkInterfaceComponent.IPv4)
            m_values("Caption") = nic.Description
            Dim addresses As New List(Of String)
            Dim masks As New List(Of String)
            If nic.Supports(NetworkInterfaceComponent.IPv4) Then
                m_values("DHCPEnabled") = nic.GetIPProperties().GetIPv4Properties().IsDhcpEnabled
                For Each unicast As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                    If unicast.Address.AddressFamily = AddressFamily.InterNetwork Then
                        addresses.Add(unicast.Address.ToString())
                        masks.Add(unicast.IPv4Mask.ToString())
                    End If
                Next
            End If
            If addresses.Count > 0 Then
                m_values("IPAddress") = addresses.ToArray()
                m_values("IPSubnet") = masks.ToArray()
            End If
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Dim value As Object = Nothing
                m_values.TryGetValue(propertyName, value)
                Return value
            End Get
        End Property
    End Class

End Namespace
