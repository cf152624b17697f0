' Builds a table of the machine's IPv4-capable network adapters and answers lookups against it.
' GetIPlist must run first. It lists non-tunnel, non-loopback interfaces keyed by MAC, and for
' IP-enabled ones fills in caption, DHCP flag, first address and subnet from WMI. It then indexes
' the adapters again by IPv4 and by name, adds a synthetic loopback entry and collects the host's
' resolved IPv4 addresses. The lookup methods only read these shared module-level collections, and
' fall back to IPList(0) when an adapter name is empty or unknown.
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Management


Module NetworkInfo

    Public IPList As New ArrayList()
    Public IPAdapterList As New ArrayList()
    ''' <summary>
    ''' These three collections hold the same NetworkAdapter objects under different keys: the MAC
    ''' without separators, the IPv4 text and the name. Collection keys compare without regard to
    ''' case.
    ''' </summary>
    Public IPAdapterMacList As New Collection()
    Public IPAdapterIPv4List As New Collection()
    Public IPAdapterNameList As New Collection()

    ''' <summary>
    ''' Adapters whose IPv4 stays empty, because they are not IP-enabled or have no WMI match,
    ''' remain in the MAC and name indexes but never enter the IPv4 index.
    ''' </summary>
    Public Sub GetIPlist()

        Dim strMacAddress As String

        Try
            Dim nics As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

            IPList.Clear()
            IPAdapterList.Clear()
            IPAdapterMacList.Clear()
            IPAdapterIPv4List.Clear()
            IPAdapterNameList.Clear()

            For Each nic As NetworkInterface In nics

                Try
                    If nic.NetworkInterfaceType <> NetworkInterfaceType.Tunnel And nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso nic.Supports(NetworkInterfaceComponent.IPv4) Then

                        Dim item As New NetworkAdapter

                        item.Name = nic.Name
                        item.Description = nic.Description
                        item.MacAddress = nic.GetPhysicalAddress().ToString()

                        ' check for the existence of a v4-Stack index
                        Dim Prop = nic.GetIPProperties.GetIPv4Properties()
                        If Prop Is Nothing Then
                            item.Pindex = -1
                        Else
                            ' HostToNetworkOrder reverses the bytes on little-endian hosts, so an
                            ' interface index of 3 is stored as 50331648 (0x03000000). Lookups
                            ' hand back this stored value unchanged.
                            item.Pindex = System.Net.IPAddress.HostToNetworkOrder(Prop.Index)
                        End If

                        ' A second adapter with the same MAC makes Add throw on the duplicate key,
                        ' and the inner Catch drops that adapter.
                        IPAdapterMacList.Add(item, item.MacAddress)

                    End If
                Catch ex As Exception
                End Try

            Next nic

        Catch ex As Exception
            ' When the interface list cannot be read, the method ends here and skips WMI, loopback
            ' and IPList, so IPList keeps its earlier contents, possibly none.
            Return
        End Try

        '-------------------------------------------
        ' Get network info by Windows Management Instructions (WMI)
        '-------------------------------------------

        Dim mc As New Management.ManagementClass("Win32_NetworkAdapterConfiguration")
        ' The WMI query has no Try around it, so its failures propagate to the caller.
        Dim moc As Management.ManagementObjectCollection = mc.GetInstances()

        For Each mo As Management.ManagementObject In moc

            strMacAddress = CStr(mo("MacAddress"))

            If (strMacAddress IsNot Nothing) Then
                ' remove colons from the mac address. caps don't seem to matter
                Dim macparts() As String = Split(strMacAddress, ":")
                Dim macaddrstr As New StringBuilder
                For i = 0 To macparts.Length - 1
                    macaddrstr.Append(macparts(i))
                Next
                strMacAddress = macaddrstr.ToString()

                ' PhysicalAddress.ToString gives hex digits without separators, so the WMI text
                ' 00:1A:2B:3C:4D:5E becomes 001A2B3C4D5E and can hit a first-pass key. WMI entries
                ' without a matching interface are ignored.
                If IPAdapterMacList.Contains(strMacAddress) Then
                    Dim ipEnabled As Boolean = CBool(mo("IPEnabled"))
                    If Not ipEnabled Then
                        ' skip (potentially) disabled adapters
                        Continue For
                    End If

                    CType(IPAdapterMacList.Item(strMacAddress), NetworkAdapter).Caption = CStr(mo("Caption"))
                    CType(IPAdapterMacList.Item(strMacAddress), NetworkAdapter).DHCPEnabled = CBool(mo("DHCPEnabled"))

                    Dim arrIP As String() = CType(mo("IPAddress"), String())

                    If (arrIP) IsNot Nothing Then
                        ' Only the first entry of the IPAddress and IPSubnet arrays is kept.
                        CType(IPAdapterMacList.Item(strMacAddress), NetworkAdapter).IPv4 = arrIP(0)
                    End If

                    Dim arrSub As String() = CType(mo("IPSubnet"), String())

                    If (arrSub) IsNot Nothing Then
                        CType(IPAdapterMacList.Item(strMacAddress), NetworkAdapter).SubnetMask = arrSub(0)
                    End If
                End If
            End If
        Next mo

        ' Consolidate by name and IPv4 address.
        For Each netadapt As NetworkAdapter In IPAdapterMacList

            ' When adapters share an IPv4 address or a name, the first in MAC-collection order
            ' wins that key.
            If netadapt.IPv4 <> "" AndAlso Not IPAdapterIPv4List.Contains(netadapt.IPv4) Then
                IPAdapterIPv4List.Add(netadapt, netadapt.IPv4)
            End If
            If netadapt.Name <> "" Then
                If Not IPAdapterNameList.Contains(netadapt.Name) Then
                    IPAdapterNameList.Add(netadapt, netadapt.Name)
                End If
                If Not IPAdapterList.Contains(netadapt.Name) Then
                    IPAdapterList.Add(netadapt.Name)
                End If
            End If

        Next

        ' Add a loopback adapter even if it doesn't appear (eg, Unix OSs).
        Dim loopbackadapt As New NetworkAdapter()
        loopbackadapt.Name = "Loopback Adapter"
        loopbackadapt.IPv4 = "127.0.0.1"
        If Not IPAdapterIPv4List.Contains("127.0.0.1") Then
            IPAdapterIPv4List.Add(loopbackadapt, "127.0.0.1")
        End If
        If Not IPAdapterNameList.Contains("Loopback Adapter") Then
            IPAdapterNameList.Add(loopbackadapt, "Loopback Adapter")
        End If
        If Not IPAdapterList.Contains("Loopback Adapter") Then
            IPAdapterList.Add("Loopback Adapter")
        End If

        'Add all ipv4 addresses locally

        Try
            Console.WriteLine(System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList.Length)

            ' Each use calls GetHostEntry again. Non-IPv6 addresses are appended in resolver
            ' order, so the first IPv4 returned becomes IPList(0). Any resolver error ends the
            ' loop silently.
            For I As Integer = 0 To System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList.Length - 1

                If Not System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList(I).AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then

                    IPList.Add(System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList(I).ToString)
                    Console.WriteLine(System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList(I).ToString())

                End If


            Next

        Catch ex As Exception
        End Try
        ' Appended last, also when name resolution throws, so it is IPList(0) only when nothing
        ' else was found, and IPList is never empty.
        If Not IPList.Contains("127.0.0.1") Then IPList.Add("127.0.0.1")


    End Sub

    Public Function GetDefaultAdapter() As String

        Try
            Dim defaultIp = CStr(IPList.Item(0))
            For Each adapter As NetworkAdapter In IPAdapterNameList
                If adapter.IPv4 = defaultIp Then
                    Return (adapter.Name)
                End If
            Next
        Catch ex As Exception
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' An empty or unknown name falls back to IPList(0). NicIP is always overwritten, but if its
    ''' text does not parse, the exception is swallowed and NicAdr keeps the caller's value.
    ''' </summary>
    Public Sub GetAdapterIp(ByVal NicAdapterName As String, ByRef NicIP As String, ByRef NicAdr As System.Net.IPAddress)

        If NicAdapterName <> "" Then
            If IPAdapterNameList.Contains(NicAdapterName) Then
                NicIP = CType(IPAdapterNameList(NicAdapterName), NetworkAdapter).IPv4
                Try
                    NicAdr = System.Net.IPAddress.Parse(NicIP)
                Catch ex As Exception

                End Try

            Else
                NicIP = CStr(IPList.Item(0))
                Try
                    NicAdr = System.Net.IPAddress.Parse(NicIP)
                Catch ex As Exception

                End Try
            End If

        Else

            NicIP = CStr(IPList.Item(0))
            Try
                NicAdr = System.Net.IPAddress.Parse(NicIP)
            Catch ex As Exception

            End Try

        End If

    End Sub
    ''' <summary>
    ''' The same lookup as GetAdapterIp that also returns Pindex. For an unknown name, Pindex is
    ''' left as the caller passed it.
    ''' </summary>
    Public Sub GetAdapterIpEXT(ByVal NicAdapterName As String, ByRef NicIP As String, ByRef NicAdr As System.Net.IPAddress, ByRef Pindex As Integer)

        If NicAdapterName <> "" Then
            If IPAdapterNameList.Contains(NicAdapterName) Then
                NicIP = CType(IPAdapterNameList(NicAdapterName), NetworkAdapter).IPv4
                Pindex = CType(IPAdapterNameList(NicAdapterName), NetworkAdapter).Pindex

                Try
                    NicAdr = System.Net.IPAddress.Parse(NicIP)
                Catch ex As Exception

                End Try

            Else
                NicIP = CStr(IPList.Item(0))
                Try
                    NicAdr = System.Net.IPAddress.Parse(NicIP)
                Catch ex As Exception

                End Try
            End If

        Else

            NicIP = CStr(IPList.Item(0))
            Try
                ' The adapter that holds NicIP. Where none does, this throws and Pindex becomes -1.
                Pindex = CType(IPAdapterIPv4List(NicIP), NetworkAdapter).Pindex
            Catch ex As Exception
                Pindex = -1
            End Try

            Try
                NicAdr = System.Net.IPAddress.Parse(NicIP)
            Catch ex As Exception

            End Try

        End If

    End Sub

End Module

Public Class NetworkAdapter
    Public Name As String = ""                              ' Network Card Name
    Public Description As String = ""
    Public Caption As String = ""                           ' The short description of the object—a one-line string
    Public MacAddress As String = ""                        ' Media Access Control (MAC) address of the current network adapter
    Public IPv4 As String = ""                              ' ipv4 address ip4
    Public SubnetMask As String = ""                        ' ipv4 address subnet mask
    Public DHCPEnabled As Boolean = False                   ' DHCP On or Off
    ''' <summary>
    ''' Holds the index after HostToNetworkOrder, -1 when the interface has no IPv4 properties, and
    ''' stays 0 for the synthetic loopback entry.
    ''' </summary>
    Public Pindex As Integer = 0                            ' IPv4 property index for current adapter
End Class
