''' <summary>
''' Its only constructor takes all four values.
''' </summary>
Public Class addChannel
    Friend name As String = ""
    Friend image As String = ""
    Friend stream As String = ""
    Friend info As String = ""

    ''' <summary>
    ''' Stores each argument unchanged, so passing Nothing replaces the empty-string defaults above.
    ''' </summary>
    Friend Sub New(ByVal _name As String, ByVal _image As String, ByVal _stream As String, ByVal _info As String)
        name = _name
        image = _image
        stream = _stream
        info = _info
    End Sub
End Class
