Partial Public Class myPlayerPPC

    ''' <summary>
    ''' Takes what a StreamingThread or the library hands on: "" when no stream could be had,
    ''' "[update_mandatory]" when the server wants a newer version, else the link (a URL or a quoted
    ''' file path) that the player of the current page is started with, "%link%" in its arguments
    ''' standing for the link. With playerpref "default" the shell's association opens the link.
    ''' </summary>
    Private Sub processStream(ByVal streamlink As String)
        Try
            _gifAnimator.stopAnimation()
            _loadingPanel.Visible = False
            _loadingPanel.Invalidate()
            mypanel.Enabled = True

            If streamlink = "[update_mandatory]" Then
                _updateMandatory = True
                disableApplication()
                showAbout()
            ElseIf streamlink = "" Then
                'the stream thread has mostly told why already
                If _infoPanel Is Nothing Then showError(_applicationName & " was unable to access the media stream requested.")
            Else
                Dim player As New Process
                If _options.playerPref = "default" Then
                    player.StartInfo.UseShellExecute = True
                    player.StartInfo.FileName = streamlink
                Else
                    player.StartInfo.UseShellExecute = _options.shellexecute
                    player.StartInfo.FileName = getPlayerSetting(False)
                    player.StartInfo.Arguments = getPlayerArguments().Replace("%link%", streamlink)
                End If
                player.Start()
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The arguments that go with the player getPlayerSetting chooses, by the same rules.
    ''' </summary>
    Private Function getPlayerArguments() As String
        Dim args As String = _options.cmdlineArgs
        If _options.playerPref = "custom" Then
            If _baseURL.IndexOf(urlLiveHDTV) > -1 And _baseURL.IndexOf(urlLiveTV) = -1 Then
                If _options.defaultStreamDTV = "hd" Then args = _options.rtmp_cmdlineArgs Else args = _options.tv_cmdlineArgs
            ElseIf _baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.StartsWith("http://www.todaypda.com/") Then
                args = _options.tv_cmdlineArgs
            ElseIf _baseURL.IndexOf(urlLiveRadio) > -1 Then
                args = _options.radio_cmdlineArgs
            End If
        End If
        Return args
    End Function

    ''' <summary>
    ''' Digital TV: channel is "NAME_NUMBER" of a Digital TV row. Opens a session on the TV site
    ''' and starts the BufferThread that appends the channel's live segments to
    ''' "&lt;download folder&gt;\&lt;name&gt;.mps" (or finds its rtsp stream), which the stream thread then
    ''' polls. False when no buffer could be started.
    ''' </summary>
    Friend Function downloadHighStream(ByVal channel As String) As Boolean
        Try
            If Not Directory.Exists(_options.downloadPath) Then Return False
            If Not bThread Is Nothing Then bThread.terminate = True

            Dim name As String = channel.Substring(0, channel.LastIndexOf("_"))
            Dim number As Integer = Integer.Parse(channel.Substring(channel.LastIndexOf("_") + 1))
            Try
                'a new buffer starts empty
                File.Delete(_options.downloadPath & "\" & name.ToLower & ".mps")
            Catch ex As Exception
            End Try

            setTVCLogin()
            Dim session As String = httpRequest("http://m.tvcatchup.com/", "GET", useragentBrowse, "")
            Dim androidAgent As String = "Mozilla/5.0 (Linux; U; Android 2.1-update1; en-gb; Desire_A8181 Build/ERE27) AppleWebKit/530.17 (KHTML, like Gecko) Version/4.0 Mobile Safari/530.17"

            bThread = New BufferThread
            bThread.initThread(Me.Name, _options.debugmode, _options.debugpublic, _deviceGuid, _options.downloadPath, _
                               useragentBrowse, androidAgent, siteuser, sitepwd, "", _
                               getCookie(session, "PHPSESSID"), getCookie(session, "SERVERID"), "", "", _
                               name, "http://m.tvcatchup.com/?c=" & number & "&quality=unknown", _options.defaultStreamDTV, number)
            Dim bufferProcess As New Thread(New ThreadStart(AddressOf bThread.execThread))
            bufferProcess.Start()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Signs this device in on the TV site once: the site's login answers with the account in its
    ''' cookies (bb_userid, bb_password), kept as siteuser and sitepwd.
    ''' </summary>
    Private Sub setTVCLogin()
        Try
            If siteuser = "" Then
                Dim login As String = httpRequest("http://m.tvcatchup.com/login.php", "POST", useragentBrowse, "device=" & encryptDeviceGuid())
                siteuser = getCookie(login, "bb_userid")
                sitepwd = getCookie(login, "bb_password")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The value of cookie name in the "[cookies=...]" line httpRequest puts before a body, ""
    ''' when it is not there.
    ''' </summary>
    Private Function getCookie(ByVal html As String, ByVal name As String) As String
        If Not html.StartsWith("[cookies=") Then Return ""
        Dim cookies As String = html.Substring(0, html.IndexOf("]" & vbCrLf) + 1)
        If cookies.IndexOf(name & "=") = -1 Then Return ""
        Dim value As String = cookies.Substring(cookies.IndexOf(name & "=") + name.Length + 1)
        For Each endChar As String In New String() {";", ",", "]"}
            If value.IndexOf(endChar) > -1 Then value = value.Substring(0, value.IndexOf(endChar))
        Next
        Return value.Trim
    End Function

End Class
