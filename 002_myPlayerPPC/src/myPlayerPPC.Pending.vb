Partial Public Class myPlayerPPC
    Private Sub processStream(ByVal streamlink As String)
    End Sub

    Friend Function downloadHighStream(ByVal channel As String) As Boolean
        Return False
    End Function

    Private Sub setTVCLogin()
    End Sub
End Class
