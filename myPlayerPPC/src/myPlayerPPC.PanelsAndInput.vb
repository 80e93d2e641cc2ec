' Sets up the main form's starting view, panels and live channel and station lists, and handles
' key and touch input for it. initURL checks the menu item for the saved default view, loading
' channel or station lists first when that view needs them, then derives the base URL. initPanels
' builds the scrolling content panel, the loading panel and hidden selection frames from embedded
' images. initChannels and initStations merge built-in entries with pipe-separated lines from text
' files in the program folder into "additional" (all known) and "custom" (shown) lists. KeyUp
' moves a selection index over thumbnails and a two-column category grid, while Paint and the
' mouse handlers draw and drag klist through an off-screen bitmap.
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Resources

Partial Public Class myPlayerPPC
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Checks one menu item for the stored default view and then asks getNavigationURL for the base
	''' URL; any other application name goes straight to urlSpotify. Exceptions are swallowed, so a
	''' failure leaves _baseURL as it was.
	''' </summary>
	Private Sub initURL()
		Try

			If _applicationName = "myPlayer" Then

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
					' Retired show views fall back to the catch-up menu item and rewrite
					' defaultView to "catchup_4od", so later runs land in that case instead, with
					' a notice queued in _privateMessage.
					Case "family_guy", "simpsons", "american_dad", "cleveland_show", "scrubs", "24", "snl", "dilbert", "inspector_gadget"
						_menuFourOnDemand.Checked = True
						_privateMessage = "Hulu is no longer accessible via the myPlayer application." + vbCrLf + vbCrLf + "For more information please contact support@myplayer.example"
						_options.defaultView = "catchup_4od"
					Case "spotify"
						_menuSpotify.Checked = True
					Case "live_tv"
						' The channel list is built only once; passing False keeps initChannels
						' from starting the guide-loading thread.
						If _additionalLiveTVChannels.Count = 0 Then
							initChannels(False)
						End If

						_menuLiveTV.Checked = True
					Case "digital_tv"
						_menuLiveHDTV.Checked = True
					Case "global_feeds"
						_menuLiveTVIndex.Checked = True
					Case "live_radio"
						If _additionalLiveRadioStations.Count = 0 Then
							initStations()
						End If

						_menuLiveRadio.Checked = True
					' Unknown or empty view names check the same item as "digital_tv".
					Case Else
						_menuLiveHDTV.Checked = True
				End Select

				_baseURL = getNavigationURL(Nothing)

			Else

				_baseURL = urlSpotify

			End If

		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Called from a worker thread, it re-invokes itself on the UI thread. The handler is removed
	''' before being added so repeated calls leave errorMessageEvent registered once. Images come
	''' from the resource set named after the form plus ".Images" in the assembly _assemblyName.
	''' </summary>
	Friend Sub initPanels()
		If InvokeRequired Then
			Invoke(New initPanelsDelegate(AddressOf initPanels))
		Else
			Try
				RemoveHandler _gifanimator.ErrorMessage, AddressOf errorMessageEvent
				AddHandler _gifanimator.ErrorMessage, AddressOf errorMessageEvent
				Dim rm As New ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))

				' Clearing mypanel discards earlier content, so the three frame fields below are
				' always recreated rather than reused.
				mypanel.Controls.Clear()
				mypanel.Dock = DockStyle.Fill
				mypanel.Location = New Point(0, 0)
				mypanel.BackColor = Color.Black
				mypanel.AutoScroll = True
				mypanel.Visible = Not _options.touchFlo
				Me.Controls.Add(mypanel)
				panelBgd()

				_loadingPanel.Visible = False
				_loadingPanel.BackColor = Color.Black
				_loadingPanel.Size = New Size(88 * scaleX, 50 * scaleY)
				' The size is scaled but the centring offsets are fixed pixels: with screenWidth
				' 240 the panel's left edge is 240 / 2 - 50 = 70.
				_loadingPanel.Location = New Point(screenWidth / 2 - 50, mypanel.Height / 2 - 25)
				Me.Controls.Add(_loadingPanel)

				Dim infoMessage As New Label
				If fontSize = 14 Then
					infoMessage.Font = New Font("Tahoma", 12, FontStyle.Bold)
					infoMessage.Location = New Point(20 * scaleX, 5 * scaleY)
				Else
					infoMessage.Font = New Font("Tahoma", 8, FontStyle.Regular)
					infoMessage.Location = New Point(15 * scaleX, 5 * scaleY)
				End If
				infoMessage.Size = New Size(60 * scaleX, 16 * scaleY)
				infoMessage.Text = "Loading ..."

				' The highlight frames start hidden and live inside the auto-scrolling mypanel, so
				' they move with its content when it scrolls.
				_selectionFrame = New PictureBox
				_selectionFrame.Name = "selectionFrame"
				_selectionFrame.Image = New Bitmap(CType(rm.GetObject("selection"), Image))
				_selectionFrame.SizeMode = PictureBoxSizeMode.StretchImage
				_selectionFrame.Size = New Size(90 * scaleX, 52 * scaleY)
				_selectionFrame.Visible = False
				mypanel.Controls.Add(_selectionFrame)

				_selectionFrameSmall = New PictureBox
				_selectionFrameSmall.Name = "selectionFrameSmall"
				_selectionFrameSmall.Image = New Bitmap(CType(rm.GetObject("selection_category"), Image))
				_selectionFrameSmall.SizeMode = PictureBoxSizeMode.StretchImage
				_selectionFrameSmall.Size = New Size(getScaledWidth(94), 18 * scaleY)
				_selectionFrameSmall.Visible = False
				mypanel.Controls.Add(_selectionFrameSmall)

				_moreFrame = New PictureBox
				_moreFrame.Name = "moreFrame"
				_moreFrame.Image = New Bitmap(CType(rm.GetObject("selection_more"), Image))
				_moreFrame.SizeMode = PictureBoxSizeMode.StretchImage
				_moreFrame.Size = New Size(getScaledWidth(50), 20 * scaleY)
				_moreFrame.Visible = False
				mypanel.Controls.Add(_moreFrame)

				loadingAnimation("Loading ...")
			Catch ex As Exception
				showError(ex.ToString)
			End Try
		End If
	End Sub

	''' <summary>
	''' When loadNowNext is on and loadguide is True, a background InfoThread is started with the
	''' "[load_tv_guide]" command; its results arrive through processInfoEvent. The built-in list is
	''' filled only when empty, and channels.txt is read only while the custom list is empty.
	''' </summary>
	Private Sub initChannels(ByVal loadguide As Boolean)
		Dim channelReader As StreamReader = Nothing
		Try

			If _options.loadNowNext And loadguide Then
				Dim infoThreadClass As New InfoThread
				Dim infoThread As New Thread(New ThreadStart(AddressOf infoThreadClass.execThread))
				AddHandler infoThreadClass.ProcessInfo, AddressOf processInfoEvent
				AddHandler infoThreadClass.ErrorMessage, AddressOf errorMessageEvent
				infoThreadClass.initThread(Me, _baseURL, "[load_tv_guide]", "")
				infoThread.Start()
			End If

			If _additionalLiveTVChannels.Count = 0 Then

				_additionalLiveTVChannels = New ArrayList
				' The check ignores case; a command line containing "streamingplayer" gets the
				' rtsp stream and omits the second built-in channel, otherwise the mms stream and
				' the extra channel are added.
				If _options.tv_cmdline.ToLower.IndexOf("streamingplayer") > -1 Then
					_additionalLiveTVChannels.Add(New addChannel("Sky News (live)", "skynews", "rtsp://live1.wm.skynews.servecast.net/skynews_wmlz_live300k", "All the Latest News"))
				Else
					_additionalLiveTVChannels.Add(New addChannel("Sky News (live)", "skynews", "mms://live1.wm.skynews.servecast.net/skynews_wmlz_live300k", "All the Latest News"))
					_additionalLiveTVChannels.Add(New addChannel("MooVee TV", "moovee", "mms://stream01.prostream.co.uk/moovee?.wma", "MooVee TV"))
				End If
				_additionalLiveTVChannels.Add(New addChannel("ESPN Sports", "http://www.officesnapshots.com/wp-content/uploads/2008/01/espn_logo.jpg", "rtsp://203.0.113.10/espn", "Sports Channel"))

			End If

			If _customLiveTVChannels.Count = 0 Then
				Dim initialChannels As New ArrayList
				If File.Exists(programPath + "channels.txt") Then
					channelReader = New StreamReader(programPath + "channels.txt")
					Dim channelList = channelReader.ReadToEnd.Split(New Char() {CType(vbLf, Char)})
					channelReader.Close()
					For i = 0 To channelList.Length - 1
						Dim foundchan As addChannel
						If channelList(i).IndexOf("|") > -1 Then
							Dim title = channelList(i).Substring(0, channelList(i).IndexOf("|"))
							channelList(i) = channelList(i).Substring(channelList(i).IndexOf("|") + 1)
							If channelList(i).IndexOf("|") > -1 Then
								Dim link = channelList(i).Substring(0, channelList(i).IndexOf("|"))
								' A channel with the same stream is reused and its image and info
								' overwritten, so the file never duplicates a built-in stream; new
								' ones with the excluded stream prefix are kept out of both lists.
								foundchan = getChannelByStream(link, "tv")
								If foundchan Is Nothing Then
									foundchan = New addChannel(title, "", link, "")
									If Not foundchan.stream.StartsWith("mms://itvbrdbnd-itv") Then
										_additionalLiveTVChannels.Add(foundchan)
									End If
								End If
								channelList(i) = channelList(i).Substring(channelList(i).IndexOf("|") + 1)
								If channelList(i).IndexOf("|") > -1 Then
									foundchan.image = channelList(i).Substring(0, channelList(i).IndexOf("|"))
									channelList(i) = channelList(i).Substring(channelList(i).IndexOf("|") + 1)
									If channelList(i).IndexOf("|") > -1 Then
										foundchan.info = channelList(i).Substring(0, channelList(i).IndexOf("|"))
										If channelList(i).Replace(vbCr, "").Replace(vbLf, "").EndsWith("|visible") AndAlso Not foundchan.stream.StartsWith("mms://itvbrdbnd-itv") Then
											_customLiveTVChannels.Add(foundchan)
										End If
									End If
								End If
							End If
						End If
					Next
				Else
					' Without the file the first built-in channel becomes the single shown
					' channel; with a file but no "|visible" line, initialChannels stays empty and
					' so does the custom list.
					initialChannels.Add(_additionalLiveTVChannels(0))
				End If
				If _customLiveTVChannels.Count = 0 And initialChannels.Count > 0 Then _customLiveTVChannels.Add(initialChannels(0))
			End If
		Catch ex As Exception
			' Any failure, including a malformed line, reports the same file-access message; the
			' reader is still closed in Finally, and closing an already closed StreamReader does
			' nothing.
			showInfo("Failed to load custom channels. Please make sure you do not have the channels.txt file open by another application. Resetting your device (or deleting the channels.txt file) should resolve this issue.", "Initialisation Error")
		Finally
			If Not channelReader Is Nothing Then
				channelReader.Close()
			End If
		End Try
	End Sub

	''' <summary>
	''' Unlike initChannels, both station lists are rebuilt on every call, and lines in stations.txt
	''' are matched to existing stations by title rather than by stream.
	''' </summary>
	Private Sub initStations()
		Dim channelReader As StreamReader = Nothing
		Try

			_additionalLiveRadioStations = New ArrayList
			_customLiveRadioStations = New ArrayList
			_additionalLiveRadioStations.Add(New addChannel("Captial Radio", "capitalradio", "http://mediaweb.musicradio.com/show.asx?StreamID=1", "Capital Radio"))
			_additionalLiveRadioStations.Add(New addChannel("Captial Gold", "capitalgold", "http://mediaweb.musicradio.com/show.asx?StreamID=6", "Capital Gold"))
			_additionalLiveRadioStations.Add(New addChannel("Classic FM", "classicfm", "http://mediaweb.musicradio.com/show.asx?StreamID=2", "Classic FM"))
			_additionalLiveRadioStations.Add(New addChannel("Choice FM", "choicefm", "http://mediaweb.musicradio.com/show.asx?StreamID=8", "Choice FM"))

			For i = 0 To _additionalLiveRadioStations.Count - 1
				_defaultLiveRadioStations.Add(CType(_additionalLiveRadioStations(i), addChannel).name)
			Next

			Dim initialRadioStations As New ArrayList
			If File.Exists(programPath + "stations.txt") Then
				channelReader = New StreamReader(programPath + "stations.txt")
				Dim channelList = channelReader.ReadToEnd.Split(New Char() {CType(vbLf, Char)})
				channelReader.Close()
				For i = 0 To channelList.Length - 1
					Dim foundchan As addChannel
					If channelList(i).IndexOf("|") > -1 Then
						Dim title = channelList(i).Substring(0, channelList(i).IndexOf("|"))
						' A title with no match is appended at once, so a line with only a title
						' still adds a station with empty stream, image and info.
						foundchan = getChannelByName(title, "radio")
						If foundchan Is Nothing Then
							foundchan = New addChannel(title, "", "", "")
							_additionalLiveRadioStations.Add(foundchan)
						End If
						channelList(i) = channelList(i).Substring(channelList(i).IndexOf("|") + 1)
						If channelList(i).IndexOf("|") > -1 Then
							foundchan.stream = channelList(i).Substring(0, channelList(i).IndexOf("|"))
							channelList(i) = channelList(i).Substring(channelList(i).IndexOf("|") + 1)
							If channelList(i).IndexOf("|") > -1 Then
								foundchan.image = channelList(i).Substring(0, channelList(i).IndexOf("|"))
								channelList(i) = channelList(i).Substring(channelList(i).IndexOf("|") + 1)
								If channelList(i).IndexOf("|") > -1 Then
									foundchan.info = channelList(i).Substring(0, channelList(i).IndexOf("|"))
									' Only the file's first line is kept as the fallback, and only
									' if it has all five fields; it is used below just when no
									' line is marked visible.
									If i = 0 And _customLiveRadioStations.Count = 0 Then
										initialRadioStations.Add(foundchan)
									End If
									If channelList(i).Replace(vbCr, "").Replace(vbLf, "").EndsWith("|visible") Then
										_customLiveRadioStations.Add(foundchan)
									End If
								End If
							End If
						End If
					End If
				Next
			Else
				initialRadioStations.Add(_additionalLiveRadioStations(0))
			End If
			If _customLiveRadioStations.Count = 0 And initialRadioStations.Count > 0 Then _customLiveRadioStations.Add(initialRadioStations(0))
		Catch ex As Exception
			showError(ex.ToString)
		Finally
			If Not channelReader Is Nothing Then
				channelReader.Close()
			End If
		End Try
	End Sub

	''' <summary>
	''' Only entries of _menuList that are MenuItem objects are disabled; other types are skipped.
	''' </summary>
	Private Sub disableApplication()
		For i = 0 To _menuList.Count - 1
			If TypeOf (_menuList(i)) Is MenuItem Then
				CType(_menuList(i), MenuItem).Enabled = False
			End If
		Next
	End Sub

	Friend Sub applyRestrictions()
	End Sub

	''' <summary>
	''' Navigation runs only when no options, info, account or stream panel, dialog, loading panel
	''' or menu processing is active. Indexes below _programmeThumbs.Count address a single column
	''' of thumbnails; higher indexes address categories laid out two per row, so vertical moves
	''' there step by 2. _moreIndex of -1 means no "more" link is highlighted.
	''' </summary>
	Private Sub myPlayerPPC_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
		Try
			If e.KeyCode = Keys.ProcessKey Then
				Exit Sub
			End If
			If _optionsPanel.Controls.Count = 0 And _infoPanel Is Nothing And _accountPanel Is Nothing And _streamPanel Is Nothing And Not _dialogVisible And Not _loadingPanel.Visible And Not _processingMenu And Not _nonNavigationMenuProcessing Then
				Dim bProgrammeFound As Boolean = False
				Select Case e.KeyCode
					Case Keys.Enter
						' Enter in the focused search box runs the search and returns early,
						' skipping the selection redraw; Finally still runs.
						If Not _searchBox Is Nothing AndAlso _searchBox.Focused Then

							doSearch(sender, e)
							Return

						ElseIf _moreIndex > -1 And _moreIndex < _moreLinks.Count Then

							navigateBack(_moreLinks(_moreIndex), Nothing)

						ElseIf _selectionIndex >= 0 And _selectionIndex < _programmeThumbs.Count Then

							' Thumbnails with an empty Tag do nothing; a played one sets
							' bProgrammeFound so the loading panel is repainted below.
							If CType(_programmeThumbs(_selectionIndex), PictureBox).Tag <> "" Then
								bProgrammeFound = True
								processEpisode(CType(_programmeThumbs(_selectionIndex), PictureBox).Tag)
							End If

						ElseIf _selectionIndex - _programmeThumbs.Count >= 0 And _selectionIndex - _programmeThumbs.Count < _programmeCategories.Count Then

							' On the country-stream base URL a category's Tag is played directly
							' instead of navigated to.
							If _baseURL.StartsWith("http://www.todaypda.com/en/stream/television_country_") Then
								processEpisode(CType(_programmeCategories(_selectionIndex - _programmeThumbs.Count), Label).Tag)
							Else
								navigateLink(_programmeCategories(_selectionIndex - _programmeThumbs.Count), Nothing)
							End If

						End If
					Case Keys.Up
						' Up from index 0 or 1 of a page with categories only moves onto the first
						' "more" link, except on the listed base URLs.
						If _programmeThumbs.Count = 0 And _selectionIndex < 2 And _moreIndex = -1 And _baseURL <> urlHighlights And _baseURL <> urlPremLeague And _baseURL <> urlFourOnDemand And _baseURL <> urlFiveOnDemand And _baseURL <> urlMSNVideo And _baseURL <> urlSBS And _baseURL <> urlHulu And _baseURL <> urlSpotify And _baseURL <> urlLiveHDTV Then
							_moreIndex = 0
						Else
							If _programmeThumbs.Count + _programmeCategories.Count > 0 And _moreIndex > 0 Then
								_moreIndex = -1
							End If
							' With 3 thumbnails, index 6 (third category row) goes to 4, while
							' index 3 or 2 steps by one, so index 3, the first category, goes up
							' to thumbnail 2.
							If _selectionIndex > _programmeThumbs.Count Then
								_selectionIndex -= 2
							Else
								_selectionIndex -= 1
							End If
							If _selectionIndex < 0 Then
								_selectionIndex = 0
							End If
						End If
					Case Keys.Down
						' When content exists, Down first only clears a "more" highlight without
						' moving. The clamp below makes the index -1 when there are no items.
						If _programmeThumbs.Count + _programmeCategories.Count > 0 And _moreIndex > -1 Then
							_moreIndex = -1
						Else
							If _selectionIndex >= _programmeThumbs.Count Then
								_selectionIndex += 2
							Else
								_selectionIndex += 1
							End If
						End If
						If _selectionIndex >= _programmeThumbs.Count + _programmeCategories.Count Then
							_selectionIndex = _programmeThumbs.Count + _programmeCategories.Count - 1
						End If
					' Left steps back one cell in the category grid; in the thumbnail column it
					' only clears the "more" highlight.
					Case Keys.Left
						If _selectionIndex >= _programmeThumbs.Count Then
							_selectionIndex -= 1
							If _selectionIndex < 0 Then
								_selectionIndex = 0
							End If
						Else
							_moreIndex = -1
						End If
					Case Keys.Right
						If _selectionIndex >= _programmeThumbs.Count Then
							_selectionIndex += 1
							If _selectionIndex >= _programmeThumbs.Count + _programmeCategories.Count Then
								_selectionIndex = _programmeThumbs.Count + _programmeCategories.Count - 1
							End If
						Else
							' Right from a thumbnail jumps to a "more" link: at or after
							' _sectionSplit, when set, it selects link 1 at the split index,
							' otherwise link 0 at index 0.
							If _selectionIndex >= _sectionSplit And _sectionSplit <> -1 Then
								_selectionIndex = _sectionSplit
								_moreIndex = 1
							Else
								_selectionIndex = 0
								_moreIndex = 0
							End If
						End If
				End Select

				' The selection is redrawn for every key but Enter, except while the search box
				' has focus and is not parked at Y = 0, where mouse dragging moves it.
				If e.KeyCode <> Keys.Enter Then
					If _searchBox Is Nothing Then
						showSelection(False, False)
					ElseIf Not _searchBox.Focused Or _searchBox.Location.Y = 0 Then
						showSelection(False, False)
					End If
				End If

				' DoEvents lets pending paints run before the loading panel is raised and
				' repainted.
				If bProgrammeFound Then
					Application.DoEvents()
					_loadingPanel.BringToFront()
					_loadingPanel.Invalidate()
				End If
			ElseIf _optionsPanel.Controls.Count > 0 Then
				If (e.KeyCode = Keys.Enter) Then
					' In the download library panel, Enter acts as the first button named
					' "view_button", and only if it is visible.
					If _optionsPanel.Name = "DownloadLibrary" Then
						Dim c As Control
						Dim b As Button
						For Each c In _optionsPanel.Controls

							If TypeOf c Is Button Then
								b = c
								If b.Name = "view_button" Then
									If b.Visible Then
										Me.viewEpisodeFromDevice(b, e)
									End If
									Exit For
								End If
							End If

						Next
					End If
				End If
			End If
		Catch ex As Exception
			showError(ex.ToString)
		Finally
			' Runs on every exit path, including the early Exit Sub and Return, so the flag never
			' stays set.
			_nonNavigationMenuProcessing = False
		End Try
	End Sub

	''' <summary>
	''' Left empty so the background is not erased before Paint copies the full bitmap, which avoids
	''' flicker.
	''' </summary>
	Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
	End Sub

	''' <summary>
	''' klist is rendered into bufferBitmap and copied to the screen in one DrawImage;
	''' bufferGraphics is created on first use only. The screen size is re-read after drawing, so it
	''' affects the next paint.
	''' </summary>
	Private Sub myPlayerPPC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
		If contentLoaded And Not _loadingPanel.Visible Then
			If bufferGraphics Is Nothing Then
				bufferGraphics = Graphics.FromImage(bufferBitmap)
			End If

			klist.Render(bufferGraphics)
			e.Graphics.DrawImage(Me.bufferBitmap, 0, 0)

			_slidingY = klist.slidingY
		End If
		If Me.Name.IndexOf("PPC") > -1 Then
			screenWidth = Screen.PrimaryScreen.Bounds.Width
			screenHeight = Screen.PrimaryScreen.Bounds.Height
		End If
	End Sub

	''' <summary>
	''' _startY records the scroll position at touch start; the form repaints only when klist
	''' handles the press and Timer1 is running.
	''' </summary>
	Private Sub myPlayerPPC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
		If Not klist Is Nothing Then
			_startY = klist.slidingY
			If klist.MouseDown(e) And Timer1.Enabled Then
				Me.Refresh()
			End If
		End If
	End Sub

	''' <summary>
	''' While dragging in touchFlo mode the search box is parked at 0,0 with size 1x1, the Y = 0
	''' state KeyUp tests before redrawing the selection.
	''' </summary>
	Private Sub myPlayerPPC_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
		If Not klist Is Nothing Then
			If _options.touchFlo And klist.drag AndAlso Not _searchBox Is Nothing Then
				If _searchBox.Location.Y <> 0 Then
					_searchBox.Location = New Point(0, 0)
					_searchBox.Size = New Size(1, 1)
				End If
			End If

			klist.MouseMove(e)
			If Timer1.Enabled Then
				Me.Refresh()
			End If
		End If
	End Sub
End Class
