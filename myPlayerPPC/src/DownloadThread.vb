''' <summary>
''' Downloads the episodes its EpisodeThread is asked for, one at a time, into the download folder:
''' the file continues from the bytes already on disk (an HTTP Range request) and the
''' &lt;id&gt;.xml beside it records its title, subtitle and size. A broken connection is tried
''' again up to retries times. It ends with its EpisodeThread (terminate or stopall).
''' </summary>
Friend Class DownloadThread
    Friend Event DownloadThreadExited(ByVal sender As Object, ByVal mythread As DownloadThread)

    Private _parent As myPlayerPPC
    Private _episodes As EpisodeThread

    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal episodes As EpisodeThread)
        _parent = parent
        _episodes = episodes
    End Sub

    Private Function stopping() As Boolean
        Return _episodes.terminate Or _episodes.stopall
    End Function

    Friend Sub execThread()
        Do While Not stopping()
            Dim ep As EpisodeThread.Episode = _episodes.nextDownload()
            If ep Is Nothing Then
                Thread.Sleep(200)
            Else
                Dim attempt As Integer = 0
                Do
                    Try
                        downloadEpisode(ep)
                        Exit Do
                    Catch ex As Exception
                        attempt += 1
                        If attempt > _episodes.retries Or stopping() Or ep.status <> "download" Then
                            ep.status = ""
                            Exit Do
                        End If
                        Thread.Sleep(2000)
                    End Try
                Loop
                Dim bytes As Long = _episodes.bytesOnDisk(ep)
                If ep.status = "download" Then ep.status = ""
                If stopping() Then Exit Do
                _episodes.reportDownload(ep, bytes)
                If bytes = ep.size Then _episodes.downloadComplete()
            End If
        Loop

        Try
            RaiseEvent DownloadThreadExited(Me, Me)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One transfer: returns when the file is complete or the episode is no longer "download";
    ''' throws when the connection fails or ends early.
    ''' </summary>
    Private Sub downloadEpisode(ByVal ep As EpisodeThread.Episode)
        Dim folder As String = _episodes.downloadPath
        If Not Directory.Exists(folder) Then
            ep.status = ""
            _parent.downloadLocationUnavailable(Me, EventArgs.Empty)
            Exit Sub
        End If

        If ep.url = "" Then
            Dim source As String = ep.source
            If source = "" Then source = ep.id
            ep.url = _parent.getDownloadURL(source, False)
            If ep.url = "" Then Throw New WebException("No download address for " & ep.id)
        End If

        Dim fileName As String = _episodes.episodeFile(ep)
        Dim offset As Long = _episodes.bytesOnDisk(ep)
        If ep.resumeBytes >= 0 And ep.resumeBytes < offset Then offset = ep.resumeBytes
        ' Any later transfer of this episode continues from the end of the file.
        ep.resumeBytes = -1
        If ep.size > 0 And offset >= ep.size Then Exit Sub

        Dim req As HttpWebRequest = WebRequest.Create(ep.url)
        If offset > 0 Then req.AddRange(offset)
        Dim res As HttpWebResponse = req.GetResponse
        Dim output As FileStream = Nothing
        Try
            If res.StatusCode <> HttpStatusCode.PartialContent Then offset = 0
            If ep.size <= 0 Then ep.size = offset + res.ContentLength
            Dim xmlFile As String = folder & "\" & ep.id & ".xml"
            If Not File.Exists(xmlFile) Then
                Dim title As String = ep.fileName
                Dim subtitle As String = ""
                If title.IndexOf(" - ") > -1 Then
                    subtitle = title.Substring(title.IndexOf(" - ") + 3)
                    title = title.Substring(0, title.IndexOf(" - "))
                End If
                Dim sw As New StreamWriter(xmlFile, False)
                sw.Write("<?xml version=""1.0""?>" & vbCrLf & "<episode>" & vbCrLf & "<title>" & title & "</title>" & vbCrLf & _
                         "<subtitle>" & subtitle & "</subtitle>" & vbCrLf & "<filesize>" & ep.size & "</filesize>" & vbCrLf & "</episode>" & vbCrLf)
                sw.Close()
            End If
            output = New FileStream(fileName, FileMode.OpenOrCreate, FileAccess.Write)
            output.SetLength(offset)
            output.Seek(offset, SeekOrigin.Begin)
            Dim input As Stream = res.GetResponseStream
            Dim buffer(32767) As Byte
            Dim reported As Long = offset
            Do
                Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Exit Do
                output.Write(buffer, 0, count)
                offset += count
                If ep.status <> "download" Or stopping() Then Exit Sub
                ' Progress is shown every 64 KB.
                If offset - reported >= 65536 Then
                    reported = offset
                    _episodes.reportDownload(ep, offset)
                End If
            Loop
        Finally
            If output IsNot Nothing Then output.Close()
            res.Close()
        End Try
        If offset < ep.size Then Throw New WebException("Download of " & ep.id & " ended at " & offset & " bytes")
    End Sub
End Class
