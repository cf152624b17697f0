Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as it starts itself (its entry point, My.Application, the default Main) on a
''' UI thread of its own, in a folder of its own for the settings files.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Public Main As PBDesktopStreamer.Main
    Public UiThread As Thread
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pbds" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        Start()
    End Sub

    Public Sub Start()
        Dim entry = GetType(PBDesktopStreamer.Main).Assembly.EntryPoint
        UiThread = New Thread(Sub() entry.Invoke(Nothing, New Object() {New String() {}}))
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        Main = WaitFor(Function() Application.OpenForms.OfType(Of PBDesktopStreamer.Main)().FirstOrDefault(
            Function(f) f.TCPServer IsNot Nothing AndAlso f.TCPServer.State = "Started"), 30)
        Assert.NotNull(Main)
    End Sub

    ''' <summary>Closes Main as its close box would; its UI thread then ends.</summary>
    Public Sub Close()
        OnUi(Sub() Main.Close())
        Assert.True(UiThread.Join(30000))
    End Sub

    Public Sub OnUi(ByVal action As Action)
        Main.Invoke(action)
    End Sub

    Public Function OnUi(Of T)(ByVal func As Func(Of T)) As T
        Return CType(Main.Invoke(func), T)
    End Function

    Public ReadOnly Property Config As String
        Get
            Return Path.Combine(Folder, (Main.AppCount - 1) & "config.ini")
        End Get
    End Property

    ''' <summary>Puts the capture region on a shown pattern and applies it, in BMP.</summary>
    Public Function ShowPattern(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Form
        Return OnUi(Function()
                        Dim f = Pattern(x, y, w, h)
                        Main.txtX.Text = CStr(x) : Main.txtY.Text = CStr(y)
                        Main.txtW.Text = CStr(w) : Main.txtH.Text = CStr(h)
                        Main.cmbMode.SelectedIndex = 0
                        Main.btnApply.PerformClick()
                        Return f
                    End Function)
    End Function

    ''' <summary>Ticks or unticks Force Stream, as a click does.</summary>
    Public Sub ForceStream()
        OnUi(Sub() Raise(Main.cbxForceStream, "OnClick", EventArgs.Empty))
    End Sub

    ''' <summary>
    ''' With the pattern shown and Force Stream ticked, hands a listener to the body; then unticks
    ''' Force Stream and closes the pattern.
    ''' </summary>
    Public Sub Streaming(ByVal pattern As Form, ByVal body As Action(Of Multicast))
        Try
            Using group As New Multicast
                ForceStream()
                body(group)
            End Using
        Finally
            ForceStream()
            OnUi(Sub() pattern.Close())
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If UiThread.IsAlive Then Close()
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' A borderless, topmost form of four quadrants: red top left, green top right, blue bottom
    ''' left, yellow bottom right.
    ''' </summary>
    Public Shared Function Pattern(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Form
        Dim bmp As New Bitmap(w, h)
        Using g = Graphics.FromImage(bmp)
            g.FillRectangle(Brushes.Red, 0, 0, w \ 2, h \ 2)
            g.FillRectangle(Brushes.Lime, w \ 2, 0, w - w \ 2, h \ 2)
            g.FillRectangle(Brushes.Blue, 0, h \ 2, w \ 2, h - h \ 2)
            g.FillRectangle(Brushes.Yellow, w \ 2, h \ 2, w - w \ 2, h - h \ 2)
        End Using
        Dim f As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
            .TopMost = True, .ShowInTaskbar = False, .BackgroundImage = bmp, .BackgroundImageLayout = ImageLayout.None}
        f.Show()
        f.Bounds = New Rectangle(x, y, w, h)
        f.Refresh()
        Return f
    End Function
End Class

