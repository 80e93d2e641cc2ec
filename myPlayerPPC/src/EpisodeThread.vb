''' <summary>
''' The download queue behind the form's eThread. Each episode handed in (by the info panel or by
''' the resume at start-up) is first retrieved: its download address and size. It then waits
''' until it is asked for (resumeDownload, or autodownload), and dThread downloads the episodes
''' asked for one at a time. getStatus tells "retrieve", "pending", "download" or "" (waiting).
''' </summary>
Friend Class EpisodeThread
    Friend terminate As Boolean = False
    Friend stopall As Boolean = False
    Friend downloadInitiated As Boolean = False
    Friend autodownload As String = ""
    Friend dThread As DownloadThread = Nothing

    Friend Event UpdateDownload(ByVal sender As Object, ByVal episode As String, ByVal bytescomplete As Long, ByVal totalbytes As Long)
    Friend Event EpisodeThreadExited(ByVal sender As Object, ByVal mythread As EpisodeThread)

    ''' <summary>One queued episode: the file is downloadPath\fileName + ext.</summary>
    Friend Class Episode
        Friend id As String = ""
        Friend fileName As String = ""
        Friend source As String = ""
        Friend url As String = ""
        Friend ext As String = ".mp4"
        Friend size As Long = 0
        ' Where the next transfer starts; -1 means at the end of the file on disk.
        Friend resumeBytes As Long = 0
        Friend status As String = "retrieve"
        Friend requested As Boolean = False
        Friend refresh As Boolean = False
    End Class

    Private _parent As myPlayerPPC
    Friend downloadPath As String = ""
    Private _resumeNextOnCompletion As Boolean = False
    Friend retries As Integer = 0
    Private _episodes As New ArrayList
    Private _autostarted As String = ""

    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal baseURL As String, ByVal downloadPath As String, ByVal resumeNextOnCompletion As Boolean, ByVal retries As Integer, ByVal debugmode As Boolean)
        _parent = parent
        Me.downloadPath = downloadPath
        _resumeNextOnCompletion = resumeNextOnCompletion
        Me.retries = retries
    End Sub

    ''' <summary>
    ''' Queues an episode for retrieval. One already queued is left as it is and only shown again,
    ''' unless reset (its file was deleted), which retrieves it afresh from byte 0.
    ''' </summary>
    Friend Sub addEpisode(ByVal id As String, ByVal fileName As String, ByVal resumeBytes As Long, ByVal reset As Boolean)
        SyncLock _episodes
            Dim ep As Episode = findEpisode(id)
            If ep Is Nothing Then
                ep = New Episode
                ep.id = id
                _episodes.Add(ep)
            ElseIf Not reset Then
                ep.refresh = True
                Exit Sub
            End If
            ep.fileName = fileName.Replace(".mov", "").Replace(".mp4", "").Replace(".mp3", "")
            ep.resumeBytes = resumeBytes
            ep.status = "retrieve"
            ep.requested = False
        End SyncLock
    End Sub

    ''' <summary>The episode is downloaded from the source the server prepared (pid).</summary>
    Friend Sub updateEpisodeSource(ByVal streamID As String, ByVal pid As String, ByVal size As Int64)
        SyncLock _episodes
            Dim ep As Episode = findEpisode(streamID)
            If ep Is Nothing Then Exit Sub
            ep.source = pid
            ep.url = ""
            If ep.size <= 0 Then ep.size = size
        End SyncLock
    End Sub

    ''' <summary>Asks for the episode: it is downloaded once the current download is done.</summary>
    Friend Sub resumeDownload(ByVal streamID As String)
        SyncLock _episodes
            Dim ep As Episode = findEpisode(streamID)
            If ep Is Nothing Then Exit Sub
            If ep.status = "retrieve" Then
                ep.requested = True
            ElseIf ep.status = "" Then
                ep.status = "pending"
            End If
            downloadInitiated = True
        End SyncLock
    End Sub

    ''' <summary>Pauses the episode downloading now; it keeps the bytes it has.</summary>
    Friend Sub pauseDownload(ByVal pause As Boolean)
        SyncLock _episodes
            For Each ep As Episode In _episodes
                If ep.status = "download" And pause Then ep.status = ""
            Next
        End SyncLock
    End Sub

    Friend Function getStatus(ByVal name As String) As String
        SyncLock _episodes
            Dim ep As Episode = findEpisode(name)
            If ep Is Nothing Then Return ""
            Return ep.status
        End SyncLock
    End Function

    Private Function findEpisode(ByVal id As String) As Episode
        For Each ep As Episode In _episodes
            If ep.id = id Then Return ep
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' For dThread: the episode downloading, else the first one asked for, now downloading.
    ''' Nothing when none is asked for.
    ''' </summary>
    Friend Function nextDownload() As Episode
        SyncLock _episodes
            For Each ep As Episode In _episodes
                If ep.status = "download" Then Return ep
            Next
            For Each ep As Episode In _episodes
                If ep.status = "pending" Then
                    ep.status = "download"
                    Return ep
                End If
            Next
            downloadInitiated = False
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' After a download completes, with resumeNextOnCompletion the next part-downloaded episode
    ''' waiting in the queue is asked for.
    ''' </summary>
    Friend Sub downloadComplete()
        If Not _resumeNextOnCompletion Then Exit Sub
        SyncLock _episodes
            For Each ep As Episode In _episodes
                If ep.status = "pending" Then Exit Sub
            Next
            For Each ep As Episode In _episodes
                Dim bytes As Long = bytesOnDisk(ep)
                If ep.status = "" And bytes > 0 And bytes < ep.size Then
                    ep.status = "pending"
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>The file of the episode in the download folder, with the first extension found.</summary>
    Friend Function episodeFile(ByVal ep As Episode) As String
        For Each ext As String In New String() {".mov", ".mp4", ".mp3"}
            If File.Exists(downloadPath & "\" & ep.fileName & ext) Then Return downloadPath & "\" & ep.fileName & ext
        Next
        Return downloadPath & "\" & ep.fileName & ep.ext
    End Function

    Friend Function bytesOnDisk(ByVal ep As Episode) As Long
        Dim path As String = episodeFile(ep)
        If File.Exists(path) Then Return New FileInfo(path).Length
        Return 0
    End Function

    ''' <summary>Gets the episode's download address and its size from the server.</summary>
    Private Sub retrieve(ByVal ep As Episode)
        Dim url As String = _parent.getDownloadURL(ep.id, True)
        Dim size As Long = 0
        If url <> "" Then
            Try
                Dim req As HttpWebRequest = WebRequest.Create(url)
                req.Method = "HEAD"
                Dim res As HttpWebResponse = req.GetResponse
                size = res.ContentLength
                res.Close()
            Catch ex As Exception
            End Try
        End If
        SyncLock _episodes
            ep.url = url
            If size > 0 Then ep.size = size
            Dim ext As String = Path.GetExtension(url.Split("?"c)(0)).ToLower
            If ext = ".mov" Or ext = ".mp3" Then ep.ext = ext
            ep.status = ""
            If ep.requested And ep.size > 0 Then ep.status = "pending"
        End SyncLock
    End Sub

    Friend Sub reportDownload(ByVal ep As Episode, ByVal bytescomplete As Long)
        Try
            RaiseEvent UpdateDownload(Me, ep.id, bytescomplete, ep.size)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Retrieves the episodes queued, shows them again when asked, starts autodownload once it is
    ''' retrieved, and runs dThread, until terminate or stopall.
    ''' </summary>
    Friend Sub execThread()
        dThread = New DownloadThread
        dThread.initThread(_parent, Me)
        AddHandler dThread.DownloadThreadExited, AddressOf _parent.downloadThreadExitedEvent
        Dim worker As New Thread(New ThreadStart(AddressOf dThread.execThread))
        worker.IsBackground = True
        worker.Start()

        Do While Not terminate And Not stopall
            Dim next_ep As Episode = Nothing
            SyncLock _episodes
                For Each ep As Episode In _episodes
                    If ep.status = "retrieve" Or ep.refresh Then
                        next_ep = ep
                        Exit For
                    End If
                Next
                If autodownload <> _autostarted Then
                    Dim ep As Episode = findEpisode(autodownload)
                    If ep IsNot Nothing AndAlso ep.status <> "retrieve" Then
                        If ep.status = "" And ep.size > 0 Then
                            ep.status = "pending"
                            downloadInitiated = True
                        End If
                        _autostarted = autodownload
                    End If
                End If
            End SyncLock

            If next_ep Is Nothing Then
                Thread.Sleep(200)
            Else
                If next_ep.status = "retrieve" Then retrieve(next_ep)
                next_ep.refresh = False
                reportDownload(next_ep, bytesOnDisk(next_ep))
            End If
        Loop

        Try
            RaiseEvent EpisodeThreadExited(Me, Me)
        Catch ex As Exception
        End Try
    End Sub
End Class
