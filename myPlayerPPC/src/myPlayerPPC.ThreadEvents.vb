Imports System.IO
Imports System.Threading

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Worker threads raise this event. Invoke runs processInfo on the UI thread and blocks the
    ''' worker until it returns, and the call is made directly when already on the UI thread.
    ''' </summary>
    Friend Sub processInfoEvent(ByVal sender As Object, ByVal title As String, ByVal synopsis As String, ByVal duration As String, ByVal availability As String, ByVal description As String, ByVal episode As String, ByVal episodesize As String)
        If Me.InvokeRequired Then
            Dim d As New processInfoEventDelegate(AddressOf processInfo)
            Me.Invoke(d, New Object() {title, synopsis, duration, availability, description, episode, episodesize})
        Else
            processInfo(title, synopsis, duration, availability, description, episode, episodesize)
        End If
    End Sub

    ''' <summary>
    ''' Fills the now and next boxes of the live TV page from the TV guide: getProgInfo, given the
    ''' boxes' Name, returns "now|next". In the kinetic view the list's copy of each box is
    ''' redrawn as well.
    ''' </summary>
    Private Sub updateNowNext()
        Try
            For i As Integer = 0 To _customNow.Count - 1
                Dim progInfo As String = getProgInfo(CType(_customNow(i), TextBox).Name)
                CType(_customNow(i), TextBox).Text = progInfo.Substring(0, progInfo.IndexOf("|"))
                CType(_customNext(i), TextBox).Text = progInfo.Substring(progInfo.IndexOf("|") + 1)
                If _options.touchFlo Then
                    klist.updateTextBox(_customNow(i))
                    klist.updateTextBox(_customNext(i))
                End If
            Next
            Me.Invalidate()
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A description of "[tv_guide]" marks title as guide text rather than programme details.
    ''' Otherwise an info panel is built only when none is already open, so a second request while
    ''' one is showing is dropped.
    ''' </summary>
    Private Sub processInfo(ByVal title As String, ByVal synopsis As String, ByVal duration As String, ByVal availability As String, ByVal description As String, ByVal episode As String, ByVal episodesize As String)
        Try
            If description = "[tv_guide]" Then
                _tvGuideDetails = title
                updateNowNext()
            Else
                If _infoPanel Is Nothing Then
                    Dim panelInfo As Panel = loadInfoPanel(title, synopsis, duration, availability, description, episode, episodesize)
                    ' The panel is added to the form only if the loadInfoPanel call leaves
                    ' _infoPanel set.
                    If Not _infoPanel Is Nothing Then
                        Me.Controls.Add(_infoPanel)
                        _infoPanel.BringToFront()
                    End If
                End If
            End If
        Catch ex As Exception
            Me.showError(ex.ToString())
        Finally
            ' Runs on success and on failure, so clicks that were blocked by a disabled mypanel
            ' are accepted again.
            mypanel.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same marshalling as processInfoEvent: the stream link reaches processStream on the UI
    ''' thread.
    ''' </summary>
    Friend Sub processStreamEvent(ByVal sender As Object, ByVal streamlink As String)
        If Me.InvokeRequired Then
            Dim d As New processStreamEventDelegate(AddressOf processStream)
            Me.Invoke(d, New Object() {streamlink})
        Else
            processStream(streamlink)
        End If
    End Sub

    ''' <summary>
    ''' Sends one request with the given method and user agent, reads the whole response, and puts
    ''' any Set-Cookie values in front of the body as a "[cookies=...]" line. A failure before the
    ''' body is read returns an empty string, because every exception is caught.
    ''' </summary>
    Private Function httpRequest(ByVal myurl As String, ByVal requestType As String, ByVal userAgent As String, ByVal postData As String) As String
        Dim myHTML As String = ""
        Dim cookies As String = ""
        Try
            Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(myurl)
            request.Method = requestType

            request.UserAgent = userAgent

            If postData <> "" Then
                request.ContentType = "application/x-www-form-urlencoded"
                ' The body is encoded with code page 1252, and ContentLength must be set before
                ' GetRequestStream opens the request stream.
                Dim bytes As Byte() = System.Text.Encoding.GetEncoding(1252).GetBytes(postData)
                request.ContentLength = bytes.Length
                Dim os As System.IO.Stream = request.GetRequestStream()
                os.Write(bytes, 0, bytes.Length)
                os.Close()
            End If

            'Get the response. 
            Dim response As System.Net.HttpWebResponse = request.GetResponse()
            Try
                Dim sr As New StreamReader(response.GetResponseStream())
                ' Matches the header name exactly and appends each value with no separator. For
                ' example, a cookie "a=1" gives "[cookies=a=1]", a line break, and then the body.
                For i As Integer = 0 To response.Headers.Count - 1
                    If response.Headers.Keys(i).ToString = "Set-Cookie" Then
                        cookies &= response.Headers(i).ToString
                    End If
                Next
                myHTML = sr.ReadToEnd
                sr.Close()
            Finally
                response.Close()
            End Try
            If cookies <> "" Then myHTML = "[cookies=" + cookies + "]" + vbCrLf + myHTML

        Catch ex As Exception

        End Try
        Return myHTML
    End Function

    ''' <summary>
    ''' Returns the buffer thread's rtspStream, or an empty string when there is no buffer thread or
    ''' reading it throws.
    ''' </summary>
    Friend Function getBufferStream() As String
        Dim streamurl As String = ""
        Try
            If Not bThread Is Nothing Then streamurl = bThread.rtspStream
        Catch ex As Exception

        End Try
        Return streamurl
    End Function

    ''' <summary>
    ''' Appends one line to ts_log.txt, but only if the download folder exists. Write errors are
    ''' ignored, and Finally closes the writer whenever it was opened.
    ''' </summary>
    Private Sub writeBufferLog(ByVal logtxt As String)
        Dim sw As StreamWriter = Nothing
        Try
            If Directory.Exists(_options.downloadPath) Then
                sw = New StreamWriter(_options.downloadPath + "\ts_log.txt", True)
                sw.Write(logtxt + vbCrLf)
            End If
        Catch ex As Exception

        Finally
            If Not sw Is Nothing Then
                sw.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Marshals a finished page load onto the UI thread, where loadComplete does the work.
    ''' </summary>
    Friend Sub loadCompleteEvent(ByVal sender As Object, ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)
        If Me.InvokeRequired Then
            Dim d As New loadCompleteEventDelegate(AddressOf loadComplete)
            Me.Invoke(d, New Object() {myhtml, proginfo, imagelist, episodelist})
        Else
            loadComplete(myhtml, proginfo, imagelist, episodelist)
        End If
    End Sub


    ''' <summary>
    ''' Resets the title and stops the active and buffer threads. It then parses the page, or shows
    ''' a retry notice if nothing came back. Unless that pass started a refresh, it shows the panel,
    ''' hides the loading and splash screens, restores the selection, and shows at most one notice.
    ''' </summary>
    Private Sub loadComplete(ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)
        Dim sr As StreamReader = Nothing
        Try

            Me.Text = _applicationName
            ' For example, type "Premium" gives the title "myPlayer Prem", while "Lite" gives
            ' "myPlayer Lite".
            If _applicationName = "myPlayer" Then Me.Text &= " " & _applicationType.Replace("Premium", "Prem")
            If Not aThread Is Nothing Then aThread.terminate = True
            If Not bThread Is Nothing Then bThread.terminate = True

            ' Set whenever refreshPage is called below, so the finishing steps and notices are
            ' skipped for this pass and left to the following load.
            Dim refreshPending As Boolean = False
            If myhtml <> "" Then
                ' Lite builds put an upgrade entry, in the form "html|url", at index 0 of proginfo
                ' on every page except iPlayer, live TV and live radio pages. A urlLiveHDTV page
                ' reads "more channels" and any other page reads "more content".
                If _applicationName = "myPlayer" And _applicationType = "Lite" And _baseURL.IndexOf(urlBBCiPlayer) = -1 And _baseURL.IndexOf("channel=iplayer&category") = -1 And _baseURL.IndexOf(urlLiveTV) = -1 And _baseURL.IndexOf(urlLiveRadio) = -1 Then
                    Try
                        Dim attribute As String
                        Dim myurl As String
                        Dim mydata As String
                        attribute = "Upgrade to myPlayer Pro for more "
                        If _baseURL.IndexOf(urlLiveHDTV) > -1 Then
                            attribute &= "channels"
                        Else
                            attribute &= "content"
                        End If
                        myurl = "http://www.vendor.example/myPlayer/upgrade.aspx"
                        mydata = "<h3>" + attribute + "</h3><p>(advertisement)</p>|" + myurl
                        ' Any failure while building the entry is ignored, so the page is still
                        ' parsed without it.
                        proginfo.Insert(0, mydata)
                    Catch ex As Exception

                    End Try
                End If
                parseHTML(myhtml, proginfo, imagelist, episodelist)
                If _baseURL.StartsWith(urlSpotify) Then showMenu()
                ' A urlSpotify page with parameters that is not a "&view=" page and whose response
                ' lacks "<spotifydata>" returned no data. It is treated as either a login failure
                ' or a server that did not respond.
                If _baseURL.StartsWith(urlSpotify) And _
                    _baseURL.IndexOf("&") > -1 And _
                       myhtml.IndexOf("<spotifydata>") = -1 And _
                       _baseURL.IndexOf("&view=") = -1 Then
                    If myhtml.IndexOf("Invalid username and/or password!") > -1 Then
                        If _pageHistory.Count > 0 Then _pageHistory.RemoveAt(_pageHistory.Count - 1)
                        showInfo("Spotify login failed: either the user name was not recognised or the password was incorrect." + vbCrLf + vbCrLf + _
                                "Please confirm your credentials via the Spotify Settings menu.", _
                                "Authentication Error")
                        refreshPending = True
                        _baseURL = urlSpotify
                        refreshPage()
                    Else
                        ' Waits two seconds on the UI thread and reloads the same URL. Once the
                        ' count reaches 2, it shows a notice and falls back to the urlSpotify root
                        ' instead.
                        If _refreshRetryCount < 2 Then
                            refreshPending = True
                            System.Threading.Thread.Sleep(2000)
                            refreshPage()
                        Else
                            showInfo("The Spotify server did not respond to the request. Make sure your device has an active Internet connection and that your Spotify Account is not in use elsewhere." + vbCrLf + vbCrLf + _
                                    "Please contact support@vendor.example for assistance if this problem persists.", _
                                    "Spotify Unavailable")
                            refreshPending = True
                            _baseURL = urlSpotify
                            refreshPage()
                        End If
                    End If
                End If
            Else
                ' With no HTML, a borderless multiline text box is added as the page content. Its
                ' Tag keeps the URL that failed.
                Dim mytxt As New System.Windows.Forms.TextBox
                mytxt.Name = "refresh_connection"
                mytxt.Font = New System.Drawing.Font("Tahoma", fontSize, Drawing.FontStyle.Regular)
                mytxt.ForeColor = Color.Silver
                mytxt.Location = New Point(getScaledWidth(14), 22 * scaleY)
                mytxt.AcceptsReturn = True
                mytxt.Multiline = True
                mytxt.Size = New Size(getScaledWidth(200), 200 * scaleY)
                mytxt.BorderStyle = BorderStyle.None
                ' The heading comes from the first match in this order, with Spotify checked
                ' first. If no menu item is checked, the notice has no heading.
                If _menuSpotify.Checked Or _baseURL.StartsWith(urlSpotify) Then
                    mytxt.Text = "Spotify" + vbCrLf + vbCrLf
                ElseIf _menuLiveTV.Checked Then
                    mytxt.Text = "Live TV" + vbCrLf + vbCrLf
                ElseIf _menuLiveHDTV.Checked Then
                    mytxt.Text = "Digital TV" + vbCrLf + vbCrLf
                ElseIf _menuLiveRadio.Checked Then
                    mytxt.Text = "Live Radio" + vbCrLf + vbCrLf
                ElseIf _menuBBCCatchUp.Checked Or _menuBBCRadio.Checked Then
                    mytxt.Text = "BBC iPlayer" + vbCrLf + vbCrLf
                ElseIf _menuITVCatchUp.Checked Then
                    mytxt.Text = "ITV Player" + vbCrLf + vbCrLf
                ElseIf _menuPremLeague.Checked Then
                    mytxt.Text = "Premier League Highlights" + vbCrLf + vbCrLf
                ElseIf _menuEuropeanFootball.Checked Then
                    mytxt.Text = "European Football" + vbCrLf + vbCrLf
                ElseIf _menuHighlights.Checked Then
                    mytxt.Text = "YouTube Highlights" + vbCrLf + vbCrLf
                ElseIf _menuFourOnDemand.Checked Then
                    mytxt.Text = "Four On Demand" + vbCrLf + vbCrLf
                ElseIf _menuFiveOnDemand.Checked Then
                    mytxt.Text = "Five On Demand" + vbCrLf + vbCrLf
                ElseIf _menuMSNVideo.Checked Then
                    mytxt.Text = "MSN Video" + vbCrLf + vbCrLf
                ElseIf _menuSBS.Checked Then
                    mytxt.Text = "SBS Australia" + vbCrLf + vbCrLf
                End If
                mytxt.Text &= "No content could be loaded. The service may be temporarily unavailable or your device may not have an active internet connection." + vbCrLf + vbCrLf + _
                        "Please contact support@vendor.example for assistance if this problem persists." + _
                        vbCrLf + vbCrLf + vbCrLf + "[ Retry Connection ]"
                mytxt.Tag = _baseURL
                mypanel.Controls.Add(mytxt)
            End If

            If Not refreshPending Then
                ' Covers all nine pairs of previous and current page among the urlSpotify root,
                ' "&view=settings" and "&view=toplists", with "[img]" removed from both. For
                ' example, going from urlSpotify to urlSpotify + "&view=toplists" takes this
                ' branch, which only refreshes the nav icons and labels in place.
                If (_prevPage.Replace("[img]", "") = urlSpotify And (_baseURL.Replace("[img]", "") = urlSpotify Or _
                                       _baseURL.Replace("[img]", "") = urlSpotify + "&view=settings" Or _
                                       _baseURL.Replace("[img]", "") = urlSpotify + "&view=toplists")) Or _
                                       (_prevPage.Replace("[img]", "") = urlSpotify + "&view=settings" And (_baseURL.Replace("[img]", "") = urlSpotify Or _
                                       _baseURL.Replace("[img]", "") = urlSpotify + "&view=settings" Or _
                                       _baseURL.Replace("[img]", "") = urlSpotify + "&view=toplists")) Or _
                                       (_prevPage.Replace("[img]", "") = urlSpotify + "&view=toplists" And (_baseURL.Replace("[img]", "") = urlSpotify Or _
                                       _baseURL.Replace("[img]", "") = urlSpotify + "&view=settings" Or _
                                       _baseURL.Replace("[img]", "") = urlSpotify + "&view=toplists")) Then
                    For Each myCont As Control In mypanel.Controls
                        If TypeOf myCont Is PictureBox Then
                            Dim myPict As PictureBox = CType(myCont, PictureBox)
                            If myPict.Name.StartsWith("navicon_") Then
                                klist.updateImage(myPict)
                            End If
                        ElseIf TypeOf myCont Is Label Then
                            Dim myLabel As Label = CType(myCont, Label)
                            If myLabel.Name.StartsWith("navlabel_") Then
                                klist.updateLabel(myLabel)
                            End If
                        End If
                    Next
                ElseIf _options.touchFlo Then
                    renderPanel()
                Else
                    mypanel.Visible = True
                End If
                ' Must be updated here so the next load compares against this page.
                _prevPage = _baseURL
                TextBox1.Focus()
                _gifanimator.stopAnimation()
                _loadingPanel.Visible = False
                _loadingPanel.Invalidate()
                _splashScreen.Visible = False
                _splashLogo.Visible = False
                _splashVersion.Visible = False

                showSelection(True, False)
                mypanel.Enabled = True
                ' The about screen is shown once for a pending update, and then the flag is
                ' cleared.
                If _autoUpdate Then
                    showAbout()
                    _autoUpdate = False
                End If
                If _options.touchFlo And myhtml <> "" Then updateNowNext()

                Me.Invalidate()

                ' Only the first matching branch runs, so each finished load shows at most one
                ' notice. A mandatory update disables the application and shows the about screen
                ' if no info panel is open.
                If _updateMandatory Then
                    disableApplication()
                    If _infoPanel Is Nothing Then showAbout()
                ElseIf _regKeyStatus = "unknown_regkey" Then
                    showInfo("The registration key entered could not be authenticated. Please try entering the key again by selecting 'Menu -> Upgrade'" + vbCrLf + vbCrLf + _
                                "If you require further assistance please contact support@vendor.example", _
                            "Invalid Registration Key")
                    _regKeyStatus = ""
                ElseIf _notificationURL <> "" Then
                    If _infoPanel Is Nothing Then showAbout()
                ElseIf _restrictionInfo.IndexOf("|") > -1 Then
                    showInfo(_restrictionInfo.Substring(0, _restrictionInfo.IndexOf("|")), _restrictionInfo.Substring(_restrictionInfo.IndexOf("|") + 1))
                ElseIf _privateMessage <> "" Then
                    showInfo(_privateMessage, _applicationName)
                    _privateMessage = ""
                ElseIf _deviceInfo <> "" And Not _options.note_GPRSUsage Then
                    showInfo("Please be aware that the " + _applicationName + " application will consume a large amount of data whilst streaming." + vbCrLf + vbCrLf + _
                                "We advise that you check your tariff terms and conditions if you intend to use the service via GPRS." + vbCrLf + vbCrLf + _
                                "A tariff that includes unlimited data usage is recommended, or else a wifi connection.", _
                             _applicationName + " Data Usage")
                    _options.note_GPRSUsage = True
                    saveOptionsToFile()
                ElseIf Not _options.note_digitalTV And _baseURL.IndexOf("channel=hdtv") > -1 And _
                        _baseURL.IndexOf("category=LiveTV") = -1 Then
                    showInfo("Live Digital TV streams are only available within the United Kingdom due to broadcasting rights." + vbCrLf + vbCrLf + _
                                   "The CorePlayer application and a strong 3G/HSDPA connection is required for high quality playback." + vbCrLf + vbCrLf + _
                                   "A tariff that includes unlimited data usage is recommended, or else a wifi connection.", _
                                "Digital TV")
                    _options.note_digitalTV = True
                    saveOptionsToFile()
                End If

            End If


        Catch ex As Exception
            showError(ex.ToString())
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Marshals a worker's error text onto the UI thread for errorMessage.
    ''' </summary>
    Friend Sub errorMessageEvent(ByVal sender As Object, ByVal msg As String)
        If Me.InvokeRequired Then
            Dim d As New errorMessageEventDelegate(AddressOf errorMessage)
            Me.Invoke(d, New Object() {msg})
        Else
            errorMessage(msg)
        End If
    End Sub
    ''' <summary>
    ''' Messages starting with "ANIM:" leave the loading animation running. The panel is always
    ''' re-enabled, and the full text, prefix included, goes to showError.
    ''' </summary>
    Private Sub errorMessage(ByVal msg As String)
        If Not msg.StartsWith("ANIM:") Then
            _gifanimator.stopAnimation()
            _loadingPanel.Visible = False
            _loadingPanel.Invalidate()
        End If
        mypanel.Enabled = True
        showError(msg)
    End Sub

    ''' <summary>
    ''' Marshals a worker's notice and title onto the UI thread, where it is shown by showInfo.
    ''' </summary>
    Friend Sub infoMessageEvent(ByVal sender As Object, ByVal msg As String, ByVal title As String)
        If Me.InvokeRequired Then
            Dim d As New infoMessageEventDelegate(AddressOf infoMessage)
            Me.Invoke(d, New Object() {msg, title})
        Else
            infoMessage(msg, title)
        End If
    End Sub
    Private Sub infoMessage(ByVal msg As String, ByVal title As String)
        showInfo(msg, title)
    End Sub

    ''' <summary>
    ''' Marshals download progress (episode, bytes done, total bytes) onto the UI thread for
    ''' updateDownload.
    ''' </summary>
    Friend Sub updateDownloadEvent(ByVal sender As Object, ByVal episode As String, ByVal bytescomplete As Long, ByVal totalbytes As Long)
        If Me.InvokeRequired Then
            Dim d As New updateDownloadEventDelegate(AddressOf updateDownload)
            Me.Invoke(d, New Object() {episode, bytescomplete, totalbytes})
        Else
            updateDownload(episode, bytescomplete, totalbytes)
        End If
    End Sub

    ''' <summary>
    ''' Marshals the exit of an episode thread onto the UI thread.
    ''' </summary>
    Friend Sub episodeThreadExitedEvent(ByVal sender As Object, ByVal mythread As EpisodeThread)
        If Me.InvokeRequired Then
            Dim d As New episodeThreadExitedEventDelegate(AddressOf episodeThreadExited)
            Me.Invoke(d, New Object() {mythread})
        Else
            episodeThreadExited(mythread)
        End If
    End Sub

    ''' <summary>
    ''' Clears eThread without comparing it with mythread.
    ''' </summary>
    Private Sub episodeThreadExited(ByVal mythread As EpisodeThread)
        If Not eThread Is Nothing Then
            eThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Marshals the exit of a download thread onto the UI thread.
    ''' </summary>
    Friend Sub downloadThreadExitedEvent(ByVal sender As Object, ByVal mythread As DownloadThread)
        If Me.InvokeRequired Then
            Dim d As New downloadThreadExitedEventDelegate(AddressOf downloadThreadExited)
            Me.Invoke(d, New Object() {mythread})
        Else
            downloadThreadExited(mythread)
        End If
    End Sub

    Private Sub downloadThreadExited(ByVal mythread As DownloadThread)
        ' mythread is passed ByVal, so this clears only the local copy. The shared state is
        ' released through eThread below.
        mythread = Nothing
        If Not eThread Is Nothing Then
            eThread.dThread = Nothing
            eThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while a mandatory update is pending. Otherwise it starts the loading animation
    ''' and runs a new StreamingThread on its own thread. The result comes back through
    ''' processStreamEvent, errorMessageEvent or infoMessageEvent, each marshalled onto the UI
    ''' thread.
    ''' </summary>
    Private Sub processEpisode(ByVal episode As String)
        If _updateMandatory Then Exit Sub

        Try

            loadingAnimation("Streaming ...")
            Dim myThread As StreamingThread
            Dim myProcess As System.Threading.Thread
            myThread = New StreamingThread
            Dim myThreadDelegate As New ThreadStart(AddressOf myThread.execThread)
            myProcess = New System.Threading.Thread(myThreadDelegate)
            ' The handlers are attached, and initThread given the form, credentials, options and
            ' current URL, before Start, so the worker has its settings and no event is raised
            ' before a handler exists.
            AddHandler myThread.ProcessStream, AddressOf processStreamEvent
            AddHandler myThread.ErrorMessage, AddressOf errorMessageEvent
            AddHandler myThread.InfoMessage, AddressOf infoMessageEvent
            myThread.initThread(Me, _applicationName, _version, _key, _deviceGuid, _deviceInfo, _deviceEmail, episode, _options, _baseURL, _applicationType)
            myProcess.Start()

        Catch ex As Exception
            showError(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' A shared click handler for thumbnails and links. It turns the clicked item's Tag into an
    ''' episode string, then browses, opens an advert, shows info or streams depending on that
    ''' string's prefix.
    ''' </summary>
    Private Sub clickEpisode(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not aThread Is Nothing Then aThread.terminate = True
        If _updateMandatory Then Exit Sub
        ' Clicks are ignored while mypanel is disabled. It is re-enabled when a load completes, an
        ' info panel is processed or an error message arrives.
        If Not mypanel.Enabled Then Exit Sub 'important 
        Dim episode As String = ""

        If TypeOf sender Is PictureBox Then
            Dim myPict As PictureBox = CType(sender, PictureBox)
            ' Thumbnails wider than 40 are programme thumbnails. They are highlighted first, and
            ' DoEvents lets the highlight paint before the slower work starts.
            If myPict.Width > 40 Then
                _selectionIndex = _programmeThumbs.IndexOf(myPict)
                showSelection(False, True)
                System.Windows.Forms.Application.DoEvents()
            End If
            ' The thumbnail's Tag must be set, because ToString is called on it without a check.
            episode = myPict.Tag.ToString

        ElseIf TypeOf sender Is LinkLabel Then
            Dim myLink As LinkLabel = CType(sender, LinkLabel)
            If Not myLink.Tag Is Nothing Then episode = myLink.Tag.ToString
            ' Reports a track as unplayable and stops without playing anything. The song id keeps
            ' only the text before the first "_", so "[ogg]-abc_2" gives "abc". The response body
            ' is discarded.
            If myLink.Name = "refresh_track" Then
                Dim songid As String = episode.Replace("[ogg]-", "")
                If songid.IndexOf("_") > -1 Then songid = songid.Substring(0, songid.IndexOf("_"))
                episode = "http://203.0.113.10/content.aspx?channel=spotify&device=" + encryptDeviceGuid() + "&unplayable=" + songid
                Try
                    Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(episode)
                    Dim response As System.Net.HttpWebResponse = request.GetResponse()
                    Try
                        Dim sr As New StreamReader(response.GetResponseStream())
                        sr.Close()
                    Finally
                        response.Close()
                    End Try
                Catch ex As Exception

                End Try
                Exit Sub
            ElseIf myLink.Name = "play_album" Then
                Dim myindex As Integer = -1
                For i As Integer = 0 To _programmeThumbs.Count - 1
                    Dim myPict As PictureBox = _programmeThumbs(i)
                    If Not myPict.Tag Is Nothing Then
                        If myLink.Tag.ToString = myPict.Tag.ToString Then
                            myindex = i
                            Exit For
                        End If
                    End If
                Next
                If myindex > -1 Then
                    _selectionIndex = myindex
                    showSelection(False, True)
                    System.Windows.Forms.Application.DoEvents()
                End If
                episode = episode.Replace("album_", "album_all_")
            End If
        End If

        If episode <> "" Then
            ' Only an absolute http or https address is opened, passed quoted to the shell;
            ' anything else is ignored.
            If episode.StartsWith("[advert]-") Then
                Dim advertUri As Uri = Nothing
                If Uri.TryCreate(episode.Replace("[advert]-", ""), UriKind.Absolute, advertUri) AndAlso _
                        (advertUri.Scheme = Uri.UriSchemeHttp OrElse advertUri.Scheme = Uri.UriSchemeHttps) Then
                    Dim browser As System.Diagnostics.Process
                    browser = New System.Diagnostics.Process()
                    browser.StartInfo.UseShellExecute = True
                    browser.StartInfo.FileName = """" + advertUri.AbsoluteUri + """"
                    browser.Start()
                End If

            ElseIf episode.StartsWith("[ogg]-album_") And Not episode.StartsWith("[ogg]-album_all_") Then
                clearPanel()
                Me.Invalidate()
                Dim showCovers As String = ""
                If _options.showAlbumCovers Then showCovers = "[img]"
                _baseURL = urlSpotify + "&album_tracks=" + showCovers + episode.Substring(episode.IndexOf("_") + 1) + "&max=" + CStr(_options.maxSpotifyResults) + "&user=" + _options.spotifyUser + "&pwd=" + encryptParam(_options.spotifyPwd)
                loadPage(False)
                Exit Sub
            ElseIf episode.StartsWith("[ogg]-artist_") Then
                clearPanel()
                Me.Invalidate()
                Dim showCovers As String = ""
                If _options.showAlbumCovers Then showCovers = "[img]"
                _baseURL = urlSpotify + "&artist_tracks=" + showCovers + episode.Substring(episode.IndexOf("_") + 1) + "&max=" + CStr(_options.maxSpotifyResults) + "&user=" + _options.spotifyUser + "&pwd=" + encryptParam(_options.spotifyPwd)
                loadPage(False)
                Exit Sub
            ElseIf episode.StartsWith("[ogg]-playlist_") And Not episode.StartsWith("[ogg]-playlist_track_") And Not episode.StartsWith("[ogg]-playlist_all_") Then
                clearPanel()
                Me.Invalidate()
                Dim showCovers As String = ""
                If _options.showAlbumCovers Then showCovers = "[img]"
                _baseURL = urlSpotify + "&playlists=" + showCovers + episode.Substring(episode.IndexOf("_") + 1) + "&max=" + CStr(_options.maxSpotifyResults) + "&user=" + _options.spotifyUser + "&pwd=" + encryptParam(_options.spotifyPwd)
                loadPage(False)
                Exit Sub
            ElseIf episode.StartsWith("episode/") And _baseURL.IndexOf("channel=iplayer") > -1 And Not _IPCountry.ToLower = "united kingdom" And _IPCountry <> "" Then
                clickInfo(sender, Nothing)
            Else
                processEpisode(episode)
            End If
        End If


    End Sub


    ''' <summary>
    ''' Handles clicks on a part button whose Tag is the main thumbnail. The last character of that
    ''' thumbnail's Tag is replaced with the button's name from index 4, and the thumbnail is then
    ''' handed to clickEpisode. For example, Tag "episode/x1" with name "part3" becomes
    ''' "episode/x3", and the change stays on the thumbnail.
    ''' </summary>
    Private Sub clickEpisodePart(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender Is PictureBox Then
            Dim mypict1 As PictureBox = sender

            If Not mypict1.Tag Is Nothing Then
                If TypeOf mypict1.Tag Is PictureBox Then
                    Dim mypict2 As PictureBox = mypict1.Tag
                    If Not mypict2.Tag Is Nothing Then
                        mypict2.Tag = mypict2.Tag.ToString.Substring(0, mypict2.Tag.ToString.Length - 1)
                        mypict2.Tag = mypict2.Tag.ToString + mypict1.Name.Substring(4)
                        clickEpisode(mypict2, e)
                    End If
                End If
            End If
        End If
    End Sub


End Class
