' Wraps a connected Socket, records the peer's address once at construction, and offers send and
' receive for ASCII strings and raw bytes. Each receive reads only the amount that Available
' reports at the moment of the call.
Option Strict On
Imports System.Net
Imports System.Net.Sockets

Namespace TcpSock
Public Class TcpSock
    Private m_sync As New Object
    Private tcpByte As Integer = 0
    ''' <summary>
    ''' An upper bound of 1024 gives a 1025-byte buffer.
    ''' </summary>
    Private tcpRecv(1024) As Byte
    Public tcpClientIP As IPAddress
    Private ipend As IPEndPoint = Nothing
    Public tcpSock As Socket
    Public Sub New(ByVal newsocket As Socket)
        tcpSock = newsocket
        ipend = CType(tcpSock.RemoteEndPoint, IPEndPoint)
        tcpClientIP = ipend.Address
    End Sub

    Public Function Recv(ByRef tcpRead As String) As Integer
        tcpByte = tcpSock.Available
        ' For example, with 3000 bytes pending, this call reads 1025 and leaves the rest queued.
        If tcpByte > tcpRecv.Length Then : tcpByte = tcpRecv.Length : End If
        Try
            tcpByte = tcpSock.Receive(tcpRecv, 0, tcpByte, SocketFlags.None)
        Catch
            ' On failure, tcpRead keeps whatever value it held before the call.
            Return 0
        End Try
        tcpRead = System.Text.Encoding.ASCII.GetString(tcpRecv, 0, tcpByte)

        Return tcpRead.Length
    End Function

    Public Function RecvBytes(ByRef RBytes As Byte()) As Integer
        tcpByte = tcpSock.Available
        ' With nothing pending, this creates an empty array, so the method returns 0.
        ReDim RBytes(tcpByte - 1)
        Try
            tcpSock.Receive(RBytes, 0, tcpByte, SocketFlags.None)
        Catch
            Return 0
        End Try
        ' Returns the requested length, not the count that Receive reports.
        Return RBytes.Length
    End Function

    Public Function Send(ByVal tcpWrite As String) As Integer
        Return tcpSock.Send(System.Text.Encoding.ASCII.GetBytes(tcpWrite))
    End Function

    Public Function SendBytes(ByVal sbytes As Byte()) As Integer
        Return tcpSock.Send(sbytes)
    End Function

End Class
End Namespace
