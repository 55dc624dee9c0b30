''' <summary>
''' A form that draws its own Text in red at the top-left corner in its Font, and closes itself when
''' any key is pressed or a mouse button goes down.
''' </summary>
Public Class ErrorScreen

    Private Sub ErrorScreen_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Me.Close()
    End Sub

    Private Sub ErrorScreen_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Me.Close()
    End Sub

    Private Sub ErrorScreen_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.DrawString(Me.Text, Me.Font, System.Drawing.Brushes.Red, 0, 0)
    End Sub
End Class