Public Module Wait
    ''' <summary>Polls until the value is something, or the seconds are up.</summary>
    Public Function WaitFor(Of T)(ByVal probe As Func(Of T), ByVal seconds As Double) As T
        Dim until = Now.AddSeconds(seconds)
        Do
            Dim value = probe()
            If value IsNot Nothing AndAlso Not value.Equals(False) Then Return value
            Thread.Sleep(50)
        Loop While Now < until
        Return Nothing
    End Function

    ''' <summary>Raises a control's own event handler, as Windows Forms does for user input.</summary>
    Public Sub Raise(ByVal c As Control, ByVal handler As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>The address the program's TCP server binds: the host name's first IPv4.</summary>
    Public Function HostAddress() As IPAddress
        Return Dns.GetHostEntry(Dns.GetHostName()).AddressList.First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
    End Function

    ''' <summary>The message type: PINF's at 20, MSEX's at 22.</summary>
    Public Function Kind(ByVal b As Byte()) As String
        If b Is Nothing OrElse b.Length < 26 Then Return ""
        Return Encoding.ASCII.GetString(b, If(Encoding.ASCII.GetString(b, 16, 4) = "PINF", 20, 22), 4)
    End Function

    ''' <summary>An RGB8 frame's pixel (x, y) as its three bytes; the bottom row comes first.</summary>
    Public Function Pixel(ByVal frame As Byte(), ByVal x As Integer, ByVal y As Integer) As Byte()
        Dim i = 38 + ((143 - y) * 144 + x) * 3
        Return New Byte() {frame(i), frame(i + 1), frame(i + 2)}
    End Function

    Public Function Width(ByVal frame As Byte()) As Integer
        Return frame(32) + frame(33) * 256
    End Function

    Public Function Height(ByVal frame As Byte()) As Integer
        Return frame(34) + frame(35) * 256
    End Function

    ''' <summary>An MSEX message as a console sends it: CITP header, MSEX 1.0, type, body.</summary>
    Public Function Msex(ByVal type As String, ParamArray body As Byte()) As Byte()
        Dim m As New List(Of Byte)(Encoding.ASCII.GetBytes("CITP"))
        m.AddRange({1, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0})
        m.AddRange(Encoding.ASCII.GetBytes("MSEX"))
        m.AddRange({1, 0})
        m.AddRange(Encoding.ASCII.GetBytes(type))
        m.AddRange(body)
        m(8) = CByte(m.Count)
        Return m.ToArray()
    End Function

    ''' <summary>RqSt for RGB8 144x144 at 10 fps, for the timeout in seconds.</summary>
    Public Function RqSt(ByVal timeout As Byte) As Byte()
        Return Msex("RqSt", 0, 0, 82, 71, 66, 56, 144, 0, 144, 0, 10, timeout)
    End Function
End Module

''' <summary>Listens to the CITP multicast group as a console does.</summary>
Public Class Multicast
    Implements IDisposable

    Private ReadOnly Group As IPAddress = IPAddress.Parse("224.0.0.180")
    Private ReadOnly Client As New UdpClient()
    Public From As IPEndPoint

    Public Sub New()
        Client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Client.Client.Bind(New IPEndPoint(Group, 4809))
        ' Joined on every adapter, since a sender bound to an adapter's address sends through it.
        For Each nic In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For Each a In nic.GetIPProperties().UnicastAddresses
                If a.Address.AddressFamily = AddressFamily.InterNetwork Then Client.JoinMulticastGroup(Group, a.Address)
            Next
        Next
        Client.Client.ReceiveTimeout = 200
    End Sub

    ''' <summary>The next message of the kind within the seconds, or Nothing.</summary>
    Public Function Receive(ByVal type As String, ByVal seconds As Double) As Byte()
        Dim until = Now.AddSeconds(seconds)
        While Now < until
            Try
                Dim b = Client.Receive(From)
                If Kind(b) = type Then Return b
            Catch ex As SocketException
            End Try
        End While
        Return Nothing
    End Function

    ''' <summary>A frame made after what came before: those already under way are passed over.</summary>
    Public Function Fresh(Optional ByVal seconds As Double = 5) As Byte()
        Count(0.5)
        Return Receive("StFr", seconds)
    End Function

    Public Function Count(ByVal seconds As Double) As Integer
        Dim n = 0
        Dim until = Now.AddSeconds(seconds)
        While Now < until
            If Receive("StFr", (until - Now).TotalSeconds) IsNot Nothing Then n += 1
        End While
        Return n
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class

''' <summary>A console's TCP connection to the program's CITP server.</summary>
Public Class CitpConsole
    Implements IDisposable

    Private ReadOnly Tcp As New TcpClient()

    Public Sub New(ByVal port As Integer)
        Tcp.Connect(HostAddress(), port)
        Tcp.NoDelay = True
        Tcp.ReceiveTimeout = 5000
    End Sub

    Public Sub Send(ByVal bytes As Byte())
        Tcp.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>One whole CITP message, by the size in its header.</summary>
    Public Function Read() As Byte()
        Dim m(19) As Byte
        Fill(m, 0)
        ReDim Preserve m(BitConverter.ToInt32(m, 8) - 1)
        Fill(m, 20)
        Return m
    End Function

    Private Sub Fill(ByVal m As Byte(), ByVal from As Integer)
        While from < m.Length
            Dim n = Tcp.GetStream().Read(m, from, m.Length - from)
            If n = 0 Then Throw New EndOfStreamException()
            from += n
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Tcp.Close()
    End Sub
End Class
