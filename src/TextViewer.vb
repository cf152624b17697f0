''' <summary>
''' On load, places the form by hand so it is centred over Main's window. It then clamps a negative
''' X or Y to zero, so the form cannot start past the left or top screen edge.
''' </summary>
Public Class TextViewer

    Private Sub TextViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        StartPosition = FormStartPosition.Manual
        Location = New Point(Main.Location.X + CInt(Main.Width / 2) - CInt(Width / 2), Main.Location.Y + CInt(Main.Height / 2) - CInt(Height / 2))

        If Location.X < 0 Then Location = New Point(0, Location.Y)
        If Location.Y < 0 Then Location = New Point(Location.X, 0)
    End Sub
End Class
