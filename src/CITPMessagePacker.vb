' Declares packed record layouts for CITP messages: a base header, MSEX and PINF layers that each
' embed it as their first field, and message bodies that embed one of those layers. Each record
' puts its fixed-size fields first, with variable-length names and lists held as strings and
' arrays after them.
Imports System.Runtime.InteropServices
Module CITPMessagePacker

    ''' <summary>
    ''' Pack:=1 lays the fields out in declaration order with no padding, so this header takes
    ''' 4+1+1+2+2+4+2+2+4 = 22 bytes.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure CITP_Header
        Public Cookie As UInt32
        Public VersionMajor As Byte
        Public VersionMinor As Byte
        Public RequestIndex As Int16
        Public InResponseTo As Int16
        Public MessageSize As UInt32
        Public MessagePartCount As UInt16
        Public MessagePart As UInt16
        Public ContentType As UInt32
    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure CITP_MSEX_Header
        ''' <summary>
        ''' The embedded 22-byte base header comes first, so this layer's version bytes start at
        ''' offset 22 and its fixed part ends at 28.
        ''' </summary>
        Public CITPHeader As CITP_Header
        Public VersionMajor As Byte
        Public VersionMinor As Byte
        Public ContentType As UInt32
    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure CITP_CInf
        Public CITPMSEXHEADER As CITP_MSEX_Header
        ''' <summary>
        ''' Intended as the entry count of SupportedMSEXVersions, but nothing here keeps the two in
        ''' step.
        ''' </summary>
        Public SupportedMSEXVersionCount As Byte
        Public SupportedMSEXVersions As UInt16()

        Public FutureMessageData As Byte
    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure CITP_PINF_Header
        Public CITPHeader As CITP_Header
        Public ContentType As UInt32

        ' 'PINF' will be expected here.
    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure CITP_PNam
        Public CITPPINFHeader As CITP_PINF_Header
        Public Name As String
        ' Special: Null-terminated string
    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure CITP_PLoc
        Public CITPPINFHeader As CITP_PINF_Header
        Public Type As String
        Public Name As String
        Public State As String
        ' Special: Null-terminated strings
    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure CITP_MSEX_1_0_SInf
        Public CITPMSEXHEADER As CITP_MSEX_Header
        Public ProductName As String
        Public ProductVersionMajor As Byte
        Public ProductVersionMinor As Byte
        Public LayerCount As Byte

        Public DMXSource As String()
    End Structure
End Module
