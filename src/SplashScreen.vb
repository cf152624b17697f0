''' <summary>
''' Centres the form on the primary screen as it loads: half the screen size minus half the form's
''' size.
''' </summary>
Public NotInheritable Class SplashScreen

    Private Sub SplashScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.Location = New Point( _
                    CInt((My.Computer.Screen.Bounds.Width / 2) - (Me.Width / 2)), _
                    CInt((My.Computer.Screen.Bounds.Height / 2) - (Me.Height / 2)))

    End Sub
End Class
