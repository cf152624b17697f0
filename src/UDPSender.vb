' Holds prebuilt CITP message byte arrays and one UDP client that sends datagrams to a multicast
' group. UDP_INIT must run first. It patches the port and instance number into the PINF array,
' rebuilds the client, binds it to the chosen adapter, joins the group and sends PINF once.
' UDPSendPinf and UDPSendThumbnailStreamFrame then reuse that connected client. Before UDP_INIT
' has run they hit a Nothing client, and the swallowed error means nothing is sent.
Imports System.Net.Sockets
Imports System.Net
Imports System.Runtime.InteropServices

Module UDPSender

    ''' <summary>
    ''' Module-level and mutable: UDP_INIT overwrites offsets 24–25 and 38–40 in place, so every
    ''' later send, including UDPSendPinf, carries the last values written.
    ''' </summary>
    Public CITP_Bytes_Pinf_Message As Byte() = {&H43, &H49, &H54, &H50, &H1, &H0, &H0, &H0, &H44, &H0, _
                                                   &H0, &H0, &H1, &H0, &H1, &H0, _
                                                   &H50, &H49, &H4E, &H46, _
                                                   &H50, &H4C, &H6F, &H63, &H8, &H1B, &H4D, &H65, &H64, &H69, &H61, &H53, &H65, &H72, &H76, &H65, &H72, &H0, &H30, &H30, &H30, &H20, &H43, &H4F, &H4F, &H4C, &H55, &H58, &H20, &H50, &H61, &H6E, &H64, &H6F, &H72, &H61, &H73, &H20, &H42, &H6F, &H78, &H0, _
                                                   &H52, &H65, &H61, &H64, &H79, &H0}

    Public CITP_Bytes_PNam_Message As Byte() = {&H43, &H49, &H54, &H50, &H1, &H0, &H0, &H0, &H30, &H0, _
                                                   &H0, &H0, &H1, &H0, &H1, &H0, _
                                                   &H50, &H49, &H4E, &H46, _
                                                   &H50, &H4E, &H61, &H6D, &H30, &H30, &H30, &H20, &H43, &H4F, &H4F, &H4C, &H55, &H58, &H20, &H50, &H61, &H6E, &H64, &H6F, &H72, &H61, &H73, &H20, &H42, &H6F, &H78, &H0}

    Public CITP_Bytes_MSEX_SInf_Message As Byte() = {&H43, &H49, &H54, &H50, &H1, &H0, &H0, &H0, &H5A, &H0, _
                                                   &H0, &H0, &H1, &H0, &H1, &H0, _
                                                   &H4D, &H53, &H45, &H58, &H1, &H0, &H53, &H49, &H6E, &H66, &H30, &H0, &H30, &H0, &H30, &H0, &H20, &H0, &H43, &H0, &H4F, &H0, &H4F, &H0, &H4C, &H0, &H55, &H0, &H58, &H0, &H20, &H0, &H50, &H0, &H61, &H0, &H6E, &H0, &H64, &H0, &H6F, &H0, &H72, &H0, &H61, &H0, &H73, &H0, &H20, &H0, &H42, &H0, &H6F, &H0, &H78, &H0, &H0, &H0, &H1, &H0, &H1, &H41, &H72, &H74, &H4E, &H65, &H74, &H2F, &H30, &H2F, &H30, &H2F, &H31, &H0}

    Public CITP_Bytes_MSEX_ELin_Message As Byte() = {&H43, &H49, &H54, &H50, &H1, &H0, &H0, &H0, &H1C, &H0, _
                                                   &H0, &H0, &H1, &H0, &H1, &H0, _
                                                   &H4D, &H53, &H45, &H58, &H1, &H0, &H45, &H4C, &H49, &H6E, &H1, &H0}

    Public CITP_Bytes_MSEX_VSrc_Message As Byte() = {&H43, &H49, &H54, &H50, &H1, &H0, &H0, &H0, &H48, &H0, _
                                                   &H0, &H0, &H1, &H0, &H1, &H0, _
                                                   &H4D, &H53, &H45, &H58, &H1, &H0, &H56, &H53, &H72, &H63, &H1, &H0, &H0, &H0, &H30, &H0, &H30, &H0, &H30, &H0, &H20, &H0, &H50, &H0, &H61, &H0, &H6E, &H0, &H64, &H0, &H6F, &H0, &H72, &H0, &H61, &H0, &H73, &H0, &H20, &H0, &H42, &H0, &H6F, &H0, &H78, &H0, &H0, &H0, &HFF, &HFF, &H1, &H0, &H90, &H0, &H90, &H0}

    ''' <summary>
    ''' Created by UDP_INIT and shared by every send method; it stays Nothing until UDP_INIT reaches
    ''' the constructor.
    ''' </summary>
    Private m_UDPClient As UdpClient
    Private m_MulticastIP As IPAddress
    Private m_MulticastPort As Integer

    '========================================================================================'
    '= UDP Initialize = 
    '========================================================================================'
    Public Sub UDP_INIT(ByVal iAdapter As String)

        Dim Port As Int32 = Main.TCPPort

        ' Splits the port into two bytes. For example, 4810 gives Floor(4810/256) = 18 and 4810 −
        ' 18·256 = 202. The low byte goes to offset 24 and the high byte to offset 25. Any port up
        ' to 65535 fits CByte.
        Dim CitP_PORT_HighByte As Integer = Math.Floor(Port / 256)
        Dim CitP_PORT_LowByte As Integer = Port - CitP_PORT_HighByte * 256

        CITP_Bytes_Pinf_Message(25) = CByte(CitP_PORT_HighByte)
        CITP_Bytes_Pinf_Message(24) = CByte(CitP_PORT_LowByte)

        ' The instance number is AppCount − 1, written as ASCII digit codes ending at offset 40.
        ' For example, 7 sets offset 40, 42 sets 39–40 and 305 sets 38–40. Positions left of the
        ' number keep earlier contents, 1000 or more changes nothing, and a negative value puts
        ' its minus sign at 40.
        Dim instanceIndex As Integer = Main.AppCount - 1
        If instanceIndex < 10 Then CITP_Bytes_Pinf_Message(40) = System.Convert.ToByte(CChar(instanceIndex.ToString.Substring(0, 1)))
        If instanceIndex < 100 And instanceIndex > 9 Then
            CITP_Bytes_Pinf_Message(39) = System.Convert.ToByte(CChar(instanceIndex.ToString.Substring(0, 1)))
            CITP_Bytes_Pinf_Message(40) = System.Convert.ToByte(CChar(instanceIndex.ToString.Substring(1, 1)))
        End If
        If instanceIndex < 1000 And instanceIndex > 99 Then
            CITP_Bytes_Pinf_Message(38) = System.Convert.ToByte(CChar(instanceIndex.ToString.Substring(0, 1)))
            CITP_Bytes_Pinf_Message(39) = System.Convert.ToByte(CChar(instanceIndex.ToString.Substring(1, 1)))
            CITP_Bytes_Pinf_Message(40) = System.Convert.ToByte(CChar(instanceIndex.ToString.Substring(2, 1)))
        End If

        Try
            m_MulticastIP = IPAddress.Parse("224.0.0.180")
            m_MulticastPort = 4809

            ' Closing any previous client first frees its socket before a repeated call binds a
            ' new one to port 4809.
            If Not m_UDPClient Is Nothing Then
                m_UDPClient.Close()
                m_UDPClient = Nothing
            End If
            m_UDPClient = New UdpClient()

            Dim ip As IPEndPoint
            Dim AdapterIP As IPAddress
            Dim sAdapterIP As String
            sAdapterIP = ""
            AdapterIP = Nothing
            ' AdapterIP starts as Nothing. If GetAdapterIp leaves it so, the IPEndPoint
            ' constructor throws, and the empty catch ends initialization with no message sent.
            NetworkInfo.GetAdapterIp(iAdapter, sAdapterIP, AdapterIP)

            ip = New IPEndPoint(AdapterIP, m_MulticastPort)
            If m_MulticastIP.ToString() <> "127.0.0.1" Then
                m_UDPClient.Client.Bind(ip)
            End If

            ' Connect sets the group and port as the default destination, which is why every Send
            ' here passes only bytes and a length.
            m_UDPClient.JoinMulticastGroup(m_MulticastIP)
            m_UDPClient.Connect(m_MulticastIP.ToString(), m_MulticastPort)
            m_UDPClient.Send(CITP_Bytes_Pinf_Message, CITP_Bytes_Pinf_Message.Length)

        Catch ex As Exception

        End Try
    End Sub

    ''========================================================================================'
    ''= UDP Sender = 
    ''========================================================================================'

    Public Sub UDPSendPinf()
        Try
            ' Resends the array as last patched by UDP_INIT; any failure, including a Nothing
            ' client, is discarded.
            m_UDPClient.Send(CITP_Bytes_Pinf_Message, CITP_Bytes_Pinf_Message.Length)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub UDPSendThumbnailStreamFrame(ByVal bytes As Byte())
        Try
            ' Sends the caller's bytes as one datagram to the connected group. A Nothing array, a
            ' Nothing client or a send error is swallowed.
            m_UDPClient.Send(bytes, bytes.Length)
        Catch ex As Exception
        End Try
    End Sub
End Module
