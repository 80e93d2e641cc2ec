Imports System.IO

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form


#Region "Navigation Functions"

    ''' <summary>
    ''' Builds the address for a menu choice in two stages. First it looks for a dynamic menu entry
    ''' that matches the clicked item's path. Failing that, it uses whichever static menu is
    ''' checked. Both stages end at returnResult, so every result gets the same suffixes. If the Try
    ''' block throws, the value result held at that moment is still returned.
    ''' </summary>
    Private Function getNavigationURL(ByVal sender As Object)
        ' Fallback used when no branch below replaces it, or when an exception interrupts the Try
        ' block.
        Dim result As String = urlBBCiPlayer
        Try

            ' Dynamic lookup applies only to menu clicks and only once _dynamicMenu has entries.
            ' Both tests are always evaluated, because And does not short-circuit.
            If _dynamicMenu.Count > 0 And TypeOf (sender) Is MenuItem Then
                Dim selectedMenu As MenuItem = sender
                Dim selectedMenuText As String = selectedMenu.Text
                ' Builds a path of up to three levels, joined with underscores, outermost first.
                ' For example, item "Drama" under "TV" under "Catch Up" gives "Catch Up_TV_Drama".
                If TypeOf selectedMenu.Parent Is MenuItem Then
                    Dim level2MenuText As MenuItem = selectedMenu.Parent
                    selectedMenuText = level2MenuText.Text + "_" + selectedMenuText
                    If TypeOf level2MenuText.Parent Is MenuItem Then
                        Dim level1MenuText As MenuItem = level2MenuText.Parent
                        selectedMenuText = level1MenuText.Text + "_" + selectedMenuText
                    End If
                End If

                ' Removes the "Catch Up_" prefix wherever it appears. The path above becomes
                ' "TV_Drama", which is the key form the dynamic entries are matched against.
                selectedMenuText = selectedMenuText.Replace("Catch Up_", "")
                For menuIndex As Integer = 0 To _dynamicMenu.Count - 1
                    ' Each entry is expected in the form "+key|address". The "|" after the key
                    ' stops "TV" from matching an entry keyed "TV_Drama".
                    If _dynamicMenu(menuIndex).ToString.StartsWith("+" + selectedMenuText + "|") Then
                        ' Keeps only the address part and swaps the VERSION placeholder for
                        ' _version. The first matching entry wins, and later duplicates are
                        ' ignored.
                        result = _dynamicMenu(menuIndex).ToString.Replace("+" + selectedMenuText + "|", "").Replace("VERSION", _version)
                        ' Skips the static menu checks but still passes through returnResult, so
                        ' the suffixes there are added.
                        GoTo returnResult
                    End If
                Next
            End If

            ' Stage 6
            ' Revert TV index URL to previous, static version

            If _menuBBCRadio.Checked = True Then
                ' The checks run in this order, and the first checked menu wins, so if several
                ' items were checked, the earlier one in this list decides.
                result = "http://203.0.113.10/content.aspx?channel=iplayer&category=radio"
            ElseIf _menuLiveTV.Checked = True Then ' Live TV
                result = urlLiveTV
            ElseIf _menuLiveHDTV.Checked = True Then ' Live HDTV
                result = urlLiveHDTV
            ElseIf _menuLiveTVIndex.Checked = True Then ' Live TV Index
                result = "http://www.todaypda.com/en/stream/television.html"
            ElseIf _menuLiveRadio.Checked = True Then 'BBC Radio
                result = urlLiveRadio
            ElseIf _menuITVCatchUp.Checked = True Then ' ITV Catch UP
                result = urlITV
            ElseIf _menuPremLeague.Checked = True Then ' Prem league
                result = urlPremLeague
            ElseIf _menuEuropeanFootball.Checked = True Then ' European Football
                ' Reuses the urlSBS address with a category filter appended, instead of a
                ' dedicated constant.
                result = urlSBS + "&category=European Football"
            ElseIf _menuHighlights.Checked = True Then ' Highlights
                result = urlHighlights
            ElseIf _menuFourOnDemand.Checked = True Then ' FourOnDemand
                result = urlFourOnDemand
            ElseIf _menuFiveOnDemand.Checked = True Then ' FiveOnDemand
                result = urlFiveOnDemand
            ElseIf _menuMSNVideo.Checked Then ' MSN Video
                result = urlMSNVideo
            ElseIf _menuSBS.Checked Then ' SBS TV
                result = urlSBS
            ElseIf _menuSpotify.Checked Or _baseURL.StartsWith(urlSpotify) Then
                If TypeOf (sender) Is MenuItem Then
                    Dim menuitem As MenuItem = sender
                    If menuitem.Text = "Delete Cached Play List" Then
                        ' Only tries the cache delete when the current address names a playlist
                        ' and the local Playlists folder exists.
                        If _baseURL.IndexOf("playlists=") > -1 And Directory.Exists(programPath + "Playlists\") Then
                            ' The offset 10 is the length of "playlists=", so idx starts at the
                            ' playlist value. The next line cuts it at the following "&", and
                            ' Substring throws if none follows.
                            Dim idx As String = _baseURL.Substring(_baseURL.IndexOf("playlists=") + 10)
                            ' Cached files are named user_playlist.pls, with any "[img]" marker
                            ' removed. With user "u1" and value "[img]abc", the file is
                            ' u1_abc.pls.
                            idx = _options.spotifyUser + "_" + idx.Substring(0, idx.IndexOf("&")).Replace("[img]", "")
                            If File.Exists(programPath + "Playlists\" + idx + ".pls") Then
                                Dim df As New FileInfo(programPath + "Playlists\" + idx + ".pls")
                                ' Clears attributes such as read-only before deleting, so that
                                ' Delete does not fail on a protected file.
                                df.Attributes = FileAttributes.Normal
                                df.Delete()
                            End If
                        End If
                        result = urlSpotify 'This will give us the "Special Artists" menu
                    Else
                        result = urlSpotify
                    End If
                Else
                    result = urlSpotify
                End If
            Else ' Default to BBC iPlayer
                ' Default branch: derives a category from the clicked menu text. An empty value
                ' means the plain urlBBCiPlayer page.
                Dim out As String = ""
                If TypeOf (sender) Is MenuItem Then
                    Dim menuitem As MenuItem = sender
                    ' "Recently Added" deliberately leaves out empty, so it maps to the base
                    ' address rather than a category.
                    If menuitem.Text <> "Recently Added" Then ' Changed from "Today's Pick" for clarity [18.05.10]
                        out = menuitem.Text
                    End If
                    ' Three labels need explicit slugs. Other labels are only lowercased below, so
                    ' "Comedy" becomes "comedy", while "Northern Ireland" must become
                    ' "northern_ireland".
                    Select Case out
                        Case "Audio Described" ' Added [18.05.10]
                            out = "audiodescribed"
                        Case "Northern Ireland"
                            out = "northern_ireland"
                        Case "Religion and Ethics"
                            out = "religion_and_ethics"
                    End Select
                End If
                If out = "" Then
                    result = urlBBCiPlayer
                Else
                    result = "http://203.0.113.10/content.aspx?channel=iplayer&category=" + out.ToLower
                End If
            End If
        Catch ex As Exception
            ' Errors are shown only in debug mode. Otherwise the address chosen so far is returned
            ' silently.
            If _options.debugmode Then
                showError(ex.ToString)
            End If
        End Try

returnResult:

        ' Only content.aspx-style addresses, recognised by "channel=", get the registration key,
        ' and only when running as "myPlayer".
        If result.IndexOf("channel=") > -1 And _applicationName = "myPlayer" Then
            result = result + "&reg=" + _options.registrationKey
            ' The vga flag is added only for hulu channels on double-scale screens.
            If result.IndexOf("channel=hulu") > -1 And scaleX = 2 Then
                result = result & "&vga=true"
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Central handler for most clickable controls. It decides _baseURL from the sender, a pending
    ''' search or the menu state, adjusts urlSpotify addresses, and then loads the page. The order
    ''' matters: clearPanel runs before _baseURL changes, and loadPage runs last, using the final
    ''' value.
    ''' </summary>
    Private Sub navigateLink(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' While a mandatory update is pending, all navigation is blocked.
        If _updateMandatory = True Then Exit Sub
        Try

            clearPanel()

            ' For link labels, buttons and text boxes, the target address is carried in the
            ' control's Tag.
            If TypeOf sender Is System.Windows.Forms.LinkLabel Then
                Dim namedLink As LinkLabel = CType(sender, LinkLabel)
                _baseURL = namedLink.Tag.ToString()
            ElseIf TypeOf sender Is System.Windows.Forms.Button Then
                Dim namedLink As Button = CType(sender, Button)
                _baseURL = namedLink.Tag.ToString()
            ElseIf TypeOf sender Is System.Windows.Forms.TextBox Then
                Dim namedLink As TextBox = CType(sender, TextBox)
                _baseURL = namedLink.Tag.ToString()
            Else
                ' Is it a Spotify PictureBox?
                Dim bSpotifyButton As Boolean = False
                If TypeOf sender Is System.Windows.Forms.PictureBox Then
                    ' A picture box sized exactly 180x35, scaled, is treated as the urlSpotify
                    ' home button. Any picture box of another size falls to the Tag test.
                    If CType(sender, PictureBox).Width = 180 * scaleX And CType(sender, PictureBox).Height = 35 * scaleY Then
                        _baseURL = urlSpotify
                        bSpotifyButton = True
                    Else
                        If Not CType(sender, PictureBox).Tag Is Nothing Then
                            _baseURL = CType(sender, PictureBox).Tag.ToString()
                            bSpotifyButton = True
                        Else
                            ' An untagged picture box that is not the search button clears the
                            ' search, so a typed search only survives when the search button
                            ' itself triggers navigation.
                            If CType(sender, PictureBox).Name <> "SearchButton" Then
                                _searchValue = "" ' Reset search value
                            End If
                        End If
                    End If
                End If
                If Not bSpotifyButton Then
                    If _searchValue <> "" Then
                        Dim isSpotifyMusicMenu As Boolean = False
                        If TypeOf (sender) Is MenuItem Then
                            Dim menuItem As MenuItem = CType(sender, MenuItem)
                            If Not menuItem.Parent Is Nothing Then
                                ' Only the parent's string form is checked for "Music", so any
                                ' item under such a menu counts as a music search.
                                If menuItem.Parent.ToString().IndexOf("Music") > -1 Then
                                    isSpotifyMusicMenu = True
                                End If
                            End If
                        End If
                        ' Stage 6 - Maintain Spotify Settings
                        If _searchValue.ToLower().Replace("the", "").Replace(" ", "") = "premierleague" Then
                            _baseURL = urlPremLeague
                        ElseIf _baseURL.StartsWith(urlSpotify) Or isSpotifyMusicMenu Then
                            ' Builds a urlSpotify search carrying the result limit and
                            ' credentials. The password goes through encryptParam, and the search
                            ' text is URL-escaped.
                            _baseURL = urlSpotify & "&search=" & Uri.EscapeDataString(_searchValue) & "&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                        ElseIf _baseURL.IndexOf("channel=iplayer&category=radio") > -1 Then
                            ' If the current page is the radio category, the search is a radio
                            ' search. Otherwise it falls through to a general search below.
                            _baseURL = "http://203.0.113.10/content.aspx?channel=iplayer&category=search_radio:" & Uri.EscapeDataString(_searchValue)
                        Else
                            ' Otherwise assume it's iPlayer
                            ' Stage 6 - Change to myPlayer URL
                            _baseURL = "http://203.0.113.10/content.aspx?channel=iplayer&category=search_" & Uri.EscapeDataString(_searchValue)
                        End If
                    Else
                        ' With no search pending, the address comes from the menu logic in
                        ' getNavigationURL.
                        _baseURL = CStr(getNavigationURL(sender))
                    End If
                End If
            End If

            ' Post-processing applies only to urlSpotify addresses that carry parameters. The
            ' plain base address skips it.
            If _baseURL.StartsWith(urlSpotify) And CType(_baseURL.IndexOf("&"), Int32) > -1 Then
                If CType(_baseURL.IndexOf("&view=settings"), Int32) > -1 Then
                    ' The settings view is shown as a dialog rather than loaded as a page, and the
                    ' address is reset to the base.
                    showSpotifySettings(Nothing, Nothing)
                    _baseURL = urlSpotify
                Else
                    ' Without a stored user name, the method exits before loadPage, leaving the
                    ' already cleared panel in place.
                    If _options.spotifyUser = "" Then
                        showInfo("Please enter your Spotify user name and password via the Spotify Settings menu to use the mySpot application." + vbCrLf + vbCrLf + "You can register a new account at http://www.spotify.com", "Spotify Login Required")
                        Exit Sub
                    End If
                    ' The "[img]" marker is inserted once. The IndexOf check stops a second
                    ' insertion when the same address is processed again.
                    If _options.showAlbumCovers And _baseURL.IndexOf("[img]") = -1 Then
                        Dim imgmax As String = ""
                        If _baseURL.IndexOf("&max=") > -1 Then
                            imgmax = _baseURL.Substring(_baseURL.IndexOf("&max="))
                            _baseURL = _baseURL.Replace(imgmax, "")
                        End If
                        ' Inserts "[img]" after the last "=". For "...&search=abc&max=20", the
                        ' &max part is removed first, the value becomes "&search=[img]abc", and
                        ' "&max=20" is then put back. This keeps the marker off the max value.
                        _baseURL = _baseURL.Substring(0, _baseURL.LastIndexOf("=") + 1) & "[img]" & _baseURL.Substring(_baseURL.LastIndexOf("=") + 1)
                        If imgmax <> "" Then
                            _baseURL = _baseURL & imgmax
                        End If
                    End If
                End If
            End If

            loadPage(False)
        Catch ex As Exception
            showError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The last history entry is treated as the current page. Going back drops it and then takes
    ''' the entry before it.
    ''' </summary>
    Private Sub navigateBack(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _updateMandatory = True Then Exit Sub
        Try

            clearPanel()
            ' Removes the current page. With a single entry, this empties the list, and the
            ' fallback below is used.
            If _pageHistory.Count > 0 Then
                'Remove current page
                _pageHistory.RemoveAt(_pageHistory.Count - 1)
            End If
            If _pageHistory.Count > 0 Then
                'Get previous page from history
                _searchValue = ""
                _baseURL = _pageHistory(_pageHistory.Count - 1)
                ' The previous page is taken out of the list as well as read, so only earlier
                ' entries remain afterwards.
                _pageHistory.RemoveAt(_pageHistory.Count - 1)
            Else
                ' With no history left, a link label sender supplies its Tag as the back target.
                ' Any other sender goes to urlBBCiPlayer.
                If TypeOf sender Is System.Windows.Forms.LinkLabel Then
                    'Get back link
                    Dim namedLink As LinkLabel = CType(sender, LinkLabel)
                    _baseURL = namedLink.Tag
                Else
                    'Default
                    _baseURL = urlBBCiPlayer
                End If
            End If
            loadPage(False)
        Catch ex As Exception
            showError(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Adds the currently highlighted channel to the custom live TV list. The channel is found by
    ''' position relative to the small selection frame, then saved and confirmed to the user.
    ''' </summary>
    Private Sub addChannelToFavourites(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim x, y As Int32
            x = 0
            y = 0
            ' Finds where the small selection frame sits. If it is missing, x and y stay 0.
            For Each ctl As Control In mypanel.Controls
                If TypeOf ctl Is PictureBox Then
                    Dim picBox As PictureBox = CType(ctl, PictureBox)
                    If picBox.Name = "selectionFrameSmall" Then
                        x = picBox.Location.X
                        y = picBox.Location.Y
                    End If
                End If
            Next
            Dim newChannel As addChannel = Nothing
            For Each ctl As Control In mypanel.Controls
                If TypeOf ctl Is LinkLabel Then
                    Dim lnklbl As LinkLabel = CType(ctl, LinkLabel)
                    ' The selected entry is the link label or button placed at offset (2, 8),
                    ' scaled, from the frame, so this match depends on the layout code keeping
                    ' that offset.
                    If lnklbl.Location.X = x + 2 * scaleX And lnklbl.Location.Y = y + 8 * scaleY Then
                        If Not lnklbl.Tag Is Nothing Then
                            ' Loads the channel list first if it is still empty, so the duplicate
                            ' check below compares against the full list.
                            If _additionalLiveTVChannels.Count = 0 Then
                                initChannels(False)
                            End If
                            newChannel = New addChannel(lnklbl.Text, "feed", lnklbl.Tag.ToString(), lnklbl.Text)
                        End If
                        ' Stops at the first control at that position, even if it has no Tag and
                        ' so yields no channel.
                        Exit For
                    End If
                ElseIf TypeOf ctl Is Button Then
                    Dim btn As Button = CType(ctl, Button)
                    If btn.Location.X = x + 2 * scaleX And btn.Location.Y = y + 8 * scaleY Then
                        If Not btn.Tag Is Nothing Then
                            If _additionalLiveTVChannels.Count = 0 Then
                                initChannels(False)
                            End If
                            newChannel = New addChannel(btn.Text, "feed", btn.Tag.ToString(), btn.Text)
                        End If
                        Exit For
                    End If
                End If
            Next
            If Not newChannel Is Nothing Then
                Dim streams As ArrayList = New ArrayList
                For i As Integer = 0 To _additionalLiveTVChannels.Count - 1
                    Dim chan As addChannel = CType(_additionalLiveTVChannels(i), addChannel)
                    streams.Add(chan.name + "|" + chan.stream)
                Next
                ' Duplicates are detected by the "name|stream" pair. The same name with a
                ' different stream still counts as new.
                If Not streams.Contains(newChannel.name + "|" + newChannel.stream) Then
                    _additionalLiveTVChannels.Add(newChannel)
                    _customLiveTVChannels.Add(newChannel)
                    ' The new channel goes into both lists, but only the custom list is saved
                    ' here.
                    saveCustomChannels(sender, e)
                    Dim msg As ConfirmDialog = New ConfirmDialog()
                    msg.Text = _applicationName
                    msg.fontSize = fontSize
                    msg.screenHeight = screenHeight
                    msg.screenWidth = screenWidth
                    msg.scaleX = scaleX
                    msg.scaleY = scaleY
                    msg.QueryTitle.Text = "TV Favourite Added"
                    msg.QueryText.Text = newChannel.name + " has successfully been added to your Live TV Favourites"
                    msg.YesButton.Text = "OK"
                    ' The No button is hidden and Yes is relabelled "OK" and moved 38 pixels
                    ' right, turning the confirm dialog into a single-button notice.
                    msg.YesButton.Location = New System.Drawing.Point(msg.YesButton.Location.X + 38, msg.YesButton.Location.Y)
                    msg.NoButton.Visible = False
                    msg.ShowDialog()
                End If
            End If
        Catch ex As Exception
            showError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Closes any open info panel before handling the episode click. DoEvents lets the form repaint
    ''' without it first.
    ''' </summary>
    Private Sub clickEpisodeFromInfoPanel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not _infoPanel Is Nothing Then
            _infoPanel.Dispose()
            _infoPanel = Nothing
            Application.DoEvents()
        End If
        clickEpisode(sender, e)
    End Sub
    ''' <summary>
    ''' Same as above, but hands the click to navigateLink.
    ''' </summary>
    Private Sub navigateFromInfoPanel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not _infoPanel Is Nothing Then
            _infoPanel.Dispose()
            _infoPanel = Nothing
            Application.DoEvents()
        End If
        navigateLink(sender, e)
    End Sub

#End Region


#Region "Helper Functions"

    ''' <summary>
    ''' Rebuilds the off-screen buffer and resets klist for the current screen size. It does nothing
    ''' when klist is Nothing.
    ''' </summary>
    Private Sub refreshRenderer()
        If Not klist Is Nothing Then
            Dim length As Integer

            length = screenWidth
            ' The buffer is a square with the longer screen side, so it covers both orientations.
            ' For example, 240x320 gives a 320x320 bitmap.
            If screenHeight > screenWidth Then length = screenHeight
            ' Old graphics and bitmap objects are disposed before being replaced.
            If Not bufferGraphics Is Nothing Then bufferGraphics.Dispose()
            If Not bufferBitmap Is Nothing Then bufferBitmap.Dispose()
            bufferBitmap = New Bitmap(length, length)
            bufferGraphics = Graphics.FromImage(bufferBitmap)
            klist.clearItems()
            klist.reDim(screenWidth, screenHeight)
            klist.clearScreen()
            Me.Invalidate()
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the current page in a fixed order: clear the panel, rebuild the renderer on touchFlo
    ''' devices, rebuild the panels if a refresh was flagged, then load.
    ''' </summary>
    Private Sub refreshPage()
        clearPanel()
        If _options.touchFlo Then
            refreshRenderer()
        End If
        If _refreshPending Then
            initPanels()
            ' The flag is cleared only after initPanels has succeeded.
            _refreshPending = False
        End If
        loadPage(True)
    End Sub

    ''' <summary>
    ''' Shows the loading panel with a caption and an animation. It disables mypanel while loading.
    ''' There are two placements: over the selection frame for streaming, or centred on the screen
    ''' otherwise.
    ''' </summary>
    Private Sub loadingAnimation(ByVal msg As String)
        Try
            mypanel.Enabled = False
            For Each ctl As Control In _loadingPanel.Controls
                If TypeOf ctl Is Label Then
                    CType(ctl, Label).Text = msg
                End If
            Next
            ' Stage 6
            ' See how the bitmap is created during the start up
            Dim captionYOffset As Integer = 0
            Dim captionXOffset As Integer = 0
            ' captionYOffset takes care of the special background of the iPlayer application
            If msg = "Streaming ..." And Not _baseURL.StartsWith("http://www.todaypda.com/") Then
                If _baseURL.StartsWith(urlSpotify) Then
                    _loadingPanel.Size = New Size(50 * scaleX, 50 * scaleY)
                    captionXOffset = 2 * scaleX
                Else
                    _loadingPanel.Size = New Size(87 * scaleX, 49 * scaleY)
                    captionXOffset = 21 * scaleX
                End If
                captionYOffset = 2 * scaleY
                Dim yadj As Integer = 0
                ' Because And binds tighter than Or, the urlLiveTV exclusion applies only to the
                ' urlLiveHDTV test. The other prefixes get the 6-unit shift on their own.
                If _baseURL.StartsWith(urlHighlights) Or _baseURL.StartsWith(urlITV) Or _baseURL.StartsWith(urlPremLeague) Or _baseURL.StartsWith(urlFourOnDemand) Or _baseURL.StartsWith(urlFiveOnDemand) Or _baseURL.StartsWith(urlMSNVideo) Or _baseURL.StartsWith(urlSBS) Or _baseURL.StartsWith(urlHulu) Or _baseURL.StartsWith(urlSpotify) Or _baseURL.StartsWith(urlLiveHDTV) And _baseURL.IndexOf(urlLiveTV) = -1 Then
                    yadj = 6
                End If
                ' Places the panel just inside the selection frame, corrected for the current
                ' scroll offset _slidingY.
                _loadingPanel.Location = New Point(_selectionFrame.Location.X + 1 * scaleX, _selectionFrame.Location.Y + 1 * scaleY - _slidingY + (yadj * scaleY))
            Else
                If scaleY = 2 Then
                    If _applicationName = "mySpot" Then
                        _loadingPanel.Size = New Size(92, 92)
                        ' Centred placement. The size depends on screen scale and application
                        ' name, and the offsets nudge the panel slightly left and up of the exact
                        ' centre.
                        _loadingPanel.Location = New Point(screenWidth / 2 - getScaledWidth(24), screenHeight / 2 - 50 * scaleY)
                    Else
                        _loadingPanel.Size = New Size(90, 90)
                        _loadingPanel.Location = New Point(screenWidth / 2 - getScaledWidth(24), screenHeight / 2 - 51 * scaleY)
                    End If
                Else
                    _loadingPanel.Size = New Size(46, 46)
                    _loadingPanel.Location = New Point(screenWidth / 2 - getScaledWidth(26), screenHeight / 2 - 51 * scaleY) 'Updated from 14 to 26 [18.05.10]
                End If
            End If
            '' this panel was behind the second line menu & hidden blank on many screens - move it to the front 
            _loadingPanel.Visible = True
            _loadingPanel.BringToFront()
            _loadingPanel.Invalidate()

            If scaleY = 2 Then
                ' Animation frames come from the form's ".Images" resources in the assembly named
                ' by _assemblyName.
                Dim rm As Resources.ResourceManager = New Resources.ResourceManager(Me.Name + ".Images", Reflection.Assembly.Load(_assemblyName))
                If _applicationName = "mySpot" Then
                    Dim bufferBitmap = CType(New Bitmap(CType(rm.GetObject("play_anim"), System.Drawing.Image)), Global.System.Drawing.Bitmap)
                    ' The frame size passed here matches the panel size set above: 92, 90 or 46.
                    _gifanimator.startAnimation(_loadingPanel, msg, bufferBitmap, 92, 100, 200, captionXOffset, captionYOffset)
                Else
                    Dim bufferBitmap = CType(New Bitmap(CType(rm.GetObject("animation_blur"), System.Drawing.Image)), Global.System.Drawing.Bitmap)
                    _gifanimator.startAnimation(_loadingPanel, msg, bufferBitmap, 90, 100, 200, captionXOffset, captionYOffset)
                End If
            Else ' Small screens
                Dim rm As Resources.ResourceManager = New Resources.ResourceManager(Me.Name + ".Images", Reflection.Assembly.Load(_assemblyName))
                If _applicationName = "mySpot" Then
                    Dim bufferBitmap = CType(New Bitmap(CType(rm.GetObject("play_anim_small"), System.Drawing.Image)), Global.System.Drawing.Bitmap)
                    _gifanimator.startAnimation(_loadingPanel, msg, bufferBitmap, 46, 100, 200, captionXOffset, captionYOffset)
                Else
                    Dim bufferBitmap = CType(New Bitmap(CType(rm.GetObject("animation_small_blur"), System.Drawing.Image)), Global.System.Drawing.Bitmap)
                    _gifanimator.startAnimation(_loadingPanel, msg, bufferBitmap, 46, 100, 200, captionXOffset, captionYOffset)
                End If
            End If

        Catch ex As Exception
            showError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' After clicking, moves focus to TextBox1 so that no visible control keeps a focus rectangle.
    ''' A text box sender also has its selection cleared.
    ''' </summary>
    Private Sub hideFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            'ensure focus is set on something unobtrusive i.e. the textbox to hide focus
            If TypeOf (sender) Is System.Windows.Forms.TextBox Then
                Dim txt As System.Windows.Forms.TextBox = CType(sender, System.Windows.Forms.TextBox)
                txt.SelectionStart = 0
                txt.SelectionLength = 0
            End If
            ' Seems to fix the issue whereby the Pause screen option on Touch Flos does not work
            ' as the focus is left on the button element due to the way that the HTML is re-loaded
            ' for every hover event
            TextBox1.Focus()
        Catch ex As Exception
            showError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Draws a vertical gradient strip, docked to the top of mypanel.
    ''' </summary>
    Private Sub panelBgd()
        'use the colour to make a background image
        Dim clrend As Drawing.Color
        Dim clrstart As Drawing.Color
        Dim redStep, greenStep, blueStep As Double
        Dim r, g, b, x, y As Integer
        clrstart = Drawing.Color.FromArgb(60, 60, 60)
        clrend = Drawing.Color.FromArgb(4, 4, 4)

        Try
            Dim pb As PictureBox = New PictureBox()
            pb.Name = "panelBgd"
            pb.Width = Me.mypanel.Width
            pb.Height = 32 * scaleY
            Dim bmp As Bitmap = New Bitmap(pb.Width, pb.Height)
            redStep = -0.6
            greenStep = -0.6
            blueStep = -0.6

            ' Every column is identical, because each colour depends only on y. It starts at 60
            ' and falls by about 1.67 per row.
            For x = 0 To pb.Width - 1
                For y = 0 To pb.Height - 1
                    ' Dividing by -0.6 makes the value fall faster than y. At y=10 it is 60 +
                    ' round(-16.67) = 43, and from y=36 it clamps to 0. A 32-row strip ends at 8,
                    ' while a 64-row strip is black from row 36.
                    r = Math.Max(Math.Min(clrstart.R + Math.Round(y / redStep), 255), 0)
                    g = Math.Max(Math.Min(clrstart.G + Math.Round(y / greenStep), 255), 0)
                    b = Math.Max(Math.Min(clrstart.B + Math.Round(y / blueStep), 255), 0)
                    bmp.SetPixel(x, y, Drawing.Color.FromArgb(r, g, b))
                Next
            Next
            pb.Image = bmp
            pb.Dock = DockStyle.Top
            Me.mypanel.Controls.Add(pb)
        Catch ex As Exception
            showError(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Creates one programme thumbnail in mypanel at the given offsets and records it in
    ''' _programmeThumbs. The picture box is returned even if setup threw part-way.
    ''' </summary>
    Private Function displayProgrammeThumbnail(ByVal html As String, ByVal episodelist As ArrayList, ByVal imagelist As ArrayList, ByVal imagecount As Integer, ByVal xoffset As Integer, ByVal yoffset As Integer) As PictureBox


        Dim pcbxThumb As New PictureBox
        Dim episode As String = ""

        Try
            ' Set picture dimensions
            If _baseURL.IndexOf(urlLiveHDTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1 Then ' Scaled up from orig 64 [18.05.10]
                pcbxThumb.Size = New Size(66 * scaleX, 37 * scaleY)
            ElseIf _baseURL.StartsWith(urlSpotify) Then
                pcbxThumb.Size = New Size(48 * scaleX, 48 * scaleY)
            Else
                pcbxThumb.Size = New Size(86 * scaleX, 48 * scaleY)
            End If
            If Not _options.touchFlo Then pcbxThumb.SizeMode = PictureBoxSizeMode.StretchImage ' Stage 6
            ' Set image
            If imagecount < imagelist.Count Then
                ' The image is taken from imageCache at the index where its address appears in
                ' imageURLs. If the address is not found, the box stays empty and untagged.
                If imageURLs.IndexOf(imagelist(imagecount).ToString) > -1 Then
                    pcbxThumb.Image = CType(imageCache(imageURLs.IndexOf(imagelist(imagecount).ToString)), Image)
                    episode = episodelist(imagecount)
                    pcbxThumb.Tag = episode
                End If
            Else
                pcbxThumb.BackColor = Color.Gray
            End If
            ' Set position
            If _baseURL.StartsWith(urlSpotify) Then
                ' Thumbnails are centred in an 86x48 cell. A 66x37 one sits 10 right and (48-37)/2
                ' = 5.5, rounded to 6, down at scale 1. urlSpotify thumbnails are only centred
                ' vertically.
                pcbxThumb.Location = New Point(xoffset, yoffset + ((48 * scaleY) - pcbxThumb.Height) / 2)
            Else
                pcbxThumb.Location = New Point(xoffset + ((86 * scaleX) - pcbxThumb.Width) / 2, yoffset + ((48 * scaleY) - pcbxThumb.Height) / 2)
            End If
            ' Add program click action
            If pcbxThumb.Tag <> "" Then
                AddHandler pcbxThumb.Click, AddressOf clickEpisode
            End If
            ' Add to form
            Me.mypanel.Controls.Add(pcbxThumb)
            _programmeThumbs.Add(pcbxThumb)
        Catch ex As Exception
            showError(ex.ToString())
        End Try

        Return pcbxThumb 'Updated from currently selected thumbnail to the pcbxThumb object created - [03.05.10]

    End Function

    ''' <summary>
    ''' Returns an episode length in whole minutes, or 0 when it cannot be found. Lookup happens
    ''' only on pages under the fixed prefix tested here, by finding the episode's crid in
    ''' _currentHTML.
    ''' </summary>
    Private Function getDurationInMinutes(ByVal episodetag As String) As Integer
        Dim res As Integer = 0
        Try
            Dim buffer As String = ""
            Dim crid As String = ""
            If _baseURL.StartsWith("http://www.itv.com/") Then
                If episodetag.ToString.IndexOf("crid=") > -1 Then
                    ' The offset 5 is the length of "crid=". The value ends at the next "&", and
                    ' if there is none, Substring throws, the error is shown and 0 is returned.
                    crid = episodetag.ToString.Substring(episodetag.ToString.IndexOf("crid=") + 5)
                    crid = crid.Substring(0, crid.IndexOf("&"))
                    buffer = _currentHTML
                End If
            End If
            ' Otherwise the buffer stays empty, so this test fails and 0 is returned.
            If buffer.IndexOf("<VideoID>" + crid + "</VideoID>") > -1 Then
                buffer = buffer.Substring(buffer.IndexOf("<VideoID>" + crid + "</VideoID>"))
                If buffer.IndexOf("<DurationInSeconds>") > -1 Then
                    ' The offset 19 is the length of "<DurationInSeconds>". The number runs up to
                    ' the next closing tag.
                    buffer = buffer.Substring(buffer.IndexOf("<DurationInSeconds>") + 19)
                    ' The / operator gives a Double, and CInt rounds to the nearest even integer.
                    ' So 90 seconds gives 2, 150 gives 2, and 29 gives 0.
                    res = CInt(Int32.Parse(buffer.Substring(0, buffer.IndexOf("</"))) / 60)
                End If
            End If
        Catch ex As Exception
            showError(ex.ToString())
        End Try
        Return res
    End Function

#End Region

End Class
