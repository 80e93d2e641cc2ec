Partial Public Class myPlayerPPC
    Private Sub updateDownload(ByVal episode As String, ByVal bytescomplete As Long, ByVal totalbytes As Long)
    End Sub

    Private Sub initDownloadEpisode(ByVal episode As String, ByVal fileName As String, ByVal resumeBytes As Long, ByVal startNow As Boolean)
    End Sub

    Private Sub downloadLocationUnavailable(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Function requestDownloadViaSQL(ByVal streamID As String, ByVal title As String, ByVal subtitle As String, ByVal size As Int64) As String
        Return ""
    End Function
End Class
