Imports System.ComponentModel
Imports System.IO
Imports System.Math
Imports System.Reflection
Imports System.Security.Cryptography
Imports Microsoft.Win32

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "Navigation"

    ''' <summary>
    ''' Works out the address for a menu or other sender, starting from urlBBCiPlayer. It tries the
    ''' dynamic menu entries first, then the checked static menus in the order listed, then an
    ''' iPlayer category taken from the item text. navigateLink stores the result in _baseURL.
    ''' </summary>
    Private Function getNavigationURL(ByVal sender As Object)
        Dim url As String

        ' Set base url
        url = urlBBCiPlayer

        ' Check for dynamic defs
        Try
            Dim dynamicURL As String
            ' A dynamic key is the item text joined with up to two parent menu texts by "_". For
            ' example, "Drama" under "TV" under "Catch Up" gives "Catch Up_TV_Drama", which the
            ' next steps reduce to "TV_Drama" and match against an entry beginning "+TV_Drama|".
            If _dynamicMenu.Count > 0 And TypeOf (sender) Is MenuItem Then

                Dim itm As MenuItem
                itm = CType(sender, MenuItem)
                dynamicURL = itm.Text

                Dim parenti As MenuItem
                Dim parentii As MenuItem
                If itm.Parent IsNot Nothing AndAlso TypeOf (itm.Parent) Is MenuItem Then
                    parenti = CType(itm.Parent, MenuItem)
                    dynamicURL = parenti.Text & "_" & dynamicURL
                    If parenti.Parent IsNot Nothing AndAlso TypeOf (parenti.Parent) Is MenuItem Then
                        parentii = CType(parenti.Parent, MenuItem)
                        dynamicURL = parentii.Text & "_" & dynamicURL
                    End If
                End If
                ' The "Catch Up_" prefix is stripped, so keys for items under that menu leave it
                ' out.
                dynamicURL = dynamicURL.Replace("Catch Up_", "")

                For i As Integer = 0 To _dynamicMenu.Count - 1
                    If _dynamicMenu(i).ToString.StartsWith("+" & dynamicURL & "|") Then
                        ' The address is whatever follows the "+key|" prefix in the entry, with
                        ' the VERSION token replaced by _version.
                        url = _dynamicMenu(i).ToString.Replace("+" & dynamicURL & "|", "").Replace("VERSION", _version)
                        ' Leaving the Try here skips the static menus and the hdtv login step, but
                        ' the registration key block below still runs. With no match, the first
                        ' checked static menu below wins.
                        Exit Try
                    End If
                Next
            End If

            ' Static defs
            If _menuBBCRadio.Checked Then
                url = "http://203.0.113.10/content.aspx?channel=iplayer&category=radio"
            ElseIf _menuLiveTV.Checked Then
                url = urlLiveTV
            ElseIf _menuLiveHDTV.Checked Then
                url = urlLiveHDTV
            ElseIf _menuLiveTVIndex.Checked Then
                url = "http://www.todaypda.com/en/stream/television.html"
            ElseIf _menuLiveRadio.Checked Then
                url = urlLiveRadio
            ElseIf _menuITVCatchUp.Checked Then
                url = urlITV
            ElseIf _menuPremLeague.Checked Then
                url = urlPremLeague
            ElseIf _menuEuropeanFootball.Checked Then
                ' European football reuses the urlSBS feed, narrowed by a category parameter.
                url = urlSBS & "&category=European Football"
            ElseIf _menuHighlights.Checked Then
                url = urlHighlights
            ElseIf _menuFourOnDemand.Checked Then
                url = urlFourOnDemand
            ElseIf _menuFiveOnDemand.Checked Then
                url = urlFiveOnDemand
            ElseIf _menuMSNVideo.Checked Then
                url = urlMSNVideo
            ElseIf _menuSBS.Checked Then
                url = urlSBS
            ElseIf _menuSpotify.Checked Or _baseURL.StartsWith(urlSpotify) Then

                ' Check for delete playlist
                If TypeOf (sender) Is MenuItem Then
                    ' Every path through this branch ends at urlSpotify. Deleting the cached
                    ' playlist file is the only extra effect.
                    Dim mi As MenuItem = CType(sender, MenuItem)
                    If mi.Text = "Delete Cached Play List" Then

                        If _baseURL.IndexOf("playlists=") > -1 And Directory.Exists(programPath & "Playlists\") Then
                            ' Remove play list url
                            Dim playlistID As String = _baseURL.Substring(_baseURL.IndexOf("playlists=") + 10)
                            ' Builds the cached file name from the id after "playlists=", which is
                            ' 10 characters long. For "playlists=[img]abc&max=5", the id is cut at
                            ' the next "&" to give "[img]abc". The marker is removed, leaving
                            ' "abc", and the name becomes spotifyUser & "_abc". An "&" must follow
                            ' the id.
                            playlistID = _options.spotifyUser & "_" & playlistID.Substring(0, playlistID.IndexOf("&")).Replace("[img]", "")
                            ' Delete play list
                            If File.Exists(programPath & "Playlists\" & playlistID & ".pls") Then
                                Dim theFile As New FileInfo(programPath & "Playlists\" & playlistID & ".pls")
                                ' The attributes are reset first because FileInfo.Delete fails on
                                ' a read-only file.
                                theFile.Attributes = FileAttributes.Normal
                                theFile.Delete()
                            End If
                        End If

                        url = urlSpotify
                    Else
                        url = urlSpotify
                    End If
                Else
                    url = urlSpotify
                End If
            Else
                '##############################################################
                ' BBC iPlayer App
                '##############################################################
                Dim category As String
                ' The category is the clicked item's text, except that "Recently Added" and
                ' non-menu senders give "". Three texts are mapped to their category names, and
                ' the rest are lowercased, e.g. "Comedy" becomes "comedy". An empty category falls
                ' back to urlBBCiPlayer.
                category = ""
                If TypeOf (sender) Is MenuItem Then
                    Dim itm As MenuItem = CType(sender, MenuItem)
                    If itm.Text <> "Recently Added" Then
                        category = itm.Text
                    End If
                    Select Case category
                        Case "Audio Described"
                            category = "audiodescribed"
                        Case "Northern Ireland"
                            category = "northern_ireland"
                        Case "Religion and Ethics"
                            category = "religion_and_ethics"
                    End Select
                End If
                If category = "" Then
                    url = urlBBCiPlayer
                Else
                    url = "http://203.0.113.10/content.aspx?channel=iplayer&category=" & category.ToLower
                End If
            End If
            ' Any address containing "hdtv" gets siteuser and sitepwd appended after setTVCLogin
            ' runs.
            If url.IndexOf("hdtv") > -1 Then
                setTVCLogin()
                url &= "&user=" & siteuser & "&pwd=" & sitepwd
            End If
        Catch ex As Exception
            ' Errors are reported only in debug mode. In that case url keeps the last value
            ' assigned, at least urlBBCiPlayer.
            If _options.debugmode Then showError(ex.ToString)
        End Try

        ' Add register key & default scale if tv feed
        If url.IndexOf("channel=") > -1 And _applicationName = "myPlayer" Then
            ' This runs after a dynamic match or a caught error too. It applies only to "channel="
            ' feeds in the myPlayer application, and the vga flag is added only for the hulu
            ' channel at scaleX = 2.
            url &= "&reg=" & _options.registrationKey
            If url.IndexOf("channel=hulu") > -1 And scaleX = 2 Then
                url &= "&vga=true"
            End If
        End If
        Return url

    End Function

    ''' <summary>
    ''' Shared click handler. LinkLabels, Buttons and TextBoxes carry their target in Tag. Picture
    ''' boxes, pending searches and menus are resolved below. The chosen _baseURL then gets
    ''' feed-specific parameters before loadPage(False).
    ''' </summary>
    Private Sub navigateLink(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim btn As LinkLabel
        Dim btn2 As Button
        Dim btn3 As TextBox
        Dim prHistory As MenuItem

        ' While a mandatory update is pending, all navigation is ignored.
        If _updateMandatory Then Return

        Try
            ' The panel is cleared before the target is known, so the early return in the account
            ' check below leaves it empty.
            clearPanel()

            If TypeOf (sender) Is LinkLabel Then

                btn = CType(sender, LinkLabel)
                _baseURL = btn.Tag.ToString

            ElseIf TypeOf (sender) Is Button Then

                btn2 = CType(sender, Button)
                _baseURL = btn2.Tag.ToString

            ElseIf TypeOf (sender) Is TextBox Then

                btn3 = CType(sender, TextBox)
                _baseURL = btn3.Tag.ToString

            Else

                Dim navFinished As Boolean = False

                ' Try picture box 
                If TypeOf (sender) Is PictureBox Then
                    ' A picture box of exactly 180 by 35 scaled units opens the Spotify feed, e.g.
                    ' 360 by 70 at scale 2. Any other picture box is used only through its Tag.
                    If CType(sender, PictureBox).Width = (180 * scaleX) And CType(sender, PictureBox).Height = (35 * scaleY) Then
                        _baseURL = urlSpotify
                        navFinished = True
                    ElseIf CType(sender, PictureBox).Tag IsNot Nothing Then
                        _baseURL = CType(sender, PictureBox).Tag.ToString
                        navFinished = True
                    Else
                        ' An untagged picture box drops the pending search, unless it is the
                        ' SearchButton, which carries on into the search branch below.
                        If CType(sender, PictureBox).Name <> "SearchButton" Then
                            _searchValue = ""
                        End If
                    End If
                End If

                If navFinished Then ' Do nothing

                ElseIf _searchValue <> "" Then
                    Dim searchSpotify As Boolean = False
                    ' Try menu item
                    If TypeOf (sender) Is MenuItem Then
                        prHistory = CType(sender, MenuItem)
                        ' A menu item whose parent's text contains "Music" sends the search to the
                        ' Spotify feed.
                        If prHistory.Parent IsNot Nothing AndAlso prHistory.Parent.ToString.IndexOf("Music") > -1 Then
                            searchSpotify = True
                        End If
                    End If

                    ' "The Premier League" lowercases to "the premier league". Removing "the"
                    ' leaves " premier league", and removing spaces gives "premierleague". "the"
                    ' is removed anywhere in the text, not only as a leading word.
                    If _searchValue.ToLower.Replace("the", "").Replace(" ", "") = "premierleague" Then
                        _baseURL = urlPremLeague
                    ElseIf _baseURL.StartsWith(urlSpotify) Or searchSpotify Then
                        ' The search text is escaped with Uri.EscapeDataString. The password goes
                        ' through encryptParam before being added to the query.
                        _baseURL = urlSpotify & "&search=" & Uri.EscapeDataString(_searchValue) & "&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                    ElseIf _baseURL.IndexOf("channel=iplayer&category=radio") > -1 Then
                        ' A search made while on the radio category page uses the "search_radio:"
                        ' form, so results stay within radio.
                        _baseURL = "http://203.0.113.10/content.aspx?channel=iplayer&category=search_radio:" & Uri.EscapeDataString(_searchValue)
                    Else
                        _baseURL = "http://203.0.113.10/content.aspx?channel=iplayer&category=search_" & Uri.EscapeDataString(_searchValue)
                    End If
                Else
                    ' With no search pending, the target comes from getNavigationURL.
                    _baseURL = getNavigationURL(sender)
                End If

            End If

            If _baseURL.IndexOf("channel=iplayer") > -1 Then
                ' Every iPlayer address gets the version and platform appended here on each
                ' navigation.
                _baseURL &= "&ver=" & _version & "&platform=WinMobile"
            ElseIf _baseURL.StartsWith(urlSpotify) And _baseURL.IndexOf("&") > -1 Then
                If _baseURL.IndexOf("&view=settings") > -1 Then
                    ' The settings view opens the Spotify settings dialog and then loads the
                    ' feed's start page instead.
                    showSpotifySettings(Nothing, Nothing)
                    _baseURL = urlSpotify
                Else
                    If _options.spotifyUser = "" Then
                        showInfo("Please enter your Spotify user name and password via the Spotify Settings menu to use the mySpot application." & vbNewLine & vbNewLine & "You can register a new account at http://www.spotify.com", "Spotify Login Required")
                        ' This returns without loadPage, so the cleared panel stays empty until
                        ' the next navigation.
                        Return
                    End If

                    ' Add show covers
                    If _options.showAlbumCovers And _baseURL.IndexOf("[img]") = -1 Then
                        ' Inserts "[img]" after the last "=" outside the &max part. For
                        ' "&search=abc&max=20", "&max=20" is cut off, the address becomes
                        ' "&search=[img]abc", and "&max=20" is put back. Everything from "&max="
                        ' to the end moves together.
                        Dim maxSpotifyResults As String = ""
                        If _baseURL.IndexOf("&max=") > -1 Then
                            maxSpotifyResults = _baseURL.Substring(_baseURL.IndexOf("&max="))
                            _baseURL = _baseURL.Replace(maxSpotifyResults, "")
                        End If
                        _baseURL = _baseURL.Substring(0, _baseURL.LastIndexOf("=") + 1) & "[img]" & _baseURL.Substring(_baseURL.LastIndexOf("=") + 1)
                        If maxSpotifyResults <> "" Then _baseURL &= maxSpotifyResults
                    End If
                End If
            End If

            loadPage(False)

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The last history entry is the page being left, so it is dropped. The entry before it becomes
    ''' the target and is taken off the list as well. An empty history falls back to a LinkLabel's
    ''' Tag, or else to urlBBCiPlayer.
    ''' </summary>
    Private Sub navigateBack(ByVal sender As Object, ByVal e As System.EventArgs)

        If _updateMandatory Then Return

        Try
            clearPanel()

            If _pageHistory.Count > 0 Then
                _pageHistory.RemoveAt(_pageHistory.Count - 1)
            End If

            If _pageHistory.Count > 0 Then
                ' The search text is cleared only when going back through history.
                _searchValue = ""
                _baseURL = _pageHistory(_pageHistory.Count - 1)
                _pageHistory.RemoveAt(_pageHistory.Count - 1)

            ElseIf TypeOf (sender) Is LinkLabel Then
                Dim btn As LinkLabel = CType(sender, LinkLabel)
                _baseURL = btn.Tag
            Else
                _baseURL = urlBBCiPlayer
            End If
            loadPage(False)

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the highlighted channel from the position of the "selectionFrameSmall" frame. The
    ''' channel link or button sits 2 by 8 scaled units inside it; e.g. a frame at (10,100) at scale
    ''' 2 means a control at (14,116). Without a frame the search uses (0,0) as the origin.
    ''' </summary>
    Private Sub addChannelToFavourites(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Get highlighted channel
            Dim highlightX As Integer = 0
            Dim highlightY As Integer = 0

            Dim c As Control
            For Each c In mypanel.Controls
                If TypeOf (c) Is PictureBox Then
                    Dim pic As PictureBox = c
                    If pic.Name = "selectionFrameSmall" Then
                        highlightX = pic.Location.X
                        highlightY = pic.Location.Y
                    End If
                End If
            Next

            Dim chan As addChannel = Nothing
            For Each c In mypanel.Controls
                If TypeOf (c) Is LinkLabel Then
                    Dim lk As LinkLabel = c
                    If lk.Location.X = highlightX + (2 * scaleX) And lk.Location.Y = highlightY + (8 * scaleY) Then
                        If lk.Tag IsNot Nothing Then
                            ' Add channel
                            If _additionalLiveTVChannels.Count = 0 Then
                                ' The channel list is loaded first when empty, so the duplicate
                                ' check below sees saved channels.
                                initChannels(False)
                            End If
                            chan = New addChannel(lk.Text, "feed", lk.Tag.ToString, lk.Text)
                        End If
                        ' The first control at the offset ends the search, even if it has no Tag,
                        ' in which case nothing is added.
                        Exit For
                    End If
                ElseIf TypeOf (c) Is Button Then
                    Dim bt As Button = c
                    If bt.Location.X = highlightX + (2 * scaleX) And bt.Location.Y = highlightY + (8 * scaleY) Then
                        If bt.Tag IsNot Nothing Then
                            ' Add channel
                            If _additionalLiveTVChannels.Count = 0 Then
                                initChannels(False)
                            End If
                            chan = New addChannel(bt.Text, "feed", bt.Tag.ToString, bt.Text)
                        End If
                        Exit For
                    End If
                End If
            Next
            If chan IsNot Nothing Then
                ' Ck existing channel
                Dim chanList As New ArrayList
                For i As Integer = 0 To _additionalLiveTVChannels.Count - 1
                    Dim a As addChannel = _additionalLiveTVChannels(i)
                    ' Duplicates are judged on "name|stream", so the same stream under another
                    ' name is still added.
                    chanList.Add(a.name & "|" & a.stream)
                Next
                If Not chanList.Contains(chan.name & "|" & chan.stream) Then
                    ' The channel goes into both the live list and the custom list, and is saved
                    ' at once.
                    _additionalLiveTVChannels.Add(chan)
                    _customLiveTVChannels.Add(chan)
                    saveCustomChannels(sender, e)

                    Dim dlg As New ConfirmDialog
                    dlg.Text = _applicationName
                    dlg.fontSize = fontSize
                    dlg.screenHeight = screenHeight
                    dlg.screenWidth = screenWidth
                    dlg.scaleX = scaleX
                    dlg.scaleY = scaleY

                    dlg.QueryTitle.Text = "TV Favourite Added"
                    dlg.QueryText.Text = chan.name & " has successfully been added to your TV Favourites"
                    dlg.YesButton.Text = "OK"
                    ' With the No button hidden, the OK button is moved 38 pixels right.
                    dlg.YesButton.Location = New Point(dlg.YesButton.Location.X + 38, dlg.YesButton.Location.Y)
                    dlg.NoButton.Visible = False

                    dlg.ShowDialog()
                End If
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

    Private Sub clickEpisodeFromInfoPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clear info panel: taken off the form, not disposed, as the link clicked sits on it and
        ' Mono's LinkLabel redraws itself once its Click handlers are done.
        If _infoPanel IsNot Nothing Then
            Controls.Remove(_infoPanel)
            _infoPanel = Nothing
            Application.DoEvents()
        End If
        ' Once the panel is removed, the click is handled like one on the main panel.
        clickEpisode(sender, e)
    End Sub

    Private Sub navigateFromInfoPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clear info panel: taken off the form, not disposed, as the link clicked sits on it and
        ' Mono's LinkLabel redraws itself once its Click handlers are done.
        If _infoPanel IsNot Nothing Then
            Controls.Remove(_infoPanel)
            _infoPanel = Nothing
            Application.DoEvents()
        End If
        navigateLink(sender, e)
    End Sub
#End Region

#Region "Render"
    Private Sub refreshRenderer()
        ' Rebuilds the drawing buffer as a square whose side is the larger screen dimension, so
        ' one buffer fits both orientations; e.g. 480 by 640 gives 640 by 640. The old Graphics is
        ' disposed before the bitmap it draws on.
        If klist IsNot Nothing Then
            Dim sizeInt As Integer = screenWidth
            If screenHeight > screenWidth Then sizeInt = screenHeight
            If bufferGraphics IsNot Nothing Then bufferGraphics.Dispose()
            If bufferBitmap IsNot Nothing Then bufferBitmap.Dispose()
            bufferBitmap = New Bitmap(sizeInt, sizeInt)
            bufferGraphics = Graphics.FromImage(bufferBitmap)
            klist.clearItems()
            klist.reDim(screenWidth, screenHeight)
            klist.clearScreen()
            Me.Invalidate()
            Application.DoEvents()
        End If
    End Sub

    Private Sub refreshPage()
        ' The order matters. The panel is cleared, the renderer is rebuilt only for touchFlo,
        ' panels are recreated once when a refresh is pending, and then the page reloads with
        ' True.
        clearPanel()
        If _options.touchFlo Then
            refreshRenderer()
        End If
        If _refreshPending Then
            initPanels()
            _refreshPending = False
        End If
        loadPage(True)
    End Sub

    ' Animated gif
    Private Sub loadingAnimation(ByVal msg As String)
        ' Disables the main panel and puts msg into every label on the loading panel. The panel is
        ' then placed over the selection frame while streaming, or centred otherwise, and the
        ' animation resource matching the scale and application is started there.
        Dim c As Control
        Dim width As Integer
        Dim height As Integer
        Dim img As Image
        Dim progHeight As Integer
        Dim FnManager As System.Resources.ResourceManager

        Try

            mypanel.Enabled = False

            For Each c In _loadingPanel.Controls
                If TypeOf (c) Is Label Then
                    CType(c, Label).Text = msg
                End If
            Next

            width = 0
            height = 0
            ' Only the exact text "Streaming ..." places the panel over the selection frame. For a
            ' non-Spotify feed at scale 2, that means a 174 by 98 panel with offsets of 42 and 4.
            If msg = "Streaming ..." And Not _baseURL.StartsWith("http://www.todaypda.com/") Then
                If _baseURL.StartsWith(urlSpotify) Then
                    _loadingPanel.Size = New System.Drawing.Size(50 * scaleX, 50 * scaleY)
                    width = 2 * scaleX
                Else
                    _loadingPanel.Size = New System.Drawing.Size(87 * scaleX, 49 * scaleY)
                    width = 21 * scaleX
                End If
                height = 2 * scaleY
                If _baseURL.StartsWith(urlHighlights) Or _baseURL.StartsWith(urlITV) Or _
                _baseURL.StartsWith(urlPremLeague) Or _baseURL.StartsWith(urlFourOnDemand) Or _
                _baseURL.StartsWith(urlFiveOnDemand) Or _baseURL.StartsWith(urlMSNVideo) Or _
                _baseURL.StartsWith(urlSBS) Or _baseURL.StartsWith(urlHulu) Or _
                _baseURL.StartsWith(urlSpotify) Or (_baseURL.StartsWith(urlLiveHDTV) And _baseURL.IndexOf(urlLiveTV) = -1) Then
                    ' The listed feeds push the panel down 6 scaled units. All other feeds leave
                    ' progHeight at 0.
                    progHeight = 6
                End If
                ' For example, a frame at (0,200) with scale 2, _slidingY 50 and progHeight 6
                ' gives (2, 200 + 2 − 50 + 12) = (2, 164).
                _loadingPanel.Location = New System.Drawing.Point(_selectionFrame.Location.X + (1 * scaleX), _selectionFrame.Location.Y + (1 * scaleY) - _slidingY + (progHeight * scaleY))
            ElseIf scaleY = 2 Then
                If _applicationName = "mySpot" Then
                    _loadingPanel.Size = New System.Drawing.Size(92, 92)
                    _loadingPanel.Location = New System.Drawing.Point((screenWidth / 2) - getScaledWidth(24), (screenHeight / 2) - (50 * scaleY))
                Else
                    _loadingPanel.Size = New System.Drawing.Size(90, 90)
                    _loadingPanel.Location = New System.Drawing.Point((screenWidth / 2) - getScaledWidth(24), (screenHeight / 2) - (51 * scaleY))
                End If
            Else
                _loadingPanel.Size = New System.Drawing.Size(46, 46)
                _loadingPanel.Location = New System.Drawing.Point((screenWidth / 2) - getScaledWidth(26), (screenHeight / 2) - (51 * scaleY))
            End If
            _loadingPanel.Visible = True
            _loadingPanel.BringToFront()
            _loadingPanel.Invalidate()

            If scaleY = 2 Then
                ' Images are read from the "<form name>.Images" resources of the assembly named by
                ' _assemblyName. The size given to startAnimation matches the panel size set
                ' above.
                FnManager = New Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))
                'Get the image using the resource manager
                If _applicationName = "mySpot" Then
                    img = copyResourceImage(FnManager, "play_anim")
                    _gifanimator.startAnimation(_loadingPanel, msg, img, 92, 100, 200, width, height)
                Else
                    img = copyResourceImage(FnManager, "animation_blur")
                    _gifanimator.startAnimation(_loadingPanel, msg, img, 90, 100, 200, width, height)
                End If
            Else
                FnManager = New Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))
                'Get the image using the resource manager
                If _applicationName = "mySpot" Then
                    img = copyResourceImage(FnManager, "play_anim_small")
                Else
                    img = copyResourceImage(FnManager, "animation_small_blur")
                End If
                _gifanimator.startAnimation(_loadingPanel, msg, img, 46, 100, 200, width, height)
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    Private Function copyResourceImage(ByVal FnManager As System.Resources.ResourceManager, ByVal name As String) As Image
        ' Returns a new Bitmap copy and disposes the image the resource manager returned, so the
        ' caller owns only the copy.
        Dim res As Image = CType(FnManager.GetObject(name), Image)
        Try
            Return New Bitmap(res)
        Finally
            If res IsNot Nothing Then res.Dispose()
        End Try
    End Function

    Private Sub hideFocus(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' Clears any text selection, then moves focus to TextBox1 so no visible box keeps the
            ' caret.
            If TypeOf (sender) Is TextBox Then
                Dim txtBx As TextBox = CType(sender, TextBox)
                txtBx.SelectionStart = 0
                txtBx.SelectionLength = 0
            End If
            Me.TextBox1.Focus()
        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

    Private Sub panelBgd()

        ' Draws a strip 32 scaled units high, docked at the top, that darkens downward from grey
        ' 60. Each row subtracts y/0.6, clamped to 0..255; e.g. row 12 gives 60 − 20 = 40, and
        ' rows from 36 down are 0. Every pixel is set one at a time.
        Dim startColor As Color = Color.FromArgb(60, 60, 60)
        Dim endColor As Color = Color.FromArgb(4, 4, 4)

        Try
            Dim PBx As New PictureBox
            PBx.Name = "panelBgd"
            PBx.Width = mypanel.Width
            PBx.Height = 32 * scaleY

            Dim bm As New Bitmap(PBx.Width, PBx.Height)

            Dim r, g, b As Integer
            Dim dr, dg, db As Double
            dr = -0.6
            dg = -0.6
            db = -0.6
            For x As Integer = 0 To PBx.Width - 1
                For y As Integer = 0 To PBx.Height - 1
                    r = CInt(Math.Max(Math.Min((startColor.R + Round(y / dr)), 255), 0))
                    g = CInt(Math.Max(Math.Min((startColor.G + Round(y / dg)), 255), 0))
                    b = CInt(Math.Max(Math.Min((startColor.B + Round(y / db)), 255), 0))
                    bm.SetPixel(x, y, Color.FromArgb(r, g, b))
                Next y
            Next x

            PBx.Image = bm
            PBx.Dock = DockStyle.Top
            mypanel.Controls.Add(PBx)

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    Private Function displayProgrammeThumbnail(ByVal html As String, ByVal episodelist As ArrayList, ByVal imagelist As ArrayList, ByVal imagecount As Integer, _
                                     ByVal xoffset As Integer, ByVal yoffset As Integer, ByVal nostream As Boolean) As PictureBox

        ' Sizes the thumbnail by feed and takes the cached image whose URL matches
        ' imagelist(imagecount). The episode link is stored in Tag, with "[nostream]" appended
        ' when asked, and the box is centred within an 86 by 48 cell.
        Dim pbx As New PictureBox
        Dim imgURL As String = ""
        Try
            ' Display Thumbnail
            ' Retrieve thumbnail from array 
            If _baseURL.IndexOf("channel=hdtv") > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1 Then
                pbx.Size = New System.Drawing.Size(66 * scaleX, 37 * scaleY)
            ElseIf _baseURL.StartsWith(urlSpotify) Then
                pbx.Size = New System.Drawing.Size(48 * scaleX, 48 * scaleY)
            Else
                pbx.Size = New System.Drawing.Size(86 * scaleX, 48 * scaleY)
            End If
            If Not _options.touchFlo Then
                pbx.SizeMode = PictureBoxSizeMode.StretchImage
            End If
            If imagecount < imagelist.Count Then
                If imageURLs.IndexOf(imagelist(imagecount).ToString) > -1 Then
                    pbx.Image = imageCache(imageURLs.IndexOf(imagelist(imagecount).ToString))
                    imgURL = episodelist(imagecount)
                    If nostream Then
                        pbx.Tag = imgURL & "[nostream]"
                    Else
                        pbx.Tag = imgURL
                    End If
                End If
            Else
                ' An index past the image list gives a grey box with no Tag, so it gets no click
                ' handler.
                pbx.BackColor = Color.Gray
            End If

            If _baseURL.StartsWith(urlSpotify) Then
                pbx.Location = New Point(xoffset, yoffset + ((48 * scaleY) - pbx.Height) / 2)
            Else
                ' Centring example at scale 2: a 132 by 74 box in a 172 by 96 cell is shifted by
                ' 20 and 11.
                pbx.Location = New Point(xoffset + ((86 * scaleX) - pbx.Width) / 2, yoffset + ((48 * scaleY) - pbx.Height) / 2)
            End If

            ' Add click link to thumbnail
            If pbx.Tag <> "" Then
                ' Only boxes with a non-empty Tag respond to clicks. A box with no Tag counts as
                ' "" here.
                AddHandler pbx.Click, AddressOf Me.clickEpisode
            End If

            mypanel.Controls.Add(pbx)
            ' Each thumbnail is also kept in _programmeThumbs, as well as being added to the
            ' panel.
            _programmeThumbs.Add(pbx)
        Catch ex As Exception
            showError(ex.ToString)
        End Try
        Return pbx
    End Function

    Private Function getDurationInMinutes(ByVal episodetag As String) As Integer
        Dim result As Integer = 0
        Try
            Dim tagHTML As String = ""
            Dim tagCRID As String = ""
            ' Only for pages whose base URL starts with the address tested here and whose tag has
            ' "crid=". The id runs up to the next "&", and the search is in _currentHTML.
            If _baseURL.StartsWith("http://www.itv.com/") AndAlso episodetag.ToString.IndexOf("crid=") > -1 Then
                tagCRID = episodetag.ToString.Substring(episodetag.ToString.IndexOf("crid=") + 5)
                tagCRID = tagCRID.Substring(0, tagCRID.IndexOf("&"))
                tagHTML = _currentHTML
            End If
            If tagHTML.IndexOf("<VideoID>" & tagCRID & "</VideoID>") > -1 Then
                ' Get time to start from html
                tagHTML = tagHTML.Substring(tagHTML.IndexOf("<VideoID>" & tagCRID & "</VideoID>"))
                If tagHTML.IndexOf("<DurationInSeconds>") > -1 Then
                    tagHTML = tagHTML.Substring(tagHTML.IndexOf("<DurationInSeconds>") + 19)
                    Dim mins As String = tagHTML.Substring(0, tagHTML.IndexOf("</"))
                    ' Seconds are divided by 60 and rounded by CInt, e.g. 1770 gives 29.5, which
                    ' becomes 30. No match returns 0.
                    result = CInt(Integer.Parse(mins) / 60)
                End If
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
        Return result
    End Function

#End Region

End Class
