''' <summary>
''' The pick list that stands in for a combo box on VGA screens: one read-only text box a choice,
''' in the same DimGray and Silver as the option boxes. Tapping a box, or Enter on it, puts its
''' text in selectedTextValue and closes the list; a choice must be made to leave it.
''' </summary>
Friend Class TextBoxList
    Inherits Form
    Friend selectedTextValue As String = ""

    Friend Sub initDialog(ByVal items As ArrayList, ByVal fontSize As Integer, ByVal scaleX As Integer, ByVal scaleY As Integer, ByVal assemblyName As String, ByVal align As HorizontalAlignment)
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        BackColor = Color.LightGray
        AutoScroll = True

        Dim font As New Font("Tahoma", fontSize, FontStyle.Bold)
        Dim width As Integer = 206 * scaleX
        Dim y As Integer = 4 * scaleY
        For Each item As Object In items
            Dim tb As New TextBox
            tb.Text = item.ToString
            tb.Font = font
            tb.ReadOnly = True
            tb.Multiline = True
            tb.BorderStyle = BorderStyle.None
            tb.BackColor = Color.DimGray
            tb.ForeColor = Color.Silver
            tb.TextAlign = align
            tb.Location = New Point(4 * scaleX, y)
            tb.Size = New Size(width, TextRenderer.MeasureText(tb.Text, font, New Size(width, 0), TextFormatFlags.WordBreak).Height + 8 * scaleY)
            AddHandler tb.Click, AddressOf itemChosen
            AddHandler tb.KeyDown, AddressOf itemKey
            Controls.Add(tb)
            y += tb.Height + 4 * scaleY
        Next

        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        ClientSize = New Size(width + 8 * scaleX + SystemInformation.VerticalScrollBarWidth, Math.Min(y, area.Height - 40))
        Location = New Point(area.X + Math.Max(0, (area.Width - Width) \ 2), area.Y + Math.Max(0, (area.Height - Height) \ 2))
    End Sub

    Private Sub itemKey(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then itemChosen(sender, e)
    End Sub

    Private Sub itemChosen(ByVal sender As Object, ByVal e As EventArgs)
        selectedTextValue = CType(sender, TextBox).Text
        Close()
    End Sub
End Class
