''' <summary>
''' The program as processes, started in a folder of their own.
''' </summary>
Public Class InstanceTests

    <Fact>
    Public Sub ASecondInstanceTakesTheNextPortAndItsOwnSettingsFile()
        Dim folder = Path.Combine(Path.GetTempPath(), "pbds" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The first process counts itself and reads 1config.ini, the second 2config.ini.
        File.WriteAllText(Path.Combine(folder, "1config.ini"), "Format=1" & vbCrLf & "Resize=False" & vbCrLf & "Width=64" & vbCrLf & "Height=32" & vbCrLf & "Adapter=Loopback Adapter" & vbCrLf)
        File.WriteAllText(Path.Combine(folder, "2config.ini"), "Format=1" & vbCrLf & "Resize=False" & vbCrLf & "Width=96" & vbCrLf & "Height=48" & vbCrLf)
        Dim instances As New List(Of Process)
        Try
            Using group As New Multicast
                For Each expected In {New With {.Index = 1, .Size = New Size(64, 32)}, New With {.Index = 2, .Size = New Size(96, 48)}}
                    instances.Add(Launch(folder))
                    Dim console As CitpConsole = WaitFor(Function() Connect(6931 + expected.Index), 30)
                    Using console
                        Assert.Equal(AscW(CStr(expected.Index)), CInt(console.Read()(26)))
                        console.Read()
                        console.Send(RqSt(2))
                        Assert.True(WaitFor(Function()
                                                Dim frame = group.Receive("StFr", 1)
                                                Return frame IsNot Nothing AndAlso New Size(Width(frame), Height(frame)) = expected.Size
                                            End Function, 5))
                    End Using
                Next
            End Using
        Finally
            For Each instance In instances
                instance.Kill()
                instance.WaitForExit()
            Next
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Where the machine's name does not resolve, the program still starts and announces itself
    ''' on the loopback adapter.
    ''' </summary>
    <Fact>
    Public Sub AMachineNameThatDoesNotResolveStillStartsOnLoopback()
        Dim folder = Path.Combine(Path.GetTempPath(), "pbds" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using group As New Multicast
            Dim instance = Launch(folder, nameResolves:=False)
            Try
                Assert.True(WaitFor(Function() group.Receive("PLoc", 1) IsNot Nothing AndAlso group.From.Address.Equals(IPAddress.Loopback), 30))
            Finally
                If Not instance.HasExited Then instance.Kill()
                instance.WaitForExit()
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Mono names another process after its runtime's file: so that each instance counts the
    ''' others, each runs on a copy of the runtime under the program's name. Where the name is not
    ''' to resolve, it runs with an empty hosts file (the tests' network has no name server).
    ''' </summary>
    Private Shared Function Launch(ByVal folder As String, Optional ByVal nameResolves As Boolean = True) As Process
        Dim runtime = Path.Combine(folder, "PB_Desktop_Streamer")
        If Not File.Exists(runtime) Then File.Copy(Process.GetCurrentProcess().MainModule.FileName, runtime)
        Dim exe = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PB_Desktop_Streamer.exe") & """"
        Dim start = If(nameResolves, New ProcessStartInfo(runtime, exe),
                       New ProcessStartInfo("unshare", "-m sh -c 'mount --bind /dev/null /etc/hosts && exec ""$0"" ""$1""' """ & runtime & """ " & exe))
        start.WorkingDirectory = folder
        start.UseShellExecute = False
        Return Process.Start(start)
    End Function

    Private Shared Function Connect(ByVal port As Integer) As CitpConsole
        Try
            Return New CitpConsole(port)
        Catch ex As SocketException
            Return Nothing
        End Try
    End Function
End Class
