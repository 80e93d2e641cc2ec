Friend Class TextBoxList
    Inherits Form
    Friend selectedTextValue As String = ""

    Friend Sub initDialog(ByVal items As ArrayList, ByVal fontSize As Integer, ByVal scaleX As Integer, ByVal scaleY As Integer, ByVal assemblyName As String, ByVal align As HorizontalAlignment)
    End Sub
End Class
