Imports System.Drawing
Imports System.Windows.Forms
Public Class WindowSelection

    Public SStart As Point
    Public SSize As Size
    Dim m_mousedown As Boolean

    ''' <summary>
    ''' Pressing the mouse starts the drag at the pointer.
    ''' </summary>
    Private Sub WindowSelection_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        SStart = e.Location
        m_mousedown = True
    End Sub

    ''' <summary>
    ''' While the mouse is pressed, the size follows the pointer and the outline is repainted.
    ''' </summary>
    Private Sub WindowSelection_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If m_mousedown Then
            SSize = New Size(e.X - SStart.X, e.Y - SStart.Y)
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Copies the dragged rectangle into Main's boxes and X/Y fields before SetResizeRegion runs, then
    ''' clears m_mousedown so later paints draw nothing. Width and height reach Main only through the
    ''' boxes, whose handlers refuse less than 2 (a click without a drag, a drag up or to the left).
    ''' </summary>
    Private Sub WindowSelection_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Me.Hide()
        Main.txtX.Text = SStart.X
        Main.pWindowX = SStart.X

        Main.txtY.Text = SStart.Y
        Main.pWindowY = SStart.Y

        Main.txtW.Text = SSize.Width

        Main.txtH.Text = SSize.Height

        Main.SetResizeRegion()
        m_mousedown = False

    End Sub


    ''' <summary>
    ''' The outline is drawn only while m_mousedown is set.
    ''' </summary>
    Private Sub WindowSelection_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If m_mousedown Then
            Using outline As New Pen(Color.RoyalBlue, 3)
                e.Graphics.DrawRectangle(outline, SStart.X, SStart.Y, SSize.Width, SSize.Height)
            End Using
        End If
    End Sub
End Class
