' Stand-in for the third-party ActiveX skinning control AxWBOCXLib.AxWbocx, a renderer that
' cannot be had here. It is a plain Control that lets Main run: it holds the members Main calls,
' reads no licence key and draws nothing.
Namespace Global.AxWBOCXLib

    Public Class AxWbocx
        Inherits System.Windows.Forms.Control

        Public Sub SetWbHelp2Loc(ByVal path As String)
        End Sub

        Public Sub SetRootPathStr(ByVal path As String)
        End Sub

        Public Sub LoadUIS(ByVal uisFile As String)
        End Sub

        Public Sub UxThemeEmulation(ByVal enable As Boolean)
        End Sub

        Public Sub ForceSystemColours(ByVal force As Boolean)
        End Sub

        Public Sub SetVersionExpected(ByVal version As Integer)
        End Sub

        Public Sub InitWB()
        End Sub

        Public Sub DoWindow(ByVal hWnd As IntPtr)
        End Sub
    End Class

End Namespace
