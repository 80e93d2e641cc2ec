Friend Class EpisodeThread
    Friend terminate As Boolean = False
    Friend stopall As Boolean = False
    Friend downloadInitiated As Boolean = False
    Friend autodownload As String = ""
    Friend dThread As DownloadThread = Nothing

    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal baseURL As String, ByVal downloadPath As String, ByVal resumeNextOnCompletion As Boolean, ByVal retries As Integer, ByVal debugmode As Boolean)
    End Sub

    Friend Sub updateEpisodeSource(ByVal streamID As String, ByVal pid As String, ByVal size As Int64)
    End Sub

    Friend Sub resumeDownload(ByVal streamID As String)
    End Sub

    Friend Sub pauseDownload(ByVal pause As Boolean)
    End Sub

    Friend Function getStatus(ByVal name As String) As String
        Return ""
    End Function
End Class
