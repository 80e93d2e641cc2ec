Partial Public Class myPlayerPPC

    ''' <summary>
    ''' Hands an episode to the download queue, starting eThread first when there is none. reset
    ''' (after its file was deleted) retrieves it afresh; otherwise an episode already queued keeps
    ''' its state and is only shown again.
    ''' </summary>
    Private Sub initDownloadEpisode(ByVal episode As String, ByVal fileName As String, ByVal resumeBytes As Long, ByVal reset As Boolean)
        Try
            ' eThread is created only once, on the first call; every later call skips this block
            ' and just queues the episode on the existing thread.
            If eThread Is Nothing Then
                Dim retries As Integer = 0
                ' The thread gets 10 retries when auto reconnect is enabled and 0 otherwise.
                If _options.autoReconnect Then retries = 10
                eThread = New EpisodeThread
                ' Both handlers are attached before the worker starts, so events raised while the
                ' first episode is being processed already reach this form.
                AddHandler eThread.UpdateDownload, AddressOf updateDownloadEvent
                AddHandler eThread.EpisodeThreadExited, AddressOf episodeThreadExitedEvent
                eThread.initThread(Me, _baseURL, _options.downloadPath, _options.resumeNextOnCompletion, retries, _options.debugmode)
                ' execThread runs on its own background thread, which does not keep the process
                ' alive once the form has closed.
                Dim worker As New Thread(New ThreadStart(AddressOf eThread.execThread))
                worker.IsBackground = True
                worker.Start()
            End If
            ' Runs whether the thread was just created or already running.
            eThread.addEpisode(episode, fileName, resumeBytes, reset)
        Catch ex As Exception
            ' A failure while starting the thread or queuing the episode is shown to the user with
            ' its full exception text instead of being passed to the caller.
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows an episode's download state: on its info panel (download or pause button, the
    ''' labels, View and Delete once complete) and on its progress bar in the list. A total of 0
    ''' means the episode cannot be downloaded.
    ''' </summary>
    Private Sub updateDownload(ByVal episode As String, ByVal bytescomplete As Long, ByVal totalbytes As Long)
        Try
            Dim status As String = ""
            ' With no thread the status stays empty, so an incomplete episode falls through to the
            ' "Download high quality version" text and the download button.
            If Not eThread Is Nothing Then status = eThread.getStatus(episode)

            ' The info panel's Tag has the form "episode/<id>", so a Tag of "episode/42" is
            ' updated only for episode "42".
            If Not _infoPanel Is Nothing AndAlso Not _infoPanel.Tag Is Nothing AndAlso _infoPanel.Tag.ToString.Replace("episode/", "") = episode Then
                ' Maps names to controls one level inside each child Panel of the info panel;
                ' unnamed controls are skipped, and a repeated name keeps the last control found.
                Dim c As New Hashtable
                For Each ctrl As Control In _infoPanel.Controls
                    If TypeOf (ctrl) Is Panel Then
                        For Each innercontrol As Control In ctrl.Controls
                            If innercontrol.Name <> "" Then c(innercontrol.Name) = innercontrol
                        Next
                    End If
                Next
                ' Exit Sub leaves the whole method, so the list's progress bar below is not
                ' updated on this call either.
                If c("download_label") Is Nothing Or c("download_status") Is Nothing Then Exit Sub
                Dim downloadLabel As Label = CType(c("download_label"), Label)
                Dim downloadStatus As Label = CType(c("download_status"), Label)

                CType(c("retrieving_label"), Control).Visible = (status = "retrieve")
                CType(c("unavailable_label"), Control).Visible = (status <> "retrieve" And totalbytes <= 0)
                ' Retrieving takes precedence over unavailable, and the normal download display is
                ' used only when neither applies.
                If status = "retrieve" Then
                    CType(c("retrieving_label"), Control).BringToFront()
                ElseIf totalbytes <= 0 Then
                    CType(c("unavailable_label"), Control).BringToFront()
                Else
                    If bytescomplete >= totalbytes Then
                        downloadLabel.Text = "This episode is on your device"
                        downloadStatus.Text = "File size: " & formatKiloBytes(CStr(totalbytes)) & " KB"
                        For Each name As String In New String() {"view_label", "delete_label"}
                            If Not c(name) Is Nothing Then
                                CType(c(name), Control).Visible = True
                                CType(c(name), Control).BringToFront()
                            End If
                        Next
                        If Not c("delete_label") Is Nothing Then
                            ' The delete label's Tag keeps its text before the first "|" and gets
                            ' the episode and size after it: "del|x|" becomes "del|42|1048576|"
                            ' for episode 42 of 1048576 bytes. A Tag without "|" makes Substring
                            ' throw, which the Catch reports.
                            Dim ltag As String = CType(c("delete_label"), Control).Tag.ToString
                            CType(c("delete_label"), Control).Tag = ltag.Substring(0, ltag.IndexOf("|")) & "|" & episode & "|" & CStr(totalbytes) & "|"
                        End If
                    ElseIf status = "download" Then
                        downloadLabel.Text = "Downloading ..."
                    ElseIf status = "pending" Then
                        downloadLabel.Text = "Download pending"
                    Else
                        downloadLabel.Text = "Download high quality version"
                    End If
                    ' A finished download is skipped here because its file-size text was already
                    ' set above; a partial one shows "done of total KB" and a zero count shows the
                    ' file size.
                    If bytescomplete > 0 And bytescomplete < totalbytes Then
                        downloadStatus.Text = formatKiloBytes(CStr(bytescomplete)) & " of " & formatKiloBytes(CStr(totalbytes)) & " KB"
                    ElseIf bytescomplete = 0 Then
                        downloadStatus.Text = "File size: " & formatKiloBytes(CStr(totalbytes)) & " KB"
                    End If
                    ' The pause and download buttons are stacked, and bringing one to the front
                    ' chooses which is seen. Pause is shown only while the episode is actively
                    ' downloading and incomplete.
                    If status = "download" And bytescomplete < totalbytes Then
                        CType(c("pause_button"), Control).BringToFront()
                    Else
                        CType(c("download_button"), Control).BringToFront()
                    End If
                    ' The labels are raised last so they stay above the buttons just reordered.
                    downloadLabel.BringToFront()
                    downloadStatus.BringToFront()
                End If
            End If

            ' The progress bar of the episode's row in the list, drawn as loadPage draws it.
            If Not mypanel Is Nothing And totalbytes > 0 Then
                ' The frame is found by the prefix "progressbar_<episode>_". The trailing
                ' underscore stops episode 4 from matching episode 42's frame, and the bar itself
                ' is matched by its exact name.
                Dim frame As PictureBox = Nothing
                Dim bar As PictureBox = Nothing
                For Each ctrl As Control In mypanel.Controls
                    If TypeOf (ctrl) Is PictureBox Then
                        If ctrl.Name.StartsWith("progressbar_" & episode & "_") Then frame = CType(ctrl, PictureBox)
                        If ctrl.Name = "downloading_" & episode Then bar = CType(ctrl, PictureBox)
                    End If
                Next
                If Not frame Is Nothing Then
                    ' Gives the percentage rounded up, so any progress shows at least one unit: 1
                    ' of 300 bytes gives 1, and 150 of 300 gives 50.
                    Dim progressWidth As Integer = Math.Ceiling(bytescomplete / totalbytes * 100)
                    ' The bar is created on the first update with progress above zero, so at 0%
                    ' only the empty frame is drawn.
                    If bar Is Nothing And progressWidth > 0 Then
                        Dim rm As New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))
                        bar = New PictureBox
                        bar.Name = "downloading_" & episode
                        bar.Tag = episode
                        bar.Image = New Bitmap(CType(rm.GetObject("progress"), Image))
                        ' Places the bar inside the frame's border: at scaleX 2 and scaleY 2 it
                        ' sits 7 pixels right of the frame and 6 pixels down.
                        bar.Location = New Point(frame.Location.X + 3 * scaleX + 1 * (scaleX - 1), frame.Location.Y + 3 * scaleY)
                        mypanel.Controls.Add(bar)
                    End If
                    If Not bar Is Nothing And progressWidth > 0 Then
                        ' Width is the percentage times scaleX minus 2*(scaleX-1), and height is
                        ' 3*scaleY minus (scaleY-1). At scale 1, 50% gives 50x3; at scale 2, 100%
                        ' gives 198x5.
                        bar.Size = New Size(progressWidth * scaleX - 2 * (scaleX - 1), 3 * scaleY - 1 * (scaleY - 1))
                        ' klist gets both the frame and the bar before the panel is invalidated,
                        ' so the repaint uses their current images.
                        If Not klist Is Nothing Then
                            klist.updateImage(frame)
                            klist.updateImage(bar)
                        End If
                        mypanel.Invalidate()
                    End If
                End If
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to prepare an episode for download (as requestStreamViaSQL does for a
    ''' stream) and returns the id of the prepared copy, or "" after telling the user why not.
    ''' </summary>
    Private Function requestDownloadViaSQL(ByVal streamID As String, ByVal title As String, ByVal subtitle As String, ByVal size As Int64) As String
        ' pid stays "" on every failure path, which is how the caller tells a failure from a
        ' prepared copy.
        Dim pid As String = ""
        Dim reader As IO.StreamReader = Nothing
        Try
            'Check connection with server
            Dim myurl As String = "http://203.0.113.10/content.aspx?streamsize=none"
            Dim request As Net.HttpWebRequest = Net.WebRequest.Create(myurl)
            Dim response As Net.HttpWebResponse = request.GetResponse
            reader = New IO.StreamReader(response.GetResponseStream)
            Dim html As String = reader.ReadToEnd
            reader.Close()
            response.Close()

            If html.IndexOf("myPlayer content") > -1 Then
                'submit request for download
                Dim msg As String = ("[dwn]-" & streamID & "|" & title & "|" & subtitle & "|" & size).Replace("&", "[amp]")
                myurl = "http://www.vendor.example/Comm/appcomm.aspx?device=" & encryptDeviceGuid() & "&msg=" & msg
                request = Net.WebRequest.Create(myurl)
                response = request.GetResponse
                reader = New IO.StreamReader(response.GetResponseStream)
                html = reader.ReadToEnd
                reader.Close()
                response.Close()

                ' "[success=" is 9 characters long, so a reply of "[success=123]" yields comm id
                ' 123.
                If html.IndexOf("[success=") > -1 Then
                    html = html.Substring(html.IndexOf("[success=") + 9)
                    Dim commId As Integer = Integer.Parse(html.Substring(0, html.IndexOf("]")))
                    ' Starting at -1 makes the loop poll at least once.
                    Dim processed As Integer = -1
                    Dim counter As Integer = 0
                    Dim html2 As String = ""
                    'Loop every 3.5 seconds until message is returned
                    Do While (processed < 1 Or processed = 7) And counter < 8 And html2.IndexOf("[no comm id]") = -1
                        myurl = "http://www.vendor.example/Comm/appcomm.aspx?device=" & encryptDeviceGuid() & "&msg=[checkId~" & commId & "]"
                        request = Net.WebRequest.Create(myurl)
                        response = request.GetResponse
                        reader = New IO.StreamReader(response.GetResponseStream)
                        html2 = reader.ReadToEnd
                        reader.Close()
                        response.Close()
                        If html2.IndexOf("[processed=") > -1 Then
                            ' "[processed=" is 11 characters long, so "[processed=1|pid=abc]"
                            ' gives status 1 and pid "abc".
                            Dim answer As String = html2.Substring(html2.IndexOf("[processed=") + 11)
                            processed = Integer.Parse(answer.Substring(0, answer.IndexOf("|")))
                            ' A pid is taken only with status 1 or 8; other statuses leave it
                            ' empty.
                            If (processed = 1 Or processed = 8) And answer.IndexOf("|pid=") > -1 Then
                                pid = answer.Substring(answer.IndexOf("|pid=") + 5)
                                pid = pid.Substring(0, pid.IndexOf("]"))
                            End If
                        End If
                        ' The sleep happens only while the status still keeps the loop going, so a
                        ' final answer returns at once.
                        If processed < 1 Or processed = 7 Then
                            Thread.Sleep(3500)
                        End If
                        counter += 1
                    Loop

                    If pid = "" Then
                        ' Statuses 2 and 9 mean the server is full. Any other ending without a
                        ' pid, including running out of polls, is reported as no response.
                        If processed = 2 Or processed = 9 Then
                            showInfo("Unable to initialise the download, the myPlayer server is currently full." & vbCrLf & vbCrLf & "Please try again later.", "Service Unavailable")
                        Else
                            showInfo("The myPlayer server did not respond to the download request. Make sure your device has an active Internet connection." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists.", "No Server Response")
                        End If
                    End If
                Else
                    ' No success marker in the reply means the request was not accepted, and the
                    ' message shows the stream id.
                    showInfo("The download failed to initialise on the myPlayer server, the episode could not be authorised." & vbCrLf & vbCrLf & streamID, "Authorisation Failed")
                End If
            Else
                showInfo("Failed to connect to the myPlayer server. Make sure your device has an active Internet connection." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists.", "Connection Failure")
            End If
        Catch ex As Exception
            ' Any exception, whether a network error or a reply that fails to parse, is reported
            ' as a connection failure and leaves pid empty.
            showInfo("Failed to connect to the myPlayer server. Make sure your device has an active Internet connection." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists.", "Connection Failure")
        Finally
            ' Closes the last reader in case an exception skipped its Close call above.
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
        Return pid
    End Function

    ''' <summary>
    ''' The download folder cannot be reached: like showDownloadLibrary, this closes the info panel
    ''' and opens the library settings, where the folder is shown as unavailable and another can be
    ''' chosen. Download threads call it too.
    ''' </summary>
    Friend Sub downloadLocationUnavailable(ByVal sender As Object, ByVal e As EventArgs)
        ' Download threads call this method, so the call is moved to the UI thread. Invoke blocks
        ' the calling thread until the info panel is closed and the settings are shown.
        If Me.InvokeRequired Then
            Me.Invoke(New downloadLocationUnavailableDelegate(AddressOf downloadLocationUnavailable), New Object() {sender, e})
        Else
            ' The info panel is closed before the library settings are opened.
            closeInfo(sender, e)
            showLibrarySettings(sender, e)
        End If
    End Sub

End Class
