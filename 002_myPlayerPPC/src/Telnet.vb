Friend Class Telnet
    Friend Sub New(ByVal host As String, ByVal port As Integer)
    End Sub

    Friend Function writeCommand(ByVal command As String) As Boolean
        Return False
    End Function
End Class
