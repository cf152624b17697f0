''' <summary>
''' What the program does, each through the one running program: its forms on their own UI
''' thread, its TCP server, its multicast announcements and frames.
''' </summary>
Public Class ProgramTests
    Implements IClassFixture(Of ProgramFixture)

    ''' <summary>
    ''' The one fixture xUnit builds for the class and hands to each test's constructor, so every
    ''' test drives the same running program, and whatever a test changes stays for the tests after
    ''' it.
    ''' </summary>
    Private ReadOnly P As ProgramFixture

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every one; the changes go
    ''' through OnUi because Main's controls and timer belong to its own UI thread.
    ''' </summary>
    Public Sub New(ByVal fixture As ProgramFixture)
        P = fixture
        ' Every test begins with no stream running, and no frame of one still under way.
        P.OnUi(Sub()
                   ' TimerOUT is the timer a GELI starts at 60000 ms; stopping it and clearing
                   ' SendStream together leaves neither over from an earlier test.
                   P.Main.TimerOUT.Stop()
                   P.Main.SendStream = False
               End Sub)
        ' 300 ms is three frame intervals at the 10 fps that the tests set back.
        Thread.Sleep(300)
    End Sub

    <Fact>
    Public Sub StartListensAndGreetsAConsoleWithPNamThenSInf()
        ' With AppCount 3 the index is 2: the port is 6933, the title ends in [2], and byte 26 of
        ' PNam and byte 30 of SInf hold ASCII '2', which is 50.
        Dim index = P.Main.AppCount - 1
        Assert.Equal(6931 + index, P.Main.TCPPort)
        Assert.Equal("Pandoras Box CITP Desktop Streamer [" & index & "]", P.OnUi(Function() P.Main.Text))
        Assert.Equal("Port:" & P.Main.TCPPort, P.OnUi(Function() P.Main.lblPort.Text))
        ' lblIp shows the same first IPv4 of the host name that HostAddress returns and the
        ' consoles connect to.
        Assert.Equal(HostAddress().ToString(), P.OnUi(Function() P.Main.lblIp.Text))
        ' A console that resets its connection at once: the next one is still greeted.
        Using reset As New TcpClient() With {.LingerState = New LingerOption(True, 0)}
            reset.Connect(HostAddress(), P.Main.TCPPort)
        End Using
        ' The greeting comes unasked, PNam first and SInf second; Kind finds PNam's type at byte
        ' 20 because its header carries PINF, and SInf's at 22 as an MSEX message.
        Using console As New CitpConsole(P.Main.TCPPort)
            Dim pnam = console.Read()
            Assert.Equal("PNam", Kind(pnam))
            Assert.Equal(AscW(CStr(index)), CInt(pnam(26)))
            Dim sinf = console.Read()
            Assert.Equal("SInf", Kind(sinf))
            Assert.Equal(AscW(CStr(index)), CInt(sinf(30)))
        End Using
    End Sub

    <Fact>
    Public Sub RgbFramesCarryTheRegionBottomRowFirstInEachByteOrderAndFlip()
        ' The 144 by 144 pattern fills the region exactly, so each frame pixel maps to one pattern
        ' pixel with no scaling.
        P.Streaming(P.ShowPattern(600, 300, 144, 144),
            Sub(group)
                ' Fresh drains half a second first, so each checked frame was captured after the
                ' settings of the step before it.
                Dim frame = group.Fresh()
                Assert.Equal("RGB8", Text.Encoding.ASCII.GetString(frame, 28, 4))
                ' 62247 is the 38 bytes before the pixels, 144 × 144 × 3 = 62208 bytes of pixels,
                ' and one byte after them.
                Assert.Equal(62247, frame.Length)
                Assert.Equal(144, Width(frame))
                Assert.Equal(144, Height(frame))
                ' Pixel counts rows from the bottom: (36, 108) is offset 38 + ((143 - 108) × 144 +
                ' 36) × 3 = 15266, in the blue bottom-left quadrant, stored B, G, R as 255, 0, 0.
                Assert.Equal({255, 0, 0}, Pixel(frame, 36, 108))   ' blue, as B,G,R
                Assert.Equal({0, 255, 0}, Pixel(frame, 108, 36))   ' green
                Assert.Equal({0, 0, 255}, Pixel(frame, 36, 36))    ' red
                Assert.Equal({0, 255, 255}, Pixel(frame, 108, 108)) ' yellow

                ' With cbxRGB ticked the same bytes come R, G, B, so blue reads 0, 0, 255 and red
                ' 255, 0, 0.
                P.OnUi(Sub() P.Main.cbxRGB.Checked = True)
                frame = group.Fresh()
                Assert.Equal({0, 0, 255}, Pixel(frame, 36, 108))
                Assert.Equal({255, 0, 0}, Pixel(frame, 36, 36))
                P.OnUi(Sub() P.Main.cbxRGB.Checked = False)

                ' A horizontal flip mirrors columns, so x = 36 shows what lies at x = 143 - 36 =
                ' 107 of the pattern.
                P.OnUi(Sub() P.Main.cbxFlipHor.Checked = True)
                frame = group.Fresh()
                Assert.Equal({0, 255, 255}, Pixel(frame, 36, 108))  ' yellow from the right
                Assert.Equal({0, 255, 0}, Pixel(frame, 36, 36))     ' green from the right
                P.OnUi(Sub() P.Main.cbxFlipHor.Checked = False)

                ' A vertical flip mirrors rows, so the bottom-left point shows the top-left red
                ' and the top-left point the bottom-left blue, again in B, G, R.
                P.OnUi(Sub() P.Main.cbxFlipVert.Checked = True)
                frame = group.Fresh()
                Assert.Equal({0, 0, 255}, Pixel(frame, 36, 108))    ' red from the top
                Assert.Equal({255, 0, 0}, Pixel(frame, 36, 36))     ' blue from the bottom
                P.OnUi(Sub() P.Main.cbxFlipVert.Checked = False)
            End Sub)
    End Sub

    <Fact>
    Public Sub AnnouncesPLocWithPortAndInstanceEveryFiveSeconds()
        Using group As New Multicast
            ' The first PLoc may come at any time within one five-second period, so six seconds
            ' are allowed; the interval is then timed from it to the next.
            Dim pinf = group.Receive("PLoc", 6)
            Dim first = Now
            ' Bytes 24 and 25 hold the TCP port low byte first, and byte 40 the instance digit in
            ' ASCII.
            Assert.Equal(P.Main.TCPPort, pinf(24) + pinf(25) * 256)
            Assert.Equal(AscW(CStr(P.Main.AppCount - 1)), CInt(pinf(40)))
            Assert.NotNull(group.Receive("PLoc", 6))
            Assert.InRange((Now - first).TotalSeconds, 4.5, 5.5)
        End Using
    End Sub

    <Fact>
    Public Sub GeliGetsELinAndVSrcAndStartsTheStreamTimeout()
        Using console As New CitpConsole(P.Main.TCPPort), group As New Multicast
            ' These two reads take the PNam and SInf greeting, so the next read is the answer to
            ' GELI.
            console.Read() : console.Read()
            ' The program answers GELI with ELIn, then VSrc, and starts multicasting frames
            ' without any RqSt.
            console.Send(Msex("GELI", 1))
            Assert.Equal("ELIn", Kind(console.Read()))
            Dim vsrc = console.Read()
            Assert.Equal("VSrc", Kind(vsrc))
            ' Byte 34 of VSrc carries the instance digit, as PNam and SInf do.
            Assert.Equal(AscW(CStr(P.Main.AppCount - 1)), CInt(vsrc(34)))
            Assert.NotNull(group.Receive("StFr", 3))
            Assert.True(P.OnUi(Function() P.Main.TimerOUT.Enabled))
            Assert.Equal(60000, P.OnUi(Function() P.Main.TimerOUT.Interval))
        End Using
    End Sub

    <Fact>
    Public Sub RqStStreamsForItsTimeoutThenStops()
        Using console As New CitpConsole(P.Main.TCPPort), group As New Multicast
            console.Read() : console.Read()
            ' No frames come before a request, which the constructor's reset provides.
            Assert.Equal(0, group.Count(1))
            ' RqSt asks RGB8 144 by 144 at 10 fps; a timeout of 2 seconds is about 20 frames,
            ' hence 10 to 30 within three seconds, and silence after.
            console.Send(RqSt(2))
            Assert.InRange(group.Count(3), 10, 30)
            Assert.Equal(0, group.Count(1))
            ' A timeout of 0 asks for one frame: it streams for a second.
            console.Send(RqSt(0))
            ' One second at 10 fps is about 10 frames, hence 1 to 15.
            Assert.InRange(group.Count(2), 1, 15)
            Assert.Equal(0, group.Count(1))
        End Using
    End Sub

    <Fact>
    Public Sub ForceStreamSendsFramesWithoutARequest()
        Using group As New Multicast
            Assert.Equal(0, group.Count(1))
            P.ForceStream()
            Assert.NotNull(group.Receive("StFr", 2))
            P.ForceStream()
            ' The half-second drain lets frames sent before the untick pass before silence is
            ' counted.
            group.Count(0.5)
            Assert.Equal(0, group.Count(1))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyRoundsAnOddWidthDownRefusesANegativeXOrAWidthOf1AndLeavesBlackPastTheScreen()
        ' The pattern's right edge lies on the screen's right edge, which the later region past
        ' the screen needs.
        Dim right = Screen.PrimaryScreen.Bounds.Right
        P.Streaming(P.ShowPattern(right - 144, 300, 144, 144),
            Sub(group)
                P.OnUi(Sub()
                           P.Main.txtX.Text = "-5"
                           P.Main.txtW.Text = "145"
                           P.Main.btnApply.PerformClick()
                       End Sub)
                ' 145 is rounded down to the even 144, while -5 is refused and X keeps right -
                ' 144.
                Assert.Equal("144", P.OnUi(Function() P.Main.txtW.Text))
                Assert.Equal(right - 144, P.Main.pWindowX)
                Dim frame = group.Fresh()
                ' (2, 141) lies near the bottom-left corner and (141, 141) near the bottom-right,
                ' so the region still covers the whole pattern.
                Assert.Equal({255, 0, 0}, Pixel(frame, 2, 141))     ' blue up to the left edge
                Assert.Equal({0, 255, 255}, Pixel(frame, 141, 141)) ' yellow up to the right edge

                ' The right half of the region lies past the screen's right edge.
                P.OnUi(Sub()
                           ' From right - 72 the region's left 72 columns cover the pattern's
                           ' right half, so x = 36 shows green or yellow and x = 108 black.
                           P.Main.txtX.Text = CStr(right - 72)
                           P.Main.btnApply.PerformClick()
                       End Sub)
                frame = group.Fresh()
                Assert.Equal({0, 255, 0}, Pixel(frame, 36, 36))     ' green
                Assert.Equal({0, 255, 255}, Pixel(frame, 36, 108))  ' yellow
                Assert.Equal({0, 0, 0}, Pixel(frame, 108, 36))
                Assert.Equal({0, 0, 0}, Pixel(frame, 108, 108))

                ' 1 would round down to 0.
                P.OnUi(Sub()
                           P.Main.txtW.Text = "1"
                           P.Main.btnApply.PerformClick()
                       End Sub)
                ' The refused width leaves 144 in place, and frames keep coming.
                Assert.Equal(144, P.Main.pWindowWidth)
                Assert.NotNull(group.Fresh())
            End Sub)
    End Sub

    <Fact>
    Public Sub JpegFramesAre144WithResizeAndTheRegionWithoutAndBmpAfterIs144Again()
        ' A 200 by 100 region is not square, so scaling to 144 by 144 shows in the decoded JPEG's
        ' size.
        P.Streaming(P.ShowPattern(600, 300, 200, 100),
            Sub(group)
                P.OnUi(Sub() P.Main.cmbMode.SelectedIndex = 1)
                Dim frame = group.Fresh()
                Assert.Equal("JPEG", Text.Encoding.ASCII.GetString(frame, 28, 4))
                ' Bytes 36 and 37 give the JPEG's length, low byte first; it starts at offset 38
                ' and one byte follows it, hence Length - 39.
                Assert.Equal(frame.Length - 39, frame(36) + frame(37) * 256)
                Using jpeg = Image.FromStream(New MemoryStream(frame, 38, frame.Length - 39))
                    Assert.Equal(New Size(144, 144), jpeg.Size)
                End Using
                Assert.Equal(144, Width(frame))

                P.OnUi(Sub() P.Main.cbxResize.Checked = False)
                frame = group.Fresh()
                Assert.Equal(200, Width(frame))
                Assert.Equal(100, Height(frame))
                Using jpeg = New Bitmap(New MemoryStream(frame, 38, frame.Length - 39))
                    Assert.Equal(New Size(200, 100), jpeg.Size)
                    ' (50, 75) lies in the bottom-left quadrant of 200 by 100; JPEG is lossy, so
                    ' blue is checked as a range.
                    Assert.InRange(CInt(jpeg.GetPixel(50, 75).B), 200, 255)  ' blue bottom left
                End Using

                ' Back in BMP the 200 by 100 region is scaled to 144 by 144 again, so the
                ' bottom-left pixel is blue in B, G, R.
                P.OnUi(Sub() P.Main.cmbMode.SelectedIndex = 0)
                frame = group.Fresh()
                Assert.Equal("RGB8", Text.Encoding.ASCII.GetString(frame, 28, 4))
                Assert.Equal(144, Width(frame))
                Assert.Equal(144, Height(frame))
                Assert.Equal({255, 0, 0}, Pixel(frame, 36, 108))
            End Sub)
    End Sub

    <Fact>
    Public Sub ResizeOffCapsTheRegionAt1024()
        P.OnUi(Sub()
                   P.Main.cmbMode.SelectedIndex = 1
                   P.Main.txtW.Text = "1100"
                   P.Main.cbxResize.Checked = False
               End Sub)
        ' 1100 is over the 1024 cap with Resize off, so both the text and pWindowWidth read 1024.
        Assert.Equal("1024", P.OnUi(Function() P.Main.txtW.Text))
        Assert.Equal(1024, P.Main.pWindowWidth)
        P.OnUi(Sub() P.Main.cmbMode.SelectedIndex = 0)
    End Sub

    <Fact>
    Public Sub PickDragSetsTheRegionAndItsFrames()
        P.OnUi(Sub() P.Main.cmbMode.SelectedIndex = 0)
        ' Pattern alone is used, not ShowPattern, as here the drag and not the text boxes sets the
        ' region.
        P.Streaming(P.OnUi(Function() ProgramFixture.Pattern(100, 50, 200, 200)),
            Sub(group)
                ' A drag, then a click without a move and a drag up and to the left: those two move X
                ' and Y to where they began, while W and H keep their last good values.
                For Each drag In {({100, 50, 300, 250}), ({150, 80, 150, 80}), ({400, 300, 250, 200})}
                    P.OnUi(Sub()
                               ' btnSet opens the WindowSelection overlay; Raise calls its
                               ' protected mouse handlers by reflection, and Single checks that
                               ' exactly one overlay is open.
                               P.Main.btnSet.PerformClick()
                               Dim overlay = Application.OpenForms.OfType(Of PBDesktopStreamer.WindowSelection)().Single()
                               Raise(overlay, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, drag(0), drag(1), 0))
                               Raise(overlay, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, drag(2), drag(3), 0))
                               Raise(overlay, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, drag(2), drag(3), 0))
                           End Sub)
                    ' All three drags leave X and Y at the pressed point and W and H at 200: the
                    ' first spans 200, the others keep the last good size.
                    Assert.Equal({drag(0), drag(1), 200, 200}, {P.Main.pWindowX, P.Main.pWindowY, P.Main.pWindowWidth, P.Main.pWindowHeight})
                    Dim frame = group.Fresh()
                    Assert.NotNull(frame)
                    ' Only the first drag lands on the pattern, so only its text boxes and colours
                    ' are checked; the others just need a frame.
                    If drag(0) = 100 Then
                        Assert.Equal({"100", "50", "200", "200"}, P.OnUi(Function() {P.Main.txtX.Text, P.Main.txtY.Text, P.Main.txtW.Text, P.Main.txtH.Text}))
                        Assert.Equal({0, 0, 255}, Pixel(frame, 36, 36))     ' red
                        Assert.Equal({0, 255, 255}, Pixel(frame, 108, 108)) ' yellow
                    End If
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub FpsSetsTheFrameInterval()
        P.Streaming(P.ShowPattern(600, 300, 144, 144),
            Sub(group)
                P.OnUi(Sub() P.Main.numRefresh.Value = 2)
                group.Count(0.5)
                ' At 2 fps three seconds carry about 6 frames, checked as 4 to 7; at 20 fps about
                ' 60, checked as 30 to 62; each count follows a drain at the new rate.
                Assert.InRange(group.Count(3), 4, 7)
                P.OnUi(Sub() P.Main.numRefresh.Value = 20)
                group.Count(0.5)
                Assert.InRange(group.Count(3), 30, 62)
                P.OnUi(Sub() P.Main.numRefresh.Value = 10)
            End Sub)
    End Sub

    <Fact>
    Public Sub Msex11IsCarriedAsTheMsexVersionWhileTheCitpVersionStays10()
        ' RB11 selects MSEX 1.1; the Finally sets RB10 back for the later tests.
        P.OnUi(Sub() P.Main.RB11.PerformClick())
        Try
            Using console As New CitpConsole(P.Main.TCPPort), group As New Multicast
                ' PNam is read and left out, as its header carries PINF and has no MSEX version at
                ' bytes 20 and 21.
                console.Read()
                Dim messages As New List(Of Byte())
                messages.Add(console.Read())
                console.Send(Msex("GELI", 1))
                messages.Add(console.Read())
                messages.Add(console.Read())
                messages.Add(group.Receive("StFr", 3))
                Assert.Equal({"SInf", "ELIn", "VSrc", "StFr"}, messages.Select(Function(m) Kind(m)))
                For Each m In messages
                    ' Bytes 4 and 5 are the CITP version 1.0 and bytes 20 and 21 the MSEX version
                    ' 1.1, over TCP and multicast alike.
                    Assert.Equal({1, 0, 1, 1}, {m(4), m(5), m(20), m(21)})
                Next
            End Using
        Finally
            P.OnUi(Sub() P.Main.RB10.PerformClick())
        End Try
    End Sub

    <Fact>
    Public Sub ChoosingAnAdapterSendsFromItsAddressAndShowsIt()
        Dim nic = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().First(
            Function(n) n.GetIPProperties().UnicastAddresses.Any(Function(a) a.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(a.Address)))
        ' This first IPv4 of the chosen adapter is what lblIp and the PLoc source should show.
        Dim address = nic.GetIPProperties().UnicastAddresses.First(Function(a) a.Address.AddressFamily = AddressFamily.InterNetwork).Address
        Assert.Contains("Loopback Adapter", P.OnUi(Function() P.Main.cmbAdapter.Items.Cast(Of String)().ToList()))
        Using group As New Multicast
            ' Consecutive choices differ, so each assignment picks a new item.
            For Each choice In {nic.Name, "Loopback Adapter", nic.Name}
                Dim expected = If(choice = nic.Name, address, IPAddress.Loopback)
                P.OnUi(Sub() P.Main.cmbAdapter.SelectedItem = choice)
                Assert.Equal(expected.ToString(), P.OnUi(Function() P.Main.lblIp.Text))
                ' Seven seconds cover one five-second PLoc period; From is the sender of the PLoc
                ' just received.
                Assert.True(WaitFor(Function() group.Receive("PLoc", 1) IsNot Nothing AndAlso group.From.Address.Equals(expected), 7))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub HelpOpensOneWindowWithItsText()
        P.OnUi(Sub()
                   P.Main.btnHelp.PerformClick()
                   P.Main.btnHelp.PerformClick()
               End Sub)
        ' After two clicks Single requires one TextViewer, so a second click opens no second
        ' window.
        Dim viewer = P.OnUi(Function() Application.OpenForms.OfType(Of PBDesktopStreamer.TextViewer)().Single())
        Assert.Contains("Force Stream", P.OnUi(Function() viewer.RichTextBox1.Text))
        P.OnUi(Sub() viewer.Close())
    End Sub

    <Fact>
    Public Sub PreviewShowsTheCapturedFrame()
        Dim pattern = P.ShowPattern(600, 300, 144, 144)
        Try
            ' The inner OnUi returns False until both points match, which WaitFor counts as not
            ' yet and retries for three seconds.
            Assert.True(WaitFor(Function() P.OnUi(Function()
                                                      Dim preview = CType(P.Main.PictureBox1.BackgroundImage, Bitmap)
                                                      Return preview.GetPixel(36, 108) = Color.FromArgb(0, 0, 255) AndAlso preview.GetPixel(108, 36) = Color.FromArgb(0, 255, 0)
                                                  End Function), 3))
        Finally
            P.OnUi(Sub() pattern.Close())
        End Try
    End Sub

    <Fact>
    Public Sub AMessageSplitOverReadsOrAfterStrayBytesIsAnswered()
        Dim geli = Msex("GELI", 1)
        Using console As New CitpConsole(P.Main.TCPPort)
            console.Read() : console.Read()
            ' The stray bytes start like the CITP cookie but are not a message, so the reader must
            ' pass them to find the real one.
            console.Send(Text.Encoding.ASCII.GetBytes("CIT stray"))
            ' Pieces of 3, 17 and the rest split both the cookie and the 20-byte header; the 100
            ' ms sleeps write each piece apart.
            For Each piece In {geli.Take(3), geli.Skip(3).Take(17), geli.Skip(20)}
                console.Send(piece.ToArray())
                Thread.Sleep(100)
            Next
            Assert.Equal({"ELIn", "VSrc"}, {Kind(console.Read()), Kind(console.Read())})
            ' Two GELIs in one write must each be answered, ELIn then VSrc, in order.
            console.Send(geli.Concat(geli).ToArray())
            Assert.Equal({"ELIn", "VSrc", "ELIn", "VSrc"}, {Kind(console.Read()), Kind(console.Read()), Kind(console.Read()), Kind(console.Read())})
        End Using
    End Sub

    <Fact>
    Public Sub CloseSavesAndStopsAndTheNextStartReadsTheSettingsBack()
        Dim pattern = P.ShowPattern(600, 300, 144, 144)
        P.OnUi(Sub() P.Main.numRefresh.Value = 7)
        ' FPS=7 is in the file before any close, so a change is saved when it is made.
        Assert.Contains("FPS=7", File.ReadAllText(P.Config))
        P.OnUi(Sub() P.Main.cbxFlipHor.Checked = True)
        P.ForceStream()
        Dim port = P.Main.TCPPort
        Using group As New Multicast
            Assert.NotNull(group.Receive("StFr", 2))
            P.Close()
            group.Count(0.5)
            Assert.Equal(0, group.Count(1))
        End Using
        pattern.Close()
        ' With the program closed the port refuses, and Connect throws.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(HostAddress(), port))
        Dim saved = File.ReadAllText(P.Config)
        Assert.Contains("X=600" & vbCrLf, saved)
        Assert.Contains("FlipX=True" & vbCrLf, saved)

        ' Lines are read in order: a later value wins, one that does not convert is dropped, and
        ' FlipX= is no X=.
        File.AppendAllText(P.Config, "Y=oops" & vbCrLf & "Width=64" & vbCrLf)
        P.Start()
        Try
            ' Y stays 300 because oops is dropped, and the later Width=64 replaces the saved 144.
            Assert.Equal({"600", "300", "64", "144"}, P.OnUi(Function() {P.Main.txtX.Text, P.Main.txtY.Text, P.Main.txtW.Text, P.Main.txtH.Text}))
            Assert.True(P.OnUi(Function() P.Main.cbxFlipHor.Checked))
            Assert.Equal(7D, P.OnUi(Function() P.Main.numRefresh.Value))
        Finally
            ' Flip and 10 fps are set back on the restarted program, which the rest of the class
            ' shares.
            P.OnUi(Sub()
                       P.Main.cbxFlipHor.Checked = False
                       P.Main.numRefresh.Value = 10
                   End Sub)
        End Try
    End Sub
End Class
