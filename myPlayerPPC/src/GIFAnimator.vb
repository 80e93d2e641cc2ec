''' <summary>
''' Plays the loading animation on a panel: img holds the frames side by side, each size pixels
''' square, drawn in turn every interval ms at (x, y) inside the panel, beginning after delay ms so
''' that a quick load shows no animation. The panel's own controls (the message label) stay.
''' </summary>
Friend Class GIFAnimator

    Private _panel As Panel = Nothing
    Private _img As Image = Nothing
    Private _size As Integer = 0
    Private _frame As Integer = 0
    Private _x As Integer = 0
    Private _y As Integer = 0
    Private WithEvents _timer As New System.Windows.Forms.Timer

    Friend Event ErrorMessage(ByVal sender As Object, ByVal msg As String)

    Friend Sub startAnimation(ByVal panel As Panel, ByVal msg As String, ByVal img As Image, ByVal size As Integer, ByVal interval As Integer, ByVal delay As Integer, ByVal x As Integer, ByVal y As Integer)
        Try
            stopAnimation()
            _panel = panel
            _img = img
            _size = size
            _frame = -1
            _x = x
            _y = y
            AddHandler _panel.Paint, AddressOf paintFrame
            _timer.Interval = delay
            _timer.Tag = interval
            _timer.Enabled = True
        Catch ex As Exception
            RaiseEvent ErrorMessage(Me, "ANIM:" & ex.ToString)
        End Try
    End Sub

    Friend Sub stopAnimation()
        _timer.Enabled = False
        If _panel IsNot Nothing Then
            RemoveHandler _panel.Paint, AddressOf paintFrame
            _panel.Invalidate()
            _panel = Nothing
        End If
    End Sub

    Private Sub nextFrame(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        _timer.Interval = CInt(_timer.Tag)
        _frame = (_frame + 1) Mod Math.Max(1, _img.Width \ _size)
        _panel.Invalidate()
    End Sub

    Private Sub paintFrame(ByVal sender As Object, ByVal e As PaintEventArgs)
        Try
            If _frame > -1 Then
                e.Graphics.DrawImage(_img, New Rectangle(_x, _y, _size, _size), New Rectangle(_frame * _size, 0, _size, _size), GraphicsUnit.Pixel)
            End If
        Catch ex As Exception
            stopAnimation()
            RaiseEvent ErrorMessage(Me, "ANIM:" & ex.ToString)
        End Try
    End Sub

End Class
