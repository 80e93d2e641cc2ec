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
End Class
