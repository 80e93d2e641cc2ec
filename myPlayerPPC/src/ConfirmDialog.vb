''' <summary>
''' A small Yes/No question over the program: a bold title, the question and two buttons. Callers
''' set the texts and may move YesButton or hide NoButton before ShowDialog, in the unscaled
''' 240-pixel layout below; Load scales it by scaleX/scaleY, sets the fonts from fontSize and
''' centres the dialog on the screen size given. result is "yes" or "no" after a button.
''' </summary>
Friend Class ConfirmDialog
    Inherits Form
    Friend fontSize As Integer = 8
    Friend screenHeight As Integer = 320
    Friend screenWidth As Integer = 240
    Friend scaleX As Integer = 1
    Friend scaleY As Integer = 1
    Friend QueryTitle As New Label
    Friend QueryText As New Label
    Friend YesButton As New Button
    Friend NoButton As New Button
    Friend result As String = ""

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        BackColor = Color.LightGray
        ClientSize = New Size(200, 124)

        QueryTitle.Text = "Confirm"
        QueryTitle.Location = New Point(8, 8)
        QueryTitle.Size = New Size(184, 18)
        QueryText.Location = New Point(8, 30)
        QueryText.Size = New Size(184, 56)

        ' Side by side and centred together; a caller hiding NoButton moves YesButton 38 right,
        ' which centres it alone.
        YesButton.Text = "Yes"
        YesButton.Location = New Point(26, 92)
        YesButton.Size = New Size(70, 24)
        NoButton.Text = "No"
        NoButton.Location = New Point(104, 92)
        NoButton.Size = New Size(70, 24)
        AddHandler YesButton.Click, AddressOf buttonClick
        AddHandler NoButton.Click, AddressOf buttonClick

        Controls.AddRange(New Control() {QueryTitle, QueryText, YesButton, NoButton})
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Scale(New SizeF(scaleX, scaleY))
        QueryTitle.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
        QueryText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        YesButton.Font = QueryText.Font
        NoButton.Font = QueryText.Font
        Location = New Point(Math.Max(0, (screenWidth - Width) \ 2), Math.Max(0, (screenHeight - Height) \ 2))
        MyBase.OnLoad(e)
    End Sub

    Private Sub buttonClick(ByVal sender As Object, ByVal e As EventArgs)
        If sender Is YesButton Then result = "yes" Else result = "no"
        Close()
    End Sub
End Class
