Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "Variables"


#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Runs the startup steps in a fixed order: find the install folder, copy the .xml and .ico
    ''' files, read the latest version, fetch the menu, load search history, then delete any
    ''' leftover .cab; the network steps have their own Try blocks so a failure there does not stop
    ''' the rest.
    ''' </summary>
    Private Sub initApp()

        Dim reader As StreamReader = Nothing

        Try

            Me.Text = _applicationName

            ' Folders are probed in this order and the first that exists wins; for example an
            ' assembly named "myPlayerPPC" gives the folder name "myPlayer".
            If Directory.Exists("\Program Files\" & _assemblyName.Replace("PPC", "") & "\") Then
                programPath = "\Program Files\" & _assemblyName.Replace("PPC", "") & "\"
            ElseIf Directory.Exists("\Storage\Program Files\" & _assemblyName.Replace("PPC", "") & "\") Then
                programPath = "\Storage\Program Files\" & _assemblyName.Replace("PPC", "") & "\"
            ElseIf Directory.Exists("\Storage Card\Program Files\" & _assemblyName.Replace("PPC", "") & "\") Then
                programPath = "\Storage Card\Program Files\" & _assemblyName.Replace("PPC", "") & "\"
            End If

            'Copy the xml file to the AppData directory
            If Directory.Exists("\Application Data\AppToDate\") Then
                ' Each file is copied only if it exists in the install folder; the existing copy's
                ' attributes are reset to Normal first because File.Copy cannot overwrite a
                ' read-only destination.
                If File.Exists(programPath & _applicationName & ".xml") Then

                    If File.Exists("\Application Data\AppToDate\" & _applicationName & ".xml") Then
                        Dim oInfo As New FileInfo("\Application Data\AppToDate\" & _applicationName & ".xml")
                        oInfo.Attributes = FileAttributes.Normal
                    End If

                    'Copy to app data directory
                    File.Copy(programPath & _applicationName & ".xml", "\Application Data\AppToDate\" & _applicationName & ".xml", True)

                End If

                If File.Exists(programPath & _applicationName & ".ico") Then

                    If File.Exists("\Application Data\AppToDate\" & _applicationName & ".ico") Then
                        Dim oInfo As New FileInfo("\Application Data\AppToDate\" & _applicationName & ".ico")
                        oInfo.Attributes = FileAttributes.Normal
                    End If

                    'Copy to app data directory
                    File.Copy(programPath & _applicationName & ".ico", "\Application Data\AppToDate\" & _applicationName & ".ico", True)

                End If
            End If

            'check for updates
            Try

                ' This check has its own Try block, so a network or parse failure leaves
                ' _latestVersion unchanged and startup continues.
                Dim req As HttpWebRequest
                req = WebRequest.Create("http://updates.vendor.example/myPlayer/" & _applicationName & ".xml")
                Dim res As HttpWebResponse = req.GetResponse()
                Dim xmlData As String = Nothing
                Try
                    reader = New StreamReader(res.GetResponseStream())
                    xmlData = reader.ReadToEnd()
                Finally
                    If Not reader Is Nothing Then reader.Close()
                    res.Close()
                End Try

                ' The +9 skips the nine characters of "<version>"; for example
                ' "<version>1.2</version>" becomes "1.2</version>" and then "1.2" when cut at the
                ' first "<"; if no "<" follows, Substring throws and the inner Catch absorbs it.
                If xmlData.IndexOf("<version>") > -1 Then
                    _latestVersion = xmlData.Substring(xmlData.IndexOf("<version>") + 9)
                    _latestVersion = _latestVersion.Substring(0, _latestVersion.IndexOf("<"))
                End If

            Catch ex As Exception
                'Couldn't load latest version number
            End Try

            Try

                ' The list is recreated before the request, so a failed request still leaves an
                ' empty list instead of Nothing.
                _dynamicMenu = New ArrayList

                Dim req As HttpWebRequest
                req = WebRequest.Create("http://203.0.113.10/content.aspx?viewmenu=" & _applicationName)
                Dim res As HttpWebResponse = req.GetResponse()
                Dim xmlData As String = Nothing
                Try
                    reader = New StreamReader(res.GetResponseStream())
                    xmlData = reader.ReadToEnd()
                Finally
                    If Not reader Is Nothing Then reader.Close()
                    res.Close()
                End Try

                ' Each pass drops everything up to and including the next "[" and keeps the text
                ' up to the next "]"; for example "[a][b]" adds "a" and then "b"; a "[" without a
                ' closing "]" makes Substring throw, and entries already added are kept.
                While xmlData.IndexOf("[") > -1

                    xmlData = xmlData.Substring(xmlData.IndexOf("[") + 1)
                    Dim [option] As String = xmlData.Substring(0, xmlData.IndexOf("]"))
                    _dynamicMenu.Add([option])

                End While

            Catch ex As Exception
                'Couldn't receive dynamic menu
            End Try

            ' Lines are split on LF, stray CR characters are removed, and blank lines are skipped;
            ' for example "foo\r\n\r\nbar" yields "foo" and "bar".
            If File.Exists(programPath & "searches.txt") Then

                reader = New StreamReader(programPath & "searches.txt")
                Dim searchText As String = reader.ReadToEnd()
                Dim line() As String = searchText.Split(Chr(10))
                reader.Close()

                _searchHistory = New ArrayList

                For ctr As Integer = 0 To line.Length - 1
                    If Not line(ctr).Replace(Chr(13), "").Replace(Chr(10), "") = "" Then
                        _searchHistory.Add(line(ctr).Replace(Chr(13), "").Replace(Chr(10), ""))
                    End If
                Next

            End If

            ' The .cab path is relative, not under programPath; a failed delete is ignored so
            ' startup goes on.
            If File.Exists(_applicationName & ".cab") Then
                Try
                    File.Delete(_applicationName & ".cab")
                Catch ex As Exception
                    'Couldn't delete file
                End Try
            End If

        Catch ex As Exception
            ' Any failure outside the inner Try blocks ends the remaining steps and is reported
            ' through showError.
            showError(ex.ToString)
        Finally
            ' Closes a reader left open when an exception interrupts one of the reads above.
            If Not reader Is Nothing Then reader.Close()
        End Try

    End Sub

    ''' <summary>
    ''' This method initializes the base URL
    ''' </summary>
    Private Sub initURL()
        ' Every exception is swallowed here, so a failure leaves _baseURL at its earlier value
        ' with no message shown.
        Try
            If _applicationName = "myPlayer" Then

                ' Maps the saved default view to one checked menu item; an empty or unrecognised
                ' value falls through to Case Else.
                Select Case _options.defaultView
                    Case "iplayer_radio"
                        _menuBBCRadio.Checked = True
                    Case "premier_league"
                        _menuPremLeague.Checked = True
                    Case "european_football"
                        _menuEuropeanFootball.Checked = True
                    Case "sports_highlights"
                        _menuHighlights.Checked = True
                    Case "catchup_itv"
                        _menuITVCatchUp.Checked = True
                    Case "catchup_4od"
                        _menuFourOnDemand.Checked = True
                    Case "catchup_5od"
                        _menuFiveOnDemand.Checked = True
                    Case "catchup_msn"
                        _menuMSNVideo.Checked = True
                    Case "sbs"
                        _menuSBS.Checked = True
                    ' These retired views are replaced: the 4od item is checked, a message is
                    ' stored, and defaultView is rewritten to "catchup_4od" so later reads of the
                    ' option see the replacement.
                    Case "family_guy", "simpsons", "american_dad", "cleveland_show", "scrubs", "24", "snl", "dilbert", "inspector_gadget"
                        _menuFourOnDemand.Checked = True
                        _privateMessage = "Hulu is no longer accessible via the myPlayer application." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "For more information please contact support@vendor.example"
                        _options.defaultView = "catchup_4od"
                    Case "spotify"
                        _menuSpotify.Checked = True
                    Case "live_tv"
                        ' Channel lists are loaded only when this view needs them and they are
                        ' still empty; passing False skips starting the guide thread.
                        If _additionalLiveTVChannels.Count = 0 Then
                            initChannels(False)
                        End If
                        _menuLiveTV.Checked = True
                    Case "digital_tv"
                        _menuLiveHDTV.Checked = True
                    Case "global_feeds"
                        _menuLiveTVIndex.Checked = True
                    Case "live_radio"
                        ' initStations recreates both radio lists, so this guard avoids rebuilding
                        ' them when stations are already loaded.
                        If _additionalLiveRadioStations.Count = 0 Then
                            initStations()
                        End If
                        _menuLiveRadio.Checked = True
                    Case Else
                        _menuBBCCatchUp.Checked = True
                End Select

                ' Runs only after the matching menu item has been checked above.
                _baseURL = getNavigationURL(Nothing)

            Else
                ' For any application name other than "myPlayer", no menu item is checked and the
                ' Spotify URL is used directly.
                _baseURL = urlSpotify
            End If

        Catch ex As Exception
        End Try
    End Sub

    Friend Sub initPanels()

        ' When called from a worker thread, the same method is invoked again on the UI thread, and
        ' that second call takes the Else branch.
        If Me.InvokeRequired Then

            Me.Invoke(New initPanelsDelegate(AddressOf initPanels))

        Else

            Try

                AddHandler _gifanimator.ErrorMessage, New GIFAnimator.ErrorMessageEventHandler(AddressOf errorMessageEvent)

                ' Images are read by key ("selection", "selection_category", "selection_more")
                ' from the resource set named after the form plus ".Images", in the assembly named
                ' by _assemblyName.
                Dim rm As New Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

                'Create the mypanel size and set it to fill the entire form
                mypanel.Controls.Clear()
                mypanel.Dock = DockStyle.Fill 'This stops the panel control adding too great a title bar
                mypanel.Location = New Point(0, 0)
                mypanel.BackColor = Color.Black
                mypanel.AutoScroll = True
                ' With the touchFlo option on, the main panel starts hidden.
                mypanel.Visible = Not _options.touchFlo

                'Add the mypanel to the main form
                Me.Controls.Add(mypanel)

                ' panelBgd runs only after mypanel has been cleared, configured and added to the
                ' form.
                panelBgd()

                'Set the loading panel as invisible, otherwise it will hide later controls
                _loadingPanel.Visible = False
                _loadingPanel.BackColor = Color.Black
                ' The size is scaled but the centring offsets are not; for example a
                ' 240-pixel-wide screen puts the left edge at 120 - 50 = 70.
                _loadingPanel.Size = New Size(88 * scaleX, 50 * scaleY)
                _loadingPanel.Location = New Point(screenWidth / 2 - 50, mypanel.Height / 2 - 25)
                Me.Controls.Add(_loadingPanel)

                Dim lbl As New Label

                ' Font size 14 gets a 12-point bold label placed 20 units in; other sizes get an
                ' 8-point regular label placed 15 units in, both scaled by scaleX.
                If fontSize = 14 Then

                    lbl.Font = New Font("Tahoma", 12, FontStyle.Bold)
                    lbl.Location = New Point(20 * scaleX, 5 * scaleY)

                Else

                    lbl.Font = New Font("Tahoma", 8, FontStyle.Regular)
                    lbl.Location = New Point(15 * scaleX, 5 * scaleY)

                End If

                lbl.Size = New Size(60 * scaleX, 16 * scaleY)
                lbl.Text = "Loading ..."

                _selectionFrame = New PictureBox
                _selectionFrame.Name = "selectionFrame"
                ' Each frame gets a new Bitmap built from the resource image, which is stretched
                ' to the scaled frame size and stays hidden until a selection is shown.
                _selectionFrame.Image = New System.Drawing.Bitmap(CType(rm.GetObject("selection"), Image))
                _selectionFrame.SizeMode = PictureBoxSizeMode.StretchImage
                _selectionFrame.Size = New Size(90 * scaleX, 52 * scaleY)
                _selectionFrame.Visible = False

                mypanel.Controls.Add(_selectionFrame)

                _selectionFrameSmall = New PictureBox
                _selectionFrameSmall.Name = "selectionFrameSmall"
                _selectionFrameSmall.Image = New System.Drawing.Bitmap(CType(rm.GetObject("selection_category"), Image))
                _selectionFrameSmall.SizeMode = PictureBoxSizeMode.StretchImage
                ' Widths of the small and "more" frames go through getScaledWidth, while heights
                ' use scaleY directly.
                _selectionFrameSmall.Size = New Size(getScaledWidth(94), 18 * scaleY)
                _selectionFrameSmall.Visible = False

                mypanel.Controls.Add(_selectionFrameSmall)

                _moreFrame = New PictureBox
                _moreFrame.Name = "moreFrame"
                _moreFrame.Image = New System.Drawing.Bitmap(CType(rm.GetObject("selection_more"), Image))
                _moreFrame.SizeMode = PictureBoxSizeMode.StretchImage
                _moreFrame.Size = New Size(getScaledWidth(50), 20 * scaleY)
                _moreFrame.Visible = False

                mypanel.Controls.Add(_moreFrame)

                ' The loading animation starts only after the panels and frames exist.
                loadingAnimation("Loading ...")

            Catch ex As Exception
                showError(ex.ToString)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Starts the optional TV guide thread, adds the built-in live TV channels when the list is
    ''' empty, then merges channels.txt once; any failure is reported as a custom-channel message.
    ''' </summary>
    Private Sub initChannels(ByVal loadguide As Boolean)

        Dim reader As StreamReader = Nothing

        Try

            ' The guide thread runs only when the loadNowNext option is on and the caller asks for
            ' it; both event handlers and initThread are set up before Start so no event is raised
            ' before a handler exists.
            If _options.loadNowNext And loadguide Then

                Dim infothread As New InfoThread
                Dim threadstart As New ThreadStart(AddressOf infothread.execThread)
                Dim thread1 As New Thread(threadstart)

                AddHandler infothread.ProcessInfo, New InfoThread.ProcessInfoEventHandler(AddressOf processInfoEvent)
                AddHandler infothread.ErrorMessage, New InfoThread.ErrorMessageEventHandler(AddressOf errorMessageEvent)
                infothread.initThread(Me, _baseURL, "[load_tv_guide]", "")
                thread1.Start()

            End If

            ' Built-in channels are added only when the list is empty, so repeated calls do not
            ' duplicate them.
            If _additionalLiveTVChannels.Count = 0 Then

                _additionalLiveTVChannels = New ArrayList

                ' The stream scheme depends on whether tv_cmdline contains "streamingplayer",
                ' compared in lower case.
                If _options.tv_cmdline.ToLower.IndexOf("streamingplayer") > -1 Then
                    _additionalLiveTVChannels.Add(New addChannel("Sky News (live)", "skynews", "rtsp://live1.wm.skynews.servecast.net/skynews_wmlz_live300k", "All the Latest News"))
                Else
                    _additionalLiveTVChannels.Add(New addChannel("Sky News (live)", "skynews", "mms://live1.wm.skynews.servecast.net/skynews_wmlz_live300k", "All the Latest News"))
                End If

                _additionalLiveTVChannels.Add(New addChannel("ESPN Sports", "http://www.officesnapshots.com/wp-content/uploads/2008/01/espn_logo.jpg", "rtsp://202.120.2.244/espn", "Sports Channel"))

            End If

            'Below here will load other custom channels from a file if it has been created

            If _customLiveTVChannels.Count = 0 AndAlso File.Exists(programPath & "channels.txt") Then

                'These will be read in from a text file, with information separated by '|' characters. 
                'This will have a standard structure. name|stream|image|info|visible
                'i.e. CNN|rtsp://12.251.88.92:554/rtplive/cnn/3000.sdp|http://www.-logos.com/logo/c/cnn_logo_90585.jpg|News Channel|visible

                reader = New StreamReader(programPath & "channels.txt")
                Dim searchText As String = reader.ReadToEnd()
                Dim line() As String = searchText.Split(Chr(10))
                reader.Close()

                For ctr As Integer = 0 To line.Length - 1

                    If line(ctr).IndexOf("|") > -1 Then

                        Dim nm As String = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                        line(ctr) = line(ctr).Substring(line(ctr).IndexOf("|") + 1)

                        If line(ctr).IndexOf("|") > -1 Then

                            Dim st As String = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                            ' Existing channels are matched by stream, not by name, so a file line
                            ' with a known stream updates that channel's image and info instead of
                            ' adding a second entry.
                            Dim c As addChannel = getChannelByStream(st, "tv")

                            If c Is Nothing Then

                                c = New addChannel(nm, "", st, "")

                                If Not c.stream.StartsWith("mms://itvbrdbnd-itv") Then
                                    _additionalLiveTVChannels.Add(c)
                                End If

                            End If

                            line(ctr) = line(ctr).Substring(line(ctr).IndexOf("|") + 1)

                            ' A line with only name and stream still adds a new channel to the
                            ' additional list but never to the custom list, which needs all five
                            ' fields.
                            If line(ctr).IndexOf("|") > -1 Then

                                c.image = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                                line(ctr) = line(ctr).Substring(line(ctr).IndexOf("|") + 1)

                                If line(ctr).IndexOf("|") > -1 Then

                                    c.info = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                                    ' The remainder at this point is "info|visible", so CR and LF
                                    ' are removed before the "visible" ending is checked.
                                    If line(ctr).Replace(Chr(13), "").Replace(Chr(10), "").EndsWith("|visible") AndAlso Not c.stream.StartsWith("mms://itvbrdbnd-itv") Then

                                        _customLiveTVChannels.Add(c)

                                    End If

                                End If

                            End If

                        End If

                    End If

                Next

            End If

        Catch ex As Exception
            ' On failure, both lists keep whatever was added before the error, and the user is
            ' told to free or remove channels.txt.
            showInfo("Failed to load custom channels. Please make sure you do not have the channels.txt file open by another application. Resetting your device (or deleting the channels.txt file) should resolve this issue.", "Initialisation Error")
        Finally
            If Not reader Is Nothing Then reader.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Unlike initChannels, both radio lists are recreated on every call, so file entries are
    ''' merged into a fresh set of built-in stations each time.
    ''' </summary>
    Private Sub initStations()

        Dim reader As StreamReader = Nothing

        Try

            _additionalLiveRadioStations = New ArrayList
            _customLiveRadioStations = New ArrayList

            _additionalLiveRadioStations.Add(New addChannel("Radio 5 Live", "bbc5live", "mms://wmlive-acl.bbc.co.uk/wms/bbc_ami/radio5/radio5_bb_live_eq1_sl0", "BBC Radio 5 Live"))
            _additionalLiveRadioStations.Add(New addChannel("Radio 5 Xtra", "bbc5xtra", "mms://wmlive-acl.bbc.co.uk/wms/bbc_ami/radio5/5spxtra_bb_live_eq1_sl0", "BBC Radio 5 Xtra"))
            _additionalLiveRadioStations.Add(New addChannel("World Service", "bbcworld", "mms://livewmstream-ws.bbc.co.uk.edgestreams.net/reflector:43021", "BBC World Service"))

            _additionalLiveRadioStations.Add(New addChannel("Captial Radio", "http://assets.gcstatic.com/d/capitalradio.co.uk/img/capital_logo.jpg", "http://mediaweb.musicradio.com/show.asx?StreamID=1", "Capital Radio"))
            _additionalLiveRadioStations.Add(New addChannel("Captial Gold", "http://media.townhall.com/townhall/sholo/Capital_Gold50x50.jpg", "http://mediaweb.musicradio.com/show.asx?StreamID=6", "Capital Gold"))
            _additionalLiveRadioStations.Add(New addChannel("Classic FM", "http://www.lyngsat-logo.com/logo/radio/cc/classic_fm_sofia.jpg", "http://mediaweb.musicradio.com/show.asx?StreamID=2", "Classic FM"))
            _additionalLiveRadioStations.Add(New addChannel("Choice FM", "http://www.tiscali.co.uk/tv/images/channel-logos/logo_91.gif", "http://mediaweb.musicradio.com/show.asx?StreamID=8", "Choice FM"))

            'set default live radio channels
            For ctr As Integer = 0 To _additionalLiveRadioStations.Count - 1
                ' Only the names of the built-in stations are recorded, and they are taken before
                ' stations.txt is read, so file-only stations are never in this list.
                _defaultLiveRadioStations.Add(DirectCast(_additionalLiveRadioStations(ctr), addChannel).name)
            Next

            'Below here will load other custom channels from a file if it has been created

            If File.Exists(programPath & "stations.txt") Then

                'These will be read in from a text file, with information separated by '|' characters. 
                'This will have a standard structure. name|stream|image|info|visible
                'i.e. Radio 43|rtsp://rtsp.re-think.net/radio43|http://www.gu-unnecessaries.com/r43.gif|Graham Norton Show|visible

                reader = New StreamReader(programPath & "stations.txt")
                Dim searchText As String = reader.ReadToEnd()
                Dim line() As String = searchText.Split(Chr(10))
                reader.Close()

                For ctr As Integer = 0 To line.Length - 1

                    If line(ctr).IndexOf("|") > -1 Then

                        Dim nm As String = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                        ' Stations are matched by name, not by stream, so a file line naming a
                        ' built-in station overwrites that station's stream, image and info.
                        Dim c As addChannel = getChannelByName(nm, "radio")

                        If c Is Nothing Then

                            ' A new station starts with an empty stream and is added to the
                            ' additional list at once, even if its line has no further fields.
                            c = New addChannel(nm, "", "", "")
                            _additionalLiveRadioStations.Add(c)

                        End If

                        line(ctr) = line(ctr).Substring(line(ctr).IndexOf("|") + 1)

                        If line(ctr).IndexOf("|") > -1 Then

                            c.stream = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                            line(ctr) = line(ctr).Substring(line(ctr).IndexOf("|") + 1)

                            If line(ctr).IndexOf("|") > -1 Then

                                c.image = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                                line(ctr) = line(ctr).Substring(line(ctr).IndexOf("|") + 1)

                                If line(ctr).IndexOf("|") > -1 Then

                                    c.info = line(ctr).Substring(0, line(ctr).IndexOf("|"))

                                    ' A station enters the custom list only when the line has all
                                    ' five fields and its remainder ends with a "visible" field after CR
                                    ' and LF are removed.
                                    If line(ctr).Replace(Chr(13), "").Replace(Chr(10), "").EndsWith("|visible") Then

                                        _customLiveRadioStations.Add(c)

                                    End If

                                End If

                            End If

                        End If

                    End If

                Next

            End If

        Catch ex As Exception
            ' Errors are reported through showError, and the lists keep whatever was added before
            ' the failure.
            showError(ex.ToString)
        Finally
            If Not reader Is Nothing Then reader.Close()
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Disables every MenuItem held in _menuList and leaves entries of other types untouched;
    ''' nothing here enables them again.
    ''' </summary>
    Private Sub disableApplication()
        For ctr As Integer = 0 To _menuList.Count - 1
            If TypeOf (_menuList(ctr)) Is MenuItem Then
                DirectCast(_menuList(ctr), System.Windows.Forms.MenuItem).Enabled = False
            End If
        Next
    End Sub

    Friend Sub applyRestrictions()
    End Sub

End Class
