' Saves and restores X, Y, width, height, RGB, flip, resize, format, FPS and adapter settings in a
' per-instance key=value text file named by AppCount - 1 followed by config.ini. ReadConfig loads
' the whole file and passes each line to ParseConfig, which writes straight into fields and
' controls of PBDesktopStreamer.Main. WriteConfig rebuilds the file from those same members. The
' two must agree on key spelling, because reading relies on the "Key=" text.
Imports System.IO
Imports System.Text


Module RW_Settings

#Region "Read Config"

    Public Sub ReadConfig()

        ' A missing or unreadable file is swallowed by the Catch below, leaving every setting at
        ' its current value.
        Try

            Dim reader As StreamReader
            Dim Count As String

            ' An AppCount of 1 gives 0config.ini and 2 gives 1config.ini, a relative path in the
            ' current directory.
            Count = CStr(PBDesktopStreamer.Main.AppCount - 1)

            reader = My.Computer.FileSystem.OpenTextFileReader(Count & "config.ini")

            Dim file As String = reader.ReadToEnd()
            Dim strArr As String() = Nothing
            Dim str As String

            ' Split the string into an array of strings.
            strArr = file.Split(ControlChars.Cr)

            For Each str In strArr
                ParseConfig(str)
            Next str

            reader.Close()

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Keys are matched by substring, so one line can satisfy several checks: "FlipX=" also
    ''' contains "X=". Each branch converts on its own, and its Try swallows conversion and index
    ''' errors. Only the text between the first and second '=' becomes the value.
    ''' </summary>
    Private Sub ParseConfig(ByVal Line As String)

        If Line.Contains("X=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pWindowX = CInt(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("Y=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pWindowY = CInt(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("Width=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pWindowWidth = CInt(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("Height=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pWindowHeight = CInt(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("RGB=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                ' CBool reads the True or False text that WriteConfig writes.
                PBDesktopStreamer.Main.pisRGB = CBool(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("FlipX=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pFlipX = CBool(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("FlipY=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pFlipY = CBool(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("Resize=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pResize = CBool(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("Format=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                ' WriteConfig saves cmbMode.SelectedIndex under this key, which is read back here
                ' into pFormat.
                PBDesktopStreamer.Main.pFormat = CInt(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("FPS=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.pFPS = CInt(strArr(1))
            Catch

            End Try

        End If

        If Line.Contains("Adapter=") Then

            Try
                Dim strArr As String() = Nothing
                strArr = Line.Split(New [Char]() {"="c})
                PBDesktopStreamer.Main.cmbAdapter.Text = strArr(1)
            Catch

            End Try

        End If

    End Sub

#End Region

#Region "Write Config"

    ''' <summary>
    ''' Deletes the file and reopens it for append, so the file normally holds only the lines below.
    ''' If deletion fails, the error is shown and the lines are appended to the old content. Opening
    ''' and writing are unguarded, so their errors reach the caller.
    ''' </summary>
    Public Sub WriteConfig()

        Dim writer As StreamWriter
        Dim Count As String

        Count = CStr(PBDesktopStreamer.Main.AppCount - 1)

        If My.Computer.FileSystem.FileExists(Count & "config.ini") Then
            Try
                My.Computer.FileSystem.DeleteFile(Count & "config.ini")
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
        End If

        ' ASCII encoding turns characters outside ASCII, for example in an adapter name, into
        ' question marks.
        writer = My.Computer.FileSystem.OpenTextFileWriter(Count & "config.ini", True, System.Text.Encoding.ASCII)

        ' Booleans concatenate as True or False. Key order does not matter to ParseConfig.
        writer.Write("X=" & PBDesktopStreamer.Main.pWindowX & ControlChars.CrLf)
        writer.Write("Y=" & PBDesktopStreamer.Main.pWindowY & ControlChars.CrLf)
        writer.Write("Width=" & PBDesktopStreamer.Main.pWindowWidth & ControlChars.CrLf)
        writer.Write("Height=" & PBDesktopStreamer.Main.pWindowHeight & ControlChars.CrLf)
        writer.Write("RGB=" & PBDesktopStreamer.Main.pisRGB & ControlChars.CrLf)
        writer.Write("FlipX=" & PBDesktopStreamer.Main.pFlipX & ControlChars.CrLf)
        writer.Write("FlipY=" & PBDesktopStreamer.Main.pFlipY & ControlChars.CrLf)
        writer.Write("FPS=" & PBDesktopStreamer.Main.pFPS & ControlChars.CrLf)
        writer.Write("Resize=" & PBDesktopStreamer.Main.pResize & ControlChars.CrLf)
        writer.Write("Format=" & PBDesktopStreamer.Main.cmbMode.SelectedIndex & ControlChars.CrLf)
        writer.Write("Adapter=" & PBDesktopStreamer.Main.cmbAdapter.Text & ControlChars.CrLf)
        writer.Close()

    End Sub

#End Region

End Module
