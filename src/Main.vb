' Captures a rectangle of the desktop on a worker thread, optionally flips it, scales it, and
' packs each frame as a CITP MSEX StFr message, either raw 144x144 RGB8 or JPEG, which goes out
' over UDP while streaming is on. The form's handlers write capture settings into shared fields
' under m_sync, and senderImages copies them at the start of each frame, so a change takes effect
' on the next capture. A single-client TCP server passes incoming bytes to CheckData, which finds
' CITP headers. An RqSt, GELI or GVSr request switches SendStream on and arms TimerOUT, whose tick
' switches it off again. Form1_Load finishes the settings, the region, the TCP server and UDP
' before isloaded is set and the capture thread starts; until then the change handlers skip their
' work.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.IO
Imports Wbo
Imports AxWBOCXLib
Imports BitmapProcessing
Imports PBDesktopStreamer.UDPSender
Imports PBDesktopStreamer.NetworkInfo
Imports System.Threading
Imports PBDesktopStreamer.TcpSock
Imports PBDesktopStreamer.Encryption

Public Class Main

    ''' <summary>
    ''' User settings. Handlers call RW_Settings.WriteConfig after changing them, and
    ''' SetResizeRegion turns the window values into the capture region.
    ''' </summary>
    Public pWindowX As Integer
    Public pWindowY As Integer
    Public pWindowWidth As Integer
    Public pWindowHeight As Integer
    Public pFPS As Integer
    Public pisRGB As Boolean
    Public pFlipX As Boolean
    Public pFlipY As Boolean

    Private LocalIp As System.Net.IPAddress
    Private LocalIpString As String
    ''' <summary>
    ''' The m_ fields are written from the UI thread under m_sync and copied into their t_
    ''' counterparts by senderImages at the start of each frame, so the rest of the frame works on a
    ''' stable snapshot.
    ''' </summary>
    Private t_VID As Short
    Private m_VID As Short
    ''' <summary>
    ''' Starts at 1, and Form1_Load adds one for each running process whose name contains
    ''' PB_Desktop_Streamer. AppCount - 1 is the instance index used for the TCP port offset, the
    ''' window title and the digits of the VSrc source name.
    ''' </summary>
    Public AppCount As Integer = 1
    ''' <summary>
    ''' Stays False until the end of Form1_Load, so handlers raised while Load fills in the controls
    ''' neither write the config nor touch shared capture state.
    ''' </summary>
    Dim isloaded As Boolean = False
    Public Dskin As New AxWbocx
    Public isXP As Boolean = False
    Public isWin7 As Boolean = False


    ''' <summary>
    ''' 62247 bytes: a 38-byte StFr header, 144 x 144 x 3 = 62208 pixel bytes and one trailing byte.
    ''' senderImages resizes it for JPEG frames and back to this size for raw ones, and the whole
    ''' Length goes into the header's size field.
    ''' </summary>
    Dim Sendbytes(62246) As Byte
    Dim bitimage As Bitmap
    Dim memstream As New IO.MemoryStream
    ''' <summary>
    ''' Payload size written into header bytes 36-37. Because it is a UInt16, JPEG frames longer
    ''' than 65535 bytes are not sent.
    ''' </summary>
    Dim imgBuffersize As UInt16
    Dim imgindex As Integer = 0
    Private m_RGB As Boolean                ' Sync Values
    Private t_RGB As Boolean
    Public pFormat As Integer = 0
    Private t_Format As Integer
    Private t_flipX As Boolean
    Private t_flipY As Boolean


    ''' <summary>
    ''' Looked up once through GetEncoder. Together with the quality parameter of 50, it is used for
    ''' the JPEG path in senderImages.
    ''' </summary>
    Dim jpgEncoder As ImageCodecInfo = GetEncoder(ImageFormat.Jpeg)
    Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
    Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)
    Dim myEncoderParameter As New System.Drawing.Imaging.EncoderParameter(myEncoder, 50)

    ' Locks and Timers
    Private m_lastCollect As DateTime = Now
    ''' <summary>
    ''' One lock shared by the UI thread, the timers and the capture thread. The capture thread
    ''' holds it for the whole screen grab and scaling, so UI handlers wait while a frame is taken.
    ''' </summary>
    Private m_sync As New Object
    ''' <summary>
    ''' Set by Main_FormClosing. The capture loop tests it once per captured frame and then ends.
    ''' </summary>
    Private m_StopApp As Boolean = False
    ''' <summary>
    ''' Scaled output of the last frame. senderImages replaces it on every frame and tRefresh_Tick
    ''' copies it for the preview, both under m_sync. It starts at 144x144 so the preview has an
    ''' image before the first frame.
    ''' </summary>
    Private TargetBit As New Bitmap(144, 144)

    ' Resize Params
    Private t_x As Integer
    ''' <summary>
    ''' Capture region and output size. SetResizeRegion and the resize checkbox write them under
    ''' m_sync, and the capture thread reads them only while it holds the lock.
    ''' </summary>
    Private t_y As Integer
    Private t_width As Integer
    Private t_height As Integer
    Private t_ScaleWidth As Integer
    Private t_ScaleHeight As Integer
    ''' <summary>
    ''' Milliseconds between frames, computed as 1000 / FPS; for example, 25 fps gives 40.
    ''' </summary>
    Private t_Interval As Double  'in ms
    Private tview As TextViewer

    Public pResize As Boolean = False
    Private pbit As Bitmap
    ''' <summary>
    ''' Either 10 or 11, selecting MSEX version 1.0 or 1.1 in bytes 20-21 of the StFr header.
    ''' </summary>
    Private m_CITPVersion = 10              ' Sync Values
    Private t_CITPVersion = 10
    ''' <summary>
    ''' When set, every frame is sent whether or not a request has switched SendStream on.
    ''' </summary>
    Private m_ForceStream As Boolean = False
    Private t_ForceStream As Boolean = False

    'Tcp
    Public TCPServer As TcpSock.TCPServer
    Public TCPPort As Integer = 6931        ' Setupport for CITP
    ''' <summary>
    ''' Set by TCP requests and cleared by TimerOUT_Tick. The capture thread reads it under m_sync
    ''' once per frame.
    ''' </summary>
    Public SendStream As Boolean            ' Controlls the streamers on/off state
    Dim data As New ArrayList
    Dim packet As New ArrayList
    Dim lastPacketDate As DateTime = Now
    Dim Receivedindex As Integer = 1
    ''' <summary>
    ''' State of the TCP byte parser in CheckData: whether a header has been found, how many bytes
    ''' of the current packet have arrived, and the size read from the header.
    ''' </summary>
    Dim CITPHeaderReceived As Boolean = False
    Dim PacketCounter As Integer = 0
    Dim PacketSize As Integer

    ''' <summary>
    ''' Saves the settings and stops the TCP server before flagging the capture thread. Because
    ''' senderImages checks m_StopApp only after its next capture, the thread ends within about one
    ''' frame period.
    ''' </summary>
    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Me.Hide()
        RW_Settings.WriteConfig()
        TCPServer.StopSingleClientServerMode()
        SyncLock m_sync
            m_StopApp = True
        End SyncLock
    End Sub
    ''' <summary>
    ''' Reads and writes m_VID under m_sync; senderImages copies m_VID into t_VID at the start of
    ''' each frame.
    ''' </summary>
    Private Property VID() As Short
        Get
            SyncLock m_sync
                VID = m_VID
            End SyncLock
            Return VID
        End Get
        Set(ByVal Value As Short)
            SyncLock m_sync
                m_VID = Value
            End SyncLock
        End Set
    End Property
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '----- Skin Object -----

        Dim fi As System.Reflection.FieldInfo
        fi = GetType(AxHost).GetField("licenseKey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        ' The key is set before Controls.Add, which creates the control. Where AxHost has no such
        ' field (Mono), there is nothing to set.
        If fi IsNot Nothing Then fi.SetValue(Dskin, "<WBOCX_LICENSE_KEY>")
        Dskin.Name = "Dskin"
        Me.Controls.Add(Dskin)
        'Location of Apps Help files
        Dskin.SetWbHelp2Loc(Application.StartupPath & "\Data\Skin")
        Dskin.SetRootPathStr(Application.StartupPath & "\Data\Skin")
        Dskin.LoadUIS("PB_Dark_Skin\\PB_Dark_Skin.uis")
        ' The OS is detected by a substring of the full OS name. On XP, the skin also emulates
        ' UxTheme.
        If My.Computer.Info.OSFullName.ToString.Contains("Windows XP") Then
            Dskin.UxThemeEmulation(True)
            isXP = True
        End If
        If My.Computer.Info.OSFullName.ToString.Contains("Windows 7") Then
            isWin7 = True
        End If
        Dskin.ForceSystemColours(True)
        Dskin.SetVersionExpected(107)
        Dskin.InitWB()
        Dskin.DoWindow(Me.Handle)

        GetIPlist() '*** move to runtime

        SplashScreen.BackgroundImage = My.Resources.desktopStreamer
        SplashScreen.Show()
        ' Load blocks the UI thread for 1.5 s while the splash screen is shown.
        Thread.Sleep(1500)
        SplashScreen.Close()

        Try
            ' Picks the first address of this host that is not IPv6. Any exception, such as a
            ' failed DNS lookup, leaves the text "IP: No Connection".
            For ipa As Integer = 0 To Net.Dns.GetHostEntry(My.Computer.Name).AddressList.Length - 1
                If Net.Dns.GetHostEntry(My.Computer.Name).AddressList(ipa).AddressFamily <> Net.Sockets.AddressFamily.InterNetworkV6 Then
                    LocalIp = Net.Dns.GetHostEntry(My.Computer.Name).AddressList(ipa)
                    LocalIpString = "IP: " & LocalIp.ToString
                    Exit For
                End If
            Next
        Catch ex As Exception
            LocalIpString = "IP: No Connection"
        End Try
        'Detect number of Instances
        Try
            ' Counts every matching process, including this one if its name matches. With two
            ' matching processes, AppCount becomes 3. A failure while listing processes keeps
            ' whatever count was reached.
            Dim processlist As Process() = Process.GetProcesses
            For Each proc In processlist
                If proc.ProcessName.Contains("PB_Desktop_Streamer") Then
                    AppCount += 1
                End If
            Next
        Catch ex As Exception
        End Try


        ' Each instance listens on its own port. With AppCount 3, the port is 6933 and the title
        ' shows [2].
        TCPPort = TCPPort + (AppCount - 1)
        lblPort.Text = "Port:" & TCPPort
        Me.Text = "Pandoras Box CITP Desktop Streamer [" & AppCount - 1 & "]"
        cmbAdapter.Items.AddRange(IPAdapterList.ToArray)
        RW_Settings.ReadConfig()

        ' For an Integer, Nothing is 0, so this tests for a stored non-zero rate. 25 fps gives an
        ' interval of 40 ms, and a stored 0 falls back to 10 fps (100 ms).
        If pFPS <> Nothing Then
            numRefresh.Value = pFPS
            SyncLock m_sync
                t_Interval = 1000 / pFPS
            End SyncLock
        Else
            numRefresh.Value = 10
            pFPS = 10
            SyncLock m_sync
                t_Interval = 100
            End SyncLock
        End If

        ' Setting these texts raises their TextChanged handlers, which do nothing yet because
        ' isloaded is still False. SetResizeRegion parses the texts below.
        txtX.Text = CStr(pWindowX)
        txtY.Text = CStr(pWindowY)

        cbxRGB.Checked = pisRGB
        SyncLock m_sync
            m_RGB = pisRGB
            cbxFlipVert.Checked = pFlipY
            cbxFlipHor.Checked = pFlipX
            t_flipX = pFlipX
            t_flipY = pFlipY
        End SyncLock

        ' A stored width or height of 0 falls back to the primary screen's size.
        If pWindowWidth <> Nothing Then
            txtW.Text = CStr(pWindowWidth)
        Else
            txtW.Text = CStr(My.Computer.Screen.Bounds.Width)
        End If

        If pWindowHeight <> Nothing Then
            txtH.Text = CStr(pWindowHeight)
        Else
            txtH.Text = CStr(My.Computer.Screen.Bounds.Height)
        End If

        ' Format 0, raw RGB8, is fixed at 144x144, so the resize box is ticked. Setting
        ' SelectedIndex already runs cmbMode_SelectedIndexChanged, which is not gated by isloaded.
        If pFormat = 0 Then
            cmbMode.SelectedIndex = 0
            cbxResize.Checked = True
        End If

        If pFormat = 1 Then
            cmbMode.SelectedIndex = 1
            cbxResize.Checked = pResize
            If pResize Then
                t_ScaleWidth = 144
                t_ScaleWidth = 144
            Else
                t_ScaleWidth = pWindowWidth
                t_ScaleWidth = pWindowHeight
            End If
        End If


        ' Publishes the parsed region and output size into the shared t_ fields before the capture
        ' thread starts. The IP label then shows LocalIpString after GetAdapterIp has been called
        ' with the selected adapter.
        SetResizeRegion()

        GetAdapterIp(cmbAdapter.Text, LocalIpString, LocalIp)
        lblIp.Text = LocalIpString


        ' Incoming bytes reach NewTCPServerMessage, and status reports reset the parser through
        ' TCPServerStatus.
        TCPServer = New TcpSock.TCPServer(Me)
        AddHandler TCPServer.NewMessage, AddressOf NewTCPServerMessage
        AddHandler TCPServer.StatusInfo, AddressOf TCPServerStatus
        TCPServer.StartSingleClientServerMode(TCPPort, True)

        PictureBox1.BackgroundImageLayout = ImageLayout.Stretch
        TimerUDPUpdate.Start()
        imgBuffersize = 62208

        ' An empty adapter selection falls back to GetDefaultAdapter before UDP_INIT uses it.
        If cmbAdapter.Text = "" Then
            cmbAdapter.Text = GetDefaultAdapter()
        End If


        UDP_INIT(cmbAdapter.Text)

        ' Set before the capture thread starts. From here on, the handlers push changes to the
        ' thread and save the config.
        isloaded = True
        Dim imagesender As New Thread(AddressOf senderImages)
        imagesender.Start()

    End Sub

    Private Sub Main_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

    End Sub
    ''' <summary>
    ''' The PInf send runs under m_sync, so it is serialized against the capture block and every
    ''' handler that takes the lock.
    ''' </summary>
    Private Sub TimerUDPUpdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerUDPUpdate.Tick
        SyncLock m_sync
            UDPSendPinf()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Loops for the life of the form. A frame is taken once more than Delay ms have passed since
    ''' the last one; otherwise the thread sleeps 30 ms, so the real interval is Delay rounded up to
    ''' the next poll. Inside m_sync, it snapshots the shared settings, grabs the region, flips and
    ''' scales it into TargetBit, and wraps a copy in a FastBitmap. Outside the lock, it serializes
    ''' the pixels, fills the 38-byte StFr header and sends the frame over UDP when streaming is on.
    ''' </summary>
    Private Sub senderImages()
        Dim sw As DateTime = Now
        ' Delay starts at 100 ms and takes t_Interval from the first frame on.
        Dim sourceImage As Bitmap = Nothing, targetImage As FastBitmap, Delay As Double = 100

        While (1)
            If Now > sw.AddMilliseconds(Delay) Then 'Framerate Wait Timer.. 10 will set 10 fps
                sw = Now

                Dim SendStreamLocal As Boolean
                SyncLock m_sync
                    '------------------------------------ CAPTURE SCREEN HERE
                    SendStreamLocal = SendStream                        ' Locks myself and copies SendStream uses to know if a udp stream should be send
                    t_RGB = m_RGB
                    t_Format = pFormat
                    t_VID = m_VID
                    Delay = t_Interval
                    t_CITPVersion = m_CITPVersion
                    t_ForceStream = m_ForceStream

                    If sourceImage IsNot Nothing Then
                        sourceImage.Dispose()
                    End If
                    sourceImage = Nothing
                    If bitimage IsNot Nothing Then
                        bitimage.Dispose()
                    End If
                    bitimage = Nothing
                    Dim rt As System.Drawing.Rectangle
                    rt = Screen.PrimaryScreen.Bounds
                    rt.X = t_x
                    rt.Y = t_y
                    rt.Width = t_width
                    rt.Height = t_height
                    bitimage = New Bitmap(rt.Width, rt.Height, PixelFormat.Format32bppArgb)
                    Dim g As Graphics = Graphics.FromImage(bitimage)
                    ' Only the part of the region that lies on the desktop is copied, to its place
                    ' in the bitmap; the rest stays black.
                    Dim onDesktop As Rectangle = Rectangle.Intersect(rt, SystemInformation.VirtualScreen)
                    ' Example: a region at X 1800 with width 400, on a desktop 1920 wide, gives
                    ' onDesktop at X 1800 with width 120. It is copied to bitmap column 0, and
                    ' columns 120-399 stay black.
                    If Not onDesktop.IsEmpty Then
                        g.CopyFromScreen(onDesktop.X, onDesktop.Y, onDesktop.X - rt.X, onDesktop.Y - rt.Y, onDesktop.Size, CopyPixelOperation.SourceCopy)
                    End If
                    g.Dispose()
                    If TargetBit IsNot Nothing Then
                        TargetBit.Dispose()
                    End If
                    TargetBit = Nothing
                    ' TargetBit takes the output size: 144x144 with resize on, otherwise the
                    ' region size, in which case the DrawImage below copies 1:1.
                    TargetBit = New Bitmap(t_ScaleWidth, t_ScaleHeight)

                    If t_flipX Or t_flipY Then
                        ' Under Mono, RotateFlip leaves a bitmap that a Graphics has drawn on as it
                        ' was; its copy flips.
                        Dim drawn As Bitmap = bitimage
                        bitimage = CType(drawn.Clone(), Bitmap)
                        drawn.Dispose()
                    End If
                    ' Rotate180FlipX is the same as a vertical flip (RotateNoneFlipY). Both flips
                    ' are applied to the full-size capture before scaling.
                    If t_flipY Then
                        bitimage.RotateFlip(RotateFlipType.Rotate180FlipX)
                    End If
                    If t_flipX Then
                        bitimage.RotateFlip(RotateFlipType.RotateNoneFlipX)
                    End If
                    Dim g2 As Graphics = Graphics.FromImage(TargetBit)
                    g2.DrawImage(bitimage, 0, 0, TargetBit.Width, TargetBit.Height)
                    g2.Dispose()
                    If TargetBit IsNot Nothing Then
                        If sourceImage IsNot Nothing Then
                            sourceImage.Dispose()
                        End If
                        sourceImage = Nothing
                        ' sourceImage is a separate copy of TargetBit, so the serialization
                        ' outside the lock never touches the bitmap the preview timer copies.
                        sourceImage = New Bitmap(TargetBit)
                        targetImage = New FastBitmap(sourceImage)
                    Else : Continue While
                    End If


                    'set targetbit > msg thread is displaying targetbit
                    ' -------------------------------------   OUTPUT IMAGE
                    If m_StopApp = True Then
                        ' The loop is left from inside the SyncLock block, which releases the lock
                        ' on exit.
                        Exit While
                    End If

                End SyncLock

                '--------------------------------------- DONT USE SYNCLOCKED VALUES BEYOND THIS POINT -----------------------------------------------

                '--------------------------------------- Output Image ------------------------------------
                '--------------------------------------- Force Zeta Stream
                If t_ForceStream Then
                    ' Force stream overrides the request state for this frame only; SendStream
                    ' itself is unchanged.
                    SendStreamLocal = True
                End If
                If sourceImage Is Nothing Then Continue While

                '---------------buffer size ------------------------------------------
                Dim bytesout() As Byte = Nothing
                ' Encodes the scaled bitmap at quality 50 and sizes Sendbytes to 38 header bytes
                ' plus the JPEG plus one byte. For example, a 9000-byte JPEG gives a 9039-byte
                ' array with the payload at indexes 38-9037.
                If t_Format = 1 Then
                    Dim memstream As New MemoryStream
                    myEncoderParameters.Param(0) = myEncoderParameter

                    sourceImage.Save(memstream, jpgEncoder, myEncoderParameters)
                    bytesout = memstream.ToArray
                    If Sendbytes.Length <> bytesout.Length + 39 Then
                        ReDim Sendbytes(bytesout.Length + 38)
                    End If
                    For i As Integer = 0 To bytesout.Length - 1
                        Sendbytes(i + 38) = bytesout(i)
                    Next
                End If

                ' Rows are written bottom row first (PixelY 143 down to 0), at three bytes per
                ' pixel: BGR by default and RGB when t_RGB is set. The bottom-left pixel lands at
                ' bytes 38-40 and the top-right one at 62243-62245. The loop reads a fixed
                ' 144x144, which format 0 keeps through the forced resize.
                If t_Format = 0 Then
                    If Sendbytes.Length <> 62247 Then
                        ReDim Sendbytes(62246)
                    End If

                    Dim PixelX, PixelY As Integer

                    targetImage.LockImage()
                    imgindex = 0
                    For PixelY = 143 To 0 Step -1
                        For PixelX = 0 To 143
                            If t_RGB = False Then
                                Sendbytes(imgindex + 38) = targetImage.GetPixel(PixelX, PixelY).B
                                imgindex = imgindex + 1
                                Sendbytes(imgindex + 38) = targetImage.GetPixel(PixelX, PixelY).G
                                imgindex = imgindex + 1
                                Sendbytes(imgindex + 38) = targetImage.GetPixel(PixelX, PixelY).R
                                imgindex = imgindex + 1
                            Else
                                Sendbytes(imgindex + 38) = targetImage.GetPixel(PixelX, PixelY).R
                                imgindex = imgindex + 1
                                Sendbytes(imgindex + 38) = targetImage.GetPixel(PixelX, PixelY).G
                                imgindex = imgindex + 1
                                Sendbytes(imgindex + 38) = targetImage.GetPixel(PixelX, PixelY).B
                                imgindex = imgindex + 1
                            End If
                        Next PixelX
                    Next PixelY
                    targetImage.UnlockImage()

                End If
                '------------------------------------- Prepeare CITP Frame and Send -------------------------------------------
                Sendbytes(0) = 67
                Sendbytes(1) = 73
                Sendbytes(2) = 84
                Sendbytes(3) = 80
                Sendbytes(4) = 1
                Sendbytes(5) = 0
                Sendbytes(6) = 0
                Sendbytes(7) = 0
                ' Message size *********************
                Dim len() As Byte = BitConverter.GetBytes(Sendbytes.Length)
                Sendbytes(8) = len(0)
                Sendbytes(9) = len(1)
                Sendbytes(10) = len(2)
                Sendbytes(11) = len(3)
                Sendbytes(12) = 1
                Sendbytes(13) = 0
                Sendbytes(14) = 0
                Sendbytes(15) = 0
                Sendbytes(16) = 77    ' M
                Sendbytes(17) = 83    ' S
                Sendbytes(18) = 69    ' E
                Sendbytes(19) = 88    ' X
                ' Version *********************
                If t_CITPVersion = 10 Then
                    Sendbytes(20) = 1
                    Sendbytes(21) = 0
                End If
                If t_CITPVersion = 11 Then
                    Sendbytes(20) = 1
                    Sendbytes(21) = 1
                End If
                Sendbytes(22) = 83    ' S
                Sendbytes(23) = 116   ' t
                Sendbytes(24) = 70   ' F
                Sendbytes(25) = 114   ' r
                ' SourceID *********************
                Dim vidbyte() As Byte = BitConverter.GetBytes(t_VID)
                Sendbytes(26) = 0
                Sendbytes(27) = 0
                ' Format *********************
                If t_Format = 1 Then
                    Sendbytes(28) = 74      ' J
                    Sendbytes(29) = 80    ' P
                    Sendbytes(30) = 69    ' E
                    Sendbytes(31) = 71    ' G
                End If
                If t_Format = 0 Then
                    Sendbytes(28) = 82      ' R
                    Sendbytes(29) = 71    ' G
                    Sendbytes(30) = 66    ' B
                    Sendbytes(31) = 56    ' 8
                End If
                ' W H *******************************************************
                Dim W As Short = 144
                Dim h As Short = 144

                ' Width and height come from the scaled image, little-endian at bytes 32-35, and
                ' replace the 144 defaults.
                W = CType(sourceImage.Width, Short)
                Dim wbytes() As Byte = BitConverter.GetBytes(W)
                Sendbytes(32) = wbytes(0)
                Sendbytes(33) = wbytes(1)
                h = CType(sourceImage.Height, Short)
                Dim hbytes() As Byte = BitConverter.GetBytes(h)
                Sendbytes(34) = hbytes(0)
                Sendbytes(35) = hbytes(1)
                ' Buffer *****************************************************
                If t_Format = 0 Then
                    imgBuffersize = 62208
                    Dim buf() As Byte = BitConverter.GetBytes(imgBuffersize)
                    Sendbytes(36) = buf(0) '62208 = 0
                    Sendbytes(37) = buf(1) '62208 = 243
                    '********************** SENDER
                    If SendStreamLocal Then
                        UDPSendThumbnailStreamFrame(Sendbytes)
                    End If
                End If
                ' Only formats 0 and 1 fill a payload and reach a send. JPEG frames are sent only
                ' if their length fits the two-byte size field; a larger frame is dropped and the
                ' loop goes on.
                If t_Format > 0 And bytesout IsNot Nothing Then
                    If bytesout.Length <= 65535 Then
                        imgBuffersize = CType(bytesout.Length, UInt16)
                        Dim buf() As Byte = BitConverter.GetBytes(imgBuffersize)
                        Sendbytes(36) = buf(0)
                        Sendbytes(37) = buf(1)
                        If SendStreamLocal Then
                            UDPSendThumbnailStreamFrame(Sendbytes)
                        End If
                    End If
                End If
            Else
                ' CPU Relax
                Threading.Thread.Sleep(30)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Scans the codecs returned by GetImageDecoders for a FormatID equal to the format's Guid and
    ''' returns the first match, or Nothing when none matches. jpgEncoder is set from it when the
    ''' form is constructed.
    ''' </summary>
    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo

        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageDecoders()

        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing

    End Function
    ''' <summary>
    ''' Shows the selection form fully transparent, moves it to the origin and maximizes it, and
    ''' only then makes it 20% opaque.
    ''' </summary>
    Private Sub btnSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSet.Click
        WindowSelection.Opacity = 0
        WindowSelection.Show()
        WindowSelection.WindowState = FormWindowState.Normal
        WindowSelection.Location = New Point(0, 0)
        WindowSelection.WindowState = FormWindowState.Maximized
        WindowSelection.Opacity = 0.2
        RW_Settings.WriteConfig()
    End Sub

    ''' <summary>
    ''' Apply is the point where edited region texts reach the capture thread.
    ''' </summary>
    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        SetResizeRegion()
        RW_Settings.WriteConfig()
    End Sub

    ''' <summary>
    ''' Negative or non-numeric X and Y keep their previous values. Width and height must be 2 or
    ''' more, since below that they would round to 0, and are rounded down to an even number, so 1367
    ''' becomes 1366 and 1367.5 also becomes 1366.
    ''' The capture thread only sees the new values from here.
    ''' </summary>
    Public Sub SetResizeRegion()
        ' CType to Integer rounds to even, so an X of 10.5 becomes 10 and 11.5 becomes 12.
        If IsNumeric(txtX.Text) AndAlso CType(txtX.Text, Double) >= 0 Then
            pWindowX = CType(txtX.Text, Integer)
        End If
        If IsNumeric(txtY.Text) AndAlso CType(txtY.Text, Double) >= 0 Then
            pWindowY = CType(txtY.Text, Integer)
        End If

        If IsNumeric(txtW.Text) AndAlso CType(txtW.Text, Double) >= 2 Then
            Dim tempval As Integer
            tempval = CType(CType(txtW.Text, Double) - CType(txtW.Text, Double) Mod 2, Integer)
            txtW.Text = CStr(tempval)
            pWindowWidth = tempval
        End If
        If IsNumeric(txtH.Text) AndAlso CType(txtH.Text, Double) >= 2 Then
            Dim tempval As Integer
            tempval = CType(CType(txtH.Text, Double) - CType(txtH.Text, Double) Mod 2, Integer)
            txtH.Text = CStr(tempval)
            pWindowHeight = tempval
        End If

        ' Region and output size are published together under one lock, so the capture thread
        ' never sees a new position with an old size.
        SyncLock m_sync
            t_x = pWindowX
            t_y = pWindowY
            t_width = pWindowWidth
            t_height = pWindowHeight
            ' With resize on, the output is 144x144. Otherwise it matches the region, so TargetBit
            ' is drawn 1:1.
            If cbxResize.Checked Then
                t_ScaleWidth = 144
                t_ScaleHeight = 144
            Else
                t_ScaleWidth = t_width
                t_ScaleHeight = t_height
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Ends streaming when a request's timeout runs out. The timer stops itself, so it stays off
    ''' until the next request rearms it.
    ''' </summary>
    Private Sub TimerOUT_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerOUT.Tick
        SyncLock m_sync
            SendStream = False
        End SyncLock
        TimerOUT.Stop()
    End Sub

    ''' <summary>
    ''' For example, 30 fps gives an interval of 33.33 ms, since the division is done in Double.
    ''' </summary>
    Private Sub numRefresh_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numRefresh.ValueChanged
        If isloaded Then
            pFPS = Convert.ToInt32(numRefresh.Value)
            SyncLock m_sync
                t_Interval = 1000 / pFPS
            End SyncLock
            RW_Settings.WriteConfig()
        End If
    End Sub

    ''' <summary>
    ''' These handlers only update the stored settings, with the values that SetResizeRegion takes,
    ''' so that a value it refuses does not reach the capture. The capture region itself changes on
    ''' Apply through SetResizeRegion.
    ''' </summary>
    Private Sub txtX_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtX.TextChanged
        If isloaded Then
            If IsNumeric(txtX.Text) AndAlso CType(txtX.Text, Double) >= 0 Then
                pWindowX = CType(txtX.Text, Integer)
            End If
            RW_Settings.WriteConfig()
        End If
    End Sub

    Private Sub txtY_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtY.TextChanged
        If isloaded Then
            If IsNumeric(txtY.Text) AndAlso CType(txtY.Text, Double) >= 0 Then
                pWindowY = CType(txtY.Text, Integer)
            End If
            RW_Settings.WriteConfig()
        End If
    End Sub

    Private Sub txtW_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtW.TextChanged
        If isloaded Then
            If IsNumeric(txtW.Text) AndAlso CType(txtW.Text, Double) >= 2 Then
                ' The width is stored as CType rounds it, without the even rounding that
                ' SetResizeRegion applies on Apply.
                pWindowWidth = CType(txtW.Text, Integer)
            End If
            RW_Settings.WriteConfig()
        End If
    End Sub

    Private Sub txtH_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtH.TextChanged
        If isloaded Then
            If IsNumeric(txtH.Text) AndAlso CType(txtH.Text, Double) >= 2 Then
                pWindowHeight = CType(txtH.Text, Integer)
            End If
            RW_Settings.WriteConfig()
        End If
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' Only one help window is shown at a time. A closed or hidden one is replaced by a new
        ' TextViewer.
        If tview IsNot Nothing Then
            If tview.Visible Then
                Exit Sub
            End If
        End If
        tview = New TextViewer
        tview.Show()
        tview.BringToFront()

    End Sub

    ''' <summary>
    ''' m_RGB reaches the capture thread as t_RGB on the next frame; pisRGB is the persisted copy.
    ''' </summary>
    Private Sub cbxRGB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxRGB.CheckedChanged
        If isloaded Then
            SyncLock m_sync
                m_RGB = cbxRGB.Checked
            End SyncLock
            pisRGB = cbxRGB.Checked
            RW_Settings.WriteConfig()
        End If
    End Sub

    ''' <summary>
    ''' t_flipX has no m_ copy and is written directly under the lock; the next frame picks it up.
    ''' The same holds for t_flipY below.
    ''' </summary>
    Private Sub cbxFlipHor_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxFlipHor.CheckedChanged
        If isloaded Then
            SyncLock m_sync
                t_flipX = cbxFlipHor.Checked
            End SyncLock
            pFlipX = cbxFlipHor.Checked
            RW_Settings.WriteConfig()
        End If
    End Sub

    Private Sub cbxFlipVert_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxFlipVert.CheckedChanged
        If isloaded Then
            SyncLock m_sync
                t_flipY = cbxFlipVert.Checked
            End SyncLock
            pFlipY = cbxFlipVert.Checked
            RW_Settings.WriteConfig()
        End If
    End Sub

    ''' <summary>
    ''' This handler does not save the config or change the output size. When ticking cbxResize
    ''' changes the box after load, cbxResize_CheckedChanged sets the 144x144 output.
    ''' </summary>
    Private Sub cmbMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMode.SelectedIndexChanged
        SyncLock m_sync
            ' The other formats need the resize option. For format 0, the checkbox is ticked and
            ' disabled, so the output stays 144x144.
            pFormat = cmbMode.SelectedIndex
            If pFormat = 0 Then
                cbxResize.Checked = True
                cbxResize.Enabled = False
            Else
                cbxResize.Enabled = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Turning resize off clamps the stored region to 1024 in each direction. For example,
    ''' 1920x1080 becomes 1024x1024, and the text boxes update, which runs their TextChanged
    ''' handlers. The capture region in t_width and t_height stays as it was until Apply, so until
    ''' then the old region is scaled into the clamped size.
    ''' </summary>
    Private Sub cbxResize_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxResize.CheckedChanged
        If isloaded Then
            SyncLock m_sync
                pResize = cbxResize.Checked
                If pResize Then
                    t_ScaleWidth = 144
                    t_ScaleHeight = 144
                Else
                    If pWindowHeight > 1024 Then
                        pWindowHeight = 1024
                        txtH.Text = CStr(1024)
                    End If
                    If pWindowWidth > 1024 Then
                        pWindowWidth = 1024
                        txtW.Text = CStr(1024)
                    End If
                    t_ScaleHeight = pWindowHeight
                    t_ScaleWidth = pWindowWidth
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The preview gets its own copy of TargetBit taken under m_sync, since the capture thread
    ''' disposes and replaces TargetBit under the same lock.
    ''' </summary>
    Private Sub tRefresh_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tRefresh.Tick
        SyncLock m_sync
            If TargetBit IsNot Nothing Then
                If pbit IsNot Nothing Then
                    pbit.Dispose()
                End If
                pbit = Nothing
                pbit = New Bitmap(TargetBit)
                PictureBox1.BackgroundImage = pbit
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' One handler serves both buttons. Bytes 20 and 21 of each message array, the MSEX version,
    ''' take the version pair 1.0 or 1.1.
    ''' </summary>
    Private Sub RB10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RB10.Click, RB11.Click
        ' The StFr frames follow m_CITPVersion, which senderImages copies on every frame, while
        ' the byte arrays here are changed in place.
        If RB10.Checked Then
            SyncLock m_sync
                m_CITPVersion = 10
                CITP_Bytes_MSEX_VSrc_Message(20) = 1
                CITP_Bytes_MSEX_VSrc_Message(21) = 0
                CITP_Bytes_MSEX_ELin_Message(20) = 1
                CITP_Bytes_MSEX_ELin_Message(21) = 0
                CITP_Bytes_MSEX_SInf_Message(20) = 1
                CITP_Bytes_MSEX_SInf_Message(21) = 0
            End SyncLock
        End If
        If RB11.Checked Then
            SyncLock m_sync
                m_CITPVersion = 11
                CITP_Bytes_MSEX_VSrc_Message(20) = 1
                CITP_Bytes_MSEX_VSrc_Message(21) = 1
                CITP_Bytes_MSEX_ELin_Message(20) = 1
                CITP_Bytes_MSEX_ELin_Message(21) = 1
                CITP_Bytes_MSEX_SInf_Message(20) = 1
                CITP_Bytes_MSEX_SInf_Message(21) = 1
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Takes effect on the next frame, which copies m_ForceStream into t_ForceStream.
    ''' </summary>
    Private Sub cbxForceStream_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxForceStream.Click
        SyncLock m_sync
            m_ForceStream = cbxForceStream.Checked
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reinitializes UDP on the chosen adapter before its address is looked up and shown.
    ''' </summary>
    Private Sub cmbAdapter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAdapter.SelectedIndexChanged
        If isloaded Then
            UDP_INIT(cmbAdapter.Text)
            GetAdapterIp(cmbAdapter.Text, LocalIpString, LocalIp)
            lblIp.Text = LocalIpString
            RW_Settings.WriteConfig()
        End If
    End Sub

#Region "TCP Server"

    ''' <summary>
    ''' Feeds bytes to CheckData one at a time. Once a header is found, only bytes up to index 37
    ''' are stored, so a completed packet array holds at most 38 bytes while PacketCounter still
    ''' counts the rest.
    ''' </summary>
    Private Sub NewTCPServerMessage(ByVal bytes() As Byte)
        For i As Integer = 0 To bytes.Length - 1
            If CITPHeaderReceived = False OrElse data.Count < 38 Then   'only the first 38 bytes of a packet are evaluated
                data.Add(bytes(i))
            End If
            CheckData()
            Receivedindex += 1
        Next
    End Sub

    ''' <summary>
    ''' Works as a small state machine over the data list: it searches for a header, counts bytes
    ''' until PacketSize is reached, then handles the stored first bytes as an MSEX request.
    ''' </summary>
    Private Sub CheckData()
        If CITPHeaderReceived = False Then
            If data.Count > 19 Then 'Header has 20 bytes
                If data(data.Count - 20) = 67 And data(data.Count - 19) = 73 And data(data.Count - 18) = 84 And data(data.Count - 17) = 80 Then   'check only first 4 "CITP"
                    ' Scans a sliding 20-byte window. Until "CITP" sits at index 0, the oldest
                    ' byte is dropped, so data.Count stays at 20. The message size is read
                    ' little-endian from header bytes 8-11, so a 38-byte RqSt gives PacketSize 38.
                    ' Sizes of 20 or less are never accepted as a packet.
                    PacketSize = CType(data(data.Count - 20 + 8) + data(data.Count - 20 + 9) * 256 + data(data.Count - 20 + 10) * 256 * 256 + data(data.Count - 20 + 11) * 256 * 256 * 256, Integer)
                    If PacketSize > 20 Then
                        ' When the header is found, the 20th byte has just been counted. The next
                        ' byte to arrive is byte 21, and PacketCounter is checked before it is
                        ' incremented. So PacketCounter equals the number of bytes received for
                        ' this packet, and the packet completes when byte PacketSize arrives.
                        PacketCounter = 21               'Packet size (20 bytes Header) + 2 bytes offset
                        CITPHeaderReceived = True
                    End If
                End If
                If CITPHeaderReceived = False Then
                    data.RemoveAt(0)
                End If
            End If
        Else
            If CITPHeaderReceived = True Then
                If PacketCounter = PacketSize Then  'Reached all Data from Array
                    ' Bytearray from Complete Packet
                    Dim dd() As Byte = CType(data.ToArray(GetType(Byte)), Byte())             ' buildup complete data array
                    data.Clear()
                    CITPHeaderReceived = False

                    ' Bytes 16-19 hold the content type. Only MSEX packets are handled; others are
                    ' dropped once complete.
                    Dim CITP As String = System.Text.Encoding.ASCII.GetString(dd, 16, 4) ' Permission for handling?

                    If CITP = "MSEX" AndAlso dd.Length >= 26 Then
                        Dim CITPMsgString As String = System.Text.Encoding.ASCII.GetString(dd, 22, 4) 'MSEX Requestmessage

                        If CITPMsgString = "RqSt" AndAlso dd.Length >= 38 Then

                            Dim paramstring = System.Text.Encoding.ASCII.GetString(dd, 28, 4)
                            Dim resWidth As Integer = dd(32) + dd(33) * 256
                            Dim resHeight As Integer = dd(34) + dd(35) * 256
                            Dim FormatCode As Integer = dd(36)
                            ' The value is in seconds. For example, dd(37) = 5 gives a 5000 ms
                            ' TimerOUT, and when it fires SendStream is cleared. 0, which asks for
                            ' one frame, streams for one second: an Interval of 0 throws.
                            Dim FormatTimeout As Byte = dd(37)      '* keepstreaming for dd[37] seconds
                            SyncLock m_sync
                                SendStream = True
                            End SyncLock
                            TimerOUT.Stop()
                            TimerOUT.Interval = 1000 * Math.Max(CInt(FormatTimeout), 1)
                            TimerOUT.Start()
                        End If

                        ' GELI and GVSr keep SendStream on for 60 s and answer with the ELin
                        ' message, then the VSrc message.
                        If CITPMsgString = "GELI" Or CITPMsgString = "GVSr" Then
                            Dim ConIndex As Integer
                            SyncLock m_sync
                                SendStream = True
                                TimerOUT.Stop()
                                TimerOUT.Interval = 60000
                                TimerOUT.Start()
                                ConIndex = AppCount - 1
                            End SyncLock
                            Dim digit As Char
                            ' ConIndex is written as ASCII digits into bytes 30, 32 and 34,
                            ' right-aligned. For example, 7 sets byte 34 to 55, and 12 sets byte
                            ' 32 to 49 and byte 34 to 50. Positions left of the number keep their
                            ' previous bytes, and 1000 or more changes nothing.
                            If ConIndex < 10 Then
                                digit = CType(ConIndex.ToString.Substring(0, 1), Char)
                                CITP_Bytes_MSEX_VSrc_Message(34) = System.Convert.ToByte(digit)
                            End If
                            If ConIndex < 100 And ConIndex > 9 Then
                                digit = CType(ConIndex.ToString.Substring(0, 1), Char)
                                CITP_Bytes_MSEX_VSrc_Message(32) = System.Convert.ToByte(digit)
                                digit = CType(ConIndex.ToString.Substring(1, 1), Char)
                                CITP_Bytes_MSEX_VSrc_Message(34) = System.Convert.ToByte(digit)
                            End If
                            If ConIndex < 1000 And ConIndex > 99 Then
                                digit = CType(ConIndex.ToString.Substring(0, 1), Char)
                                CITP_Bytes_MSEX_VSrc_Message(30) = System.Convert.ToByte(digit)
                                digit = CType(ConIndex.ToString.Substring(1, 1), Char)
                                CITP_Bytes_MSEX_VSrc_Message(32) = System.Convert.ToByte(digit)
                                digit = CType(ConIndex.ToString.Substring(2, 1), Char)
                                CITP_Bytes_MSEX_VSrc_Message(34) = System.Convert.ToByte(digit)
                            End If
                            TCPServer.SendByteMessage(CITP_Bytes_MSEX_ELin_Message)
                            TCPServer.SendByteMessage(CITP_Bytes_MSEX_VSrc_Message)
                        End If
                    End If
                End If
                ' The counter is raised after the comparison, including on the byte that completes
                ' a packet; the next header resets it.
                PacketCounter += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any status report restarts the header search. data keeps its bytes, so the next search
    ''' starts from whatever is buffered.
    ''' </summary>
    Private Sub TCPServerStatus(ByVal msg As String)
        CITPHeaderReceived = False
    End Sub

#End Region
End Class
