#Region " Imports "

Imports System.Threading
Imports System.IO
Imports System.Resources

#End Region

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "Key Events"

    ''' <summary>
    ''' Moves the key selection through the thumbnail column, the two-column category grid and the
    ''' more-links row, or activates the selected item on Enter; in the download library only Enter
    ''' on the view button is handled.
    ''' </summary>
    Private Sub myPlayerPPC_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Try

            ' Keys.ProcessKey is sent while an input method is handling the key, so it is dropped
            ' before any navigation.
            If e.KeyCode = Keys.ProcessKey Then Exit Sub

                ' Navigation runs only when nothing covers the list: the options panel is empty,
                ' no info, account or stream panel exists, no dialog or loading panel shows and no
                ' menu action is running.
                If _optionsPanel.Controls.Count = 0 And _
                    _infoPanel Is Nothing And _
                    _accountPanel Is Nothing And _
                    _streamPanel Is Nothing And _
                    _dialogVisible = False And _
                    _loadingPanel.Visible = False And _
                    _processingMenu = False And _
                    _nonNavigationMenuProcessing = False Then
                    ' Set only when Enter opens a thumbnail's episode, so the loading panel is
                    ' raised after the key is handled.
                    Dim bEpisodeLoading As Boolean = False
                    Select Case e.KeyCode
                    Case Keys.Enter
                        ' Enter inside a focused search box starts the search instead of
                        ' activating the selection.
                        If _searchBox IsNot Nothing AndAlso _searchBox.Focused Then
                            doSearch(sender, e)
                            Exit Sub
                        End If
                        ' Enter checks a more-links entry first, then a thumbnail, then a
                        ' category, by where the indexes fall.
                        If _moreIndex > -1 And _moreIndex < _moreLinks.Count Then
                            navigateBack(_moreLinks(_moreIndex), Nothing)
                        ElseIf _selectionIndex >= 0 And _selectionIndex < _programmeThumbs.Count Then
                            ' A thumbnail whose tag is empty does nothing on Enter.
                            If CType(_programmeThumbs(_selectionIndex), PictureBox).Tag <> "" Then
                                bEpisodeLoading = True
                                processEpisode(CType(_programmeThumbs(_selectionIndex), PictureBox).Tag)
                            End If
                        ElseIf _selectionIndex - _programmeThumbs.Count >= 0 And _selectionIndex - _programmeThumbs.Count < _programmeCategories.Count Then
                            ' On country stream pages the category label's Tag is played directly
                            ' as an episode; elsewhere the category control is followed as a link.
                            If _baseURL.StartsWith("http://www.fenrovo.com/en/stream/television_country_") Then
                                processEpisode(CType(_programmeCategories(_selectionIndex - _programmeThumbs.Count), Label).Tag)
                            Else
                                navigateLink(_programmeCategories(_selectionIndex - _programmeThumbs.Count), Nothing)
                            End If
                        End If
                    Case Keys.Up
                        ' Up from the first category row (index 0 or 1) on a page without
                        ' thumbnails moves into the more-links row, except on the service pages
                        ' listed here.
                        If _programmeThumbs.Count = 0 And _selectionIndex < 2 And _moreIndex = -1 And _
                            _baseURL <> urlHighlights And _baseURL <> urlPremLeague And _baseURL <> urlFourOnDemand And _baseURL <> urlFiveOnDemand And _
                            _baseURL <> urlMSNVideo And _baseURL <> urlSBS And _baseURL <> urlHulu And _baseURL <> urlSpotify And _baseURL <> urlLiveHDTV Then
                            _moreIndex = 0
                        Else
                            ' A more-links selection past the first entry is cleared; a _moreIndex
                            ' of 0 is kept.
                            If _programmeThumbs.Count + _programmeCategories.Count > 0 And _moreIndex > 0 Then _moreIndex = -1
                            ' Categories sit two per row and thumbnails one per row: with 3
                            ' thumbnails, index 6 moves to 4, but index 3, the first category,
                            ' moves to 2, the last thumbnail.
                            If _selectionIndex > _programmeThumbs.Count Then
                                _selectionIndex -= 2
                            Else
                                _selectionIndex -= 1
                            End If
                            If _selectionIndex < 0 Then _selectionIndex = 0
                        End If
                    Case Keys.Down
                        ' When the page has items, Down first leaves the more-links row without
                        ' moving the selection.
                        If _programmeThumbs.Count + _programmeCategories.Count > 0 And _moreIndex > -1 Then
                            _moreIndex = -1
                        Else
                            ' With 3 thumbnails and 4 categories, index 2 steps to 3 and index 5
                            ' steps to 7, which the clamp below lowers to 6.
                            If _selectionIndex >= _programmeThumbs.Count Then
                                _selectionIndex += 2
                            Else
                                _selectionIndex += 1
                            End If
                        End If
                        ' Clamps to the last item; on a page with no thumbnails or categories this
                        ' sets the index to -1.
                        If _selectionIndex >= _programmeThumbs.Count + _programmeCategories.Count Then _selectionIndex = _programmeThumbs.Count + _programmeCategories.Count - 1
                    Case Keys.Left
                        ' Left moves back one category within the grid; in the thumbnail column it
                        ' only clears the more-links selection.
                        If _selectionIndex >= _programmeThumbs.Count Then
                            _selectionIndex -= 1
                            If _selectionIndex < 0 Then _selectionIndex = 0
                        Else
                            _moreIndex = -1
                        End If
                    Case Keys.Right
                        If _selectionIndex >= _programmeThumbs.Count Then
                            _selectionIndex += 1
                            If _selectionIndex >= _programmeThumbs.Count + _programmeCategories.Count Then _selectionIndex = _programmeThumbs.Count + _programmeCategories.Count - 1
                        Else
                            ' Right from a thumbnail jumps into the more-links row: to entry 1,
                            ' with the selection at _sectionSplit, when the thumbnail is at or
                            ' past the split, otherwise to entry 0 with the selection reset to 0.
                            If _selectionIndex >= _sectionSplit And _sectionSplit <> -1 Then
                                _selectionIndex = _sectionSplit
                                _moreIndex = 1
                            Else
                                _selectionIndex = 0
                                _moreIndex = 0
                            End If
                        End If
                    End Select

                    ' The selection frame is redrawn after every key but Enter, except while the
                    ' search box has focus and is shown over the list; MouseMove parks it at Y 0
                    ' during drags.
                    If (e.KeyCode <> Keys.Enter) Then
                        If _searchBox Is Nothing Then
                            showSelection(False, False)
                        Else
                            If Not _searchBox.Focused Or _searchBox.Location.Y = 0 Then showSelection(False, False)
                        End If
                    End If

                    ' DoEvents lets waiting messages run before the loading panel is raised and
                    ' repainted over the list.
                    If bEpisodeLoading Then
                        Application.DoEvents()
                        _loadingPanel.BringToFront()
                        _loadingPanel.Invalidate()
                    End If
                ElseIf _optionsPanel.Controls.Count > 0 Then
                    'Process the View button on the downloads panel
                    If e.KeyCode = Keys.Enter AndAlso _optionsPanel.Name = "DownloadLibrary" Then
                        ' The search stops at the first control named view_button, and the button
                        ' is pressed only if it is visible.
                        For Each c As Control In _optionsPanel.Controls
                            If TypeOf (c) Is Button Then
                                Dim myButton As Button = CType(c, Button)
                                If myButton.Name = "view_button" Then
                                    If myButton.Visible Then
                                        Call viewEpisodeFromDevice(myButton, e)
                                    End If
                                    Exit For
                                End If
                            End If
                        Next c
                    End If
                End If
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            ' Runs even after an exception, so a failed key cannot leave later keys blocked.
            _nonNavigationMenuProcessing = False
        End Try
    End Sub

#End Region

#Region "Custom Paint Events"

    ''' <summary>
    ''' Background painting is skipped so the form is not erased before each buffered paint, which
    ''' would show as flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        'Do Nothing
    End Sub

    Private Sub myPlayerPPC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If contentLoaded AndAlso Not _loadingPanel.Visible Then
            If bufferGraphics Is Nothing Then bufferGraphics = Graphics.FromImage(bufferBitmap)

            ' The list is drawn off screen first and then copied to the form in one step.
            klist.Render(bufferGraphics)
            e.Graphics.DrawImage(bufferBitmap, 0, 0)

            ' Saved for MouseUp, which maps touch points through this offset.
            _slidingY = klist.slidingY
        End If

        ' When the form name contains "PPC", the screen size is read again from the primary screen
        ' on every paint.
        If Me.Name.IndexOf("PPC") > -1 Then
            screenWidth = Screen.PrimaryScreen.Bounds.Width
            screenHeight = Screen.PrimaryScreen.Bounds.Height
        End If
    End Sub

#End Region

#Region "Custom Touch and Mouse Events"

    Private Sub myPlayerPPC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If klist IsNot Nothing Then
            ' The offset is recorded before klist handles the press; the form redraws only when
            ' klist reports a change and the timer is enabled.
            _startY = klist.slidingY
            If klist.MouseDown(e) And Timer1.Enabled Then Me.Refresh()
        End If
    End Sub

    Private Sub myPlayerPPC_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If klist IsNot Nothing Then
            ' Once a touch drag starts, the search box is parked at the top-left at 1x1 so it no
            ' longer sits over the scrolled list; the key handler treats Y 0 as parked.
            If _options.touchFlo And klist.drag AndAlso _searchBox IsNot Nothing Then
                If _searchBox.Location.Y <> 0 Then _searchBox.Location = New Point(0, 0) : _searchBox.Size = New Size(1, 1)
            End If

            klist.MouseMove(e)
            If Timer1.Enabled Then Me.Refresh()
        End If
    End Sub

    Private Sub myPlayerPPC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' While mypanel is disabled, touches are ignored entirely.
        If mypanel.Enabled = False Then Exit Sub

        ' With the info panel open, any tap just closes it.
        If _infoPanel IsNot Nothing Then
            closeInfo(sender, e)
        Else
            klist.MouseUp(e)

            ' Tap targets are taken from the bounds of mypanel's controls while mypanel itself is
            ' hidden.
            If mypanel.Visible = False Then
                ' Counts as a tap only if the list moves slower than 2 and scrolled less than 10
                ' pixels since the finger went down; flings and drags select nothing.
                If klist.veloc < 2 And Math.Abs(klist.slidingY - _startY) < 10 Then
                    'Check if mouse has clicked a channel picture or live icon
                    For Each c As Control In mypanel.Controls
                        ' Bounds are shifted into screen space by the scroll offset: a control at
                        ' Y 500 with the list scrolled by 420 is hit from Y 80.
                        Dim x, y, x2, y2 As Integer

                        x = c.Location.X
                        y = c.Location.Y - _slidingY
                        x2 = c.Location.X + c.Width
                        y2 = c.Location.Y + c.Height - _slidingY

                        ' More and Back labels get a larger hit area: 40 pixels further left, 6
                        ' higher, 10 further right and 6 scaled pixels lower.
                        If c.Text = "More ..." Or c.Text = "< Back" Then
                            x -= 40
                            y -= 6
                            x2 += 10
                            y2 += (6 * scaleY)
                        Else
                            If c.Name = "refresh_connection" Then
                                navigateLink(c, e)
                                Exit For
                            ElseIf TypeOf (c) Is PictureBox Then
                                ' Square icons between 11 and 48 scaled pixels with a non-picture
                                ' tag also get a larger area: 10 left, 20 up, 28 scaled pixels
                                ' right and 20 down.
                                If CType(c, PictureBox).Tag IsNot Nothing AndAlso Not TypeOf (CType(c, PictureBox).Tag) Is PictureBox Then
                                    If c.Height = c.Width And c.Height > 11 * scaleY And c.Height < 48 * scaleY Then
                                        x -= 10
                                        y -= 20
                                        x2 += (28 * scaleX)
                                        y2 += 20
                                    End If
                                End If
                            End If
                        End If

                        ' The first control whose area contains the tap handles it, and most
                        ' branches leave the loop, so later overlapping controls are not checked.
                        If e.X >= x And e.Y >= y And e.X <= x2 And e.Y <= y2 Then
                            If TypeOf (c) Is PictureBox Then
                                ' Pictures exactly 180 by 35 scaled pixels are treated as
                                ' programme logos.
                                If c.Width = (180 * scaleX) And c.Height = (35 * scaleY) Then
                                    'User touched programme logo thumbnail
                                    navigateLink(c, e)
                                    Exit For
                                ElseIf c.Name.StartsWith("navicon_") Then
                                    'User touched navigation icon
                                    navigateLink(c, e)
                                    Exit For
                                ElseIf c.Name = "SearchButton" Then
                                    ' The search button is highlighted and painted through
                                    ' DoEvents before the search begins.
                                    _highlight = c
                                    updateHighlight()
                                    Me.Invalidate()
                                    Application.DoEvents()
                                    doSearch(c, e)
                                    Exit For
                                ElseIf c.Name = "download_icon" Then
                                    ' The download icon opens the library only when the options
                                    ' panel is empty, then falls through to the tag handling
                                    ' below.
                                    If _optionsPanel.Controls.Count = 0 Then showDownloadLibrary(sender, e)
                                End If
                                If CType(c, PictureBox).Tag IsNot Nothing Then
                                    ' A picture tagged with another picture is an episode part.
                                    If TypeOf (CType(c, PictureBox).Tag) Is PictureBox Then
                                        clickEpisodePart(c, e)
                                    Else
                                        Dim myString As String = CType(c, PictureBox).Tag.ToString

                                        If myString <> "" Then
                                            'User touched thumbnail image
                                            If c.Height = c.Width And c.Height > 11 * scaleY And c.Height < 48 * scaleY Then
                                                ' Square icons open info, except on pages under
                                                ' urlSpotify whose content shows the play-lists
                                                ' heading, where the tag is switched from the
                                                ' all-playlists form to the single-playlist form and
                                                ' opened as an episode.
                                                If _baseURL.StartsWith(urlSpotify) And _currentHTML.IndexOf("offsetlogo"">Play lists<") > -1 Then
                                                    c.Tag = c.Tag.ToString.Replace("playlist_all_", "playlist_")
                                                    clickEpisode(c, e)
                                                Else
                                                    clickInfo(c, e)
                                                End If
                                            ElseIf c.Height > (16) Then
                                                'Is there a link to play now?
                                                If myString.StartsWith("http://www.fenrovo.com/") Then
                                                    ' Taller pictures whose tag is on the site's own
                                                    ' host are played directly; other tags are opened as
                                                    ' episodes.
                                                    processEpisode(myString)
                                                Else
                                                    clickEpisode(c, e)
                                                End If
                                            End If
                                        End If
                                    End If
                                    Exit For
                                End If
                            ElseIf TypeOf (c) Is LinkLabel Then
                                If c.Name = "add_favourite" Then
                                    addChannelToFavourites(c, e)
                                Else
                                    If CType(c, LinkLabel).Tag IsNot Nothing Then
                                        _highlight = c
                                        updateHighlight()
                                        Me.Invalidate()
                                        Application.DoEvents()
                                        ' The link is highlighted and painted before the action: a
                                        ' tag equal to urlBBCiPlayer goes back, country stream
                                        ' pages play the tag, and everything else is followed.
                                        If c.Tag.ToString = urlBBCiPlayer Then
                                            navigateBack(c, e)
                                        ElseIf _baseURL.StartsWith("http://www.fenrovo.com/en/stream/television_country_") Then
                                            ' The small frame is moved 2 scaled pixels left of and
                                            ' 8 above the label to mark it while it plays.
                                            _selectionFrameSmall.Location = New Point(c.Location.X - (2 * scaleX), c.Location.Y - (8 * scaleY))
                                            processEpisode(c.Tag.ToString)
                                        Else
                                            navigateLink(c, e)
                                        End If
                                    End If
                                End If
                                Exit For
                            ElseIf TypeOf (c) Is Button Then
                                ' Only buttons named with the category_ prefix are handled; other
                                ' buttons fall through to the next control.
                                If c.Name.StartsWith("category_") Then
                                    If CType(c, Button).Tag IsNot Nothing Then
                                        _highlight = c
                                        updateHighlight()
                                        Me.Invalidate()
                                        Application.DoEvents()
                                        If c.Tag.ToString = urlBBCiPlayer Then
                                            navigateBack(c, e)
                                        ElseIf _baseURL.StartsWith("http://www.fenrovo.com/en/stream/television_country_") Then
                                            _selectionFrameSmall.Location = New Point(c.Location.X - (2 * scaleX), c.Location.Y - (8 * scaleY))
                                            processEpisode(c.Tag.ToString)
                                        Else
                                            navigateLink(c, e)
                                        End If
                                    End If
                                    Exit For
                                End If
                            ElseIf TypeOf (c) Is TextBox Then
                                Dim myTextBox As TextBox = CType(c, TextBox)

                                ' A text box whose tag starts with the advert prefix opens the
                                ' upgrade screen instead of taking input.
                                If myTextBox.Tag IsNot Nothing AndAlso TypeOf (myTextBox.Tag) Is String AndAlso myTextBox.Tag.ToString.StartsWith("[advert]-") Then
                                    showUpgrade(sender, e)
                                    Exit For
                                ElseIf myTextBox.Name = "text_search" Then
                                    'User touched search text box
                                    scrollToElement(myTextBox, 0)
                                    Application.DoEvents()
                                    ' The real search box is placed over the list's text_search
                                    ' control at its on-screen position, remembers that control in
                                    ' Tag, and selects all its text so typing replaces it.
                                    _searchBox.Location = New Point(myTextBox.Location.X, myTextBox.Location.Y - _slidingY)
                                    _searchBox.Size = New Size(getScaledWidth(106), 16 * scaleY)
                                    _searchBox.Tag = myTextBox
                                    _searchBox.Visible = True
                                    _searchBox.BringToFront()
                                    _searchBox.Focus()
                                    _searchBox.SelectionStart = 0
                                    _searchBox.SelectionLength = _searchBox.Text.Length
                                End If
                                Exit For
                            End If
                        End If
                    Next c
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Workers are only signalled through their terminate flags; nothing here waits for them to
    ''' stop.
    ''' </summary>
    Private Sub myPlayerPPC_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If lThread IsNot Nothing Then lThread.terminate = True
            If eThread IsNot Nothing Then eThread.terminate = True
            If aThread IsNot Nothing Then aThread.terminate = True
            If bThread IsNot Nothing Then bThread.terminate = True

            ' Unless debug mode is on, leftover .mps files in the download folder are deleted;
            ' each failure is ignored so one locked file does not stop the rest.
            If Directory.Exists(_options.downloadPath) And _options.downloadPath <> "" And Not _options.debugmode Then
                'Cleanup any temporary download files here (don't resume completed streams from last time app started)
                Dim dInfo As New DirectoryInfo(_options.downloadPath)
                Dim fiList() As FileInfo = dInfo.GetFiles("*.mps")

                For Each fileFound As FileInfo In fiList
                    Try
                        fileFound.Delete()
                    Catch ex As Exception

                    End Try
                Next fileFound
            End If

            ' Runs after the file cleanup; any exception in closing is swallowed so the form still
            ' closes.
            closeConnection()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the splash screen, runs the synchronous set-up steps, then hands the remaining
    ''' start-up to a background thread.
    ''' </summary>
    Private Sub myPlayerPPC_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Runs first because the splash layout below uses the scale and screen size it sets.
            initResolution()

            ' Images are read from the resource named after the form plus ".Images" in the
            ' assembly _assemblyName.
            Dim rm As New ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

            'Prepare the splash screen
            _splashScreen = New PictureBox
            _splashScreen.Dock = DockStyle.Fill
            _splashScreen.BackColor = Color.Black
            ' A full-screen black picture covers the form until start-up replaces it.
            _splashScreen.Image = New Bitmap(CType(rm.GetObject("blank"), Image))
            Me.Controls.Add(_splashScreen)
            _splashScreen.BringToFront()

            _splashLogo = New PictureBox
            _splashVersion = New Label
            _splashVersion.BackColor = Color.Black
            _splashVersion.ForeColor = Color.Silver
            _splashVersion.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            _splashVersion.Text = _version

            ' When scaleX is 2 the large 280x68 logo is used, otherwise the 140x34 "_small" one;
            ' both are placed relative to the screen centre, with the logo 106 scaled pixels above
            ' it and the version 72 above it.
            If scaleX = 2 Then
                _splashLogo.Size = New Size(280, 68)
                _splashLogo.Location = New Point((screenWidth / 2) - (getScaledWidth(70)), (screenHeight / 2) - (106 * scaleY))
                _splashLogo.Image = New Bitmap(CType(rm.GetObject("splash_" & _applicationName.ToLower), Image))
                _splashVersion.Location = New Point((screenWidth / 2) - (getScaledWidth(15)), (screenHeight / 2) - (72 * scaleY))
                _splashVersion.Size = New Size(getScaledWidth(58), 16 * scaleY)
            Else
                _splashLogo.Size = New Size(140, 34)
                _splashLogo.Location = New Point((screenWidth / 2) - (getScaledWidth(72)), (screenHeight / 2) - (106 * scaleY))
                _splashLogo.Image = New Bitmap(CType(rm.GetObject("splash_" & _applicationName.ToLower & "_small"), Image))
                _splashVersion.Location = New Point((screenWidth / 2) - (getScaledWidth(18)), (screenHeight / 2) - (72 * scaleY))
                _splashVersion.Size = New Size(getScaledWidth(58), 16 * scaleY)
            End If

            Me.Controls.Add(_splashLogo)
            _splashLogo.BringToFront()
            Me.Controls.Add(_splashVersion)
            _splashVersion.BringToFront()

            ' Set-up runs in this order on the UI thread before the worker starts, so the options
            ' it loads are in place when _options is handed over below.
            initRenderer()
            initApp()
            loadOptions(False)
            initURL()
            loadStreamSettings()

            Dim iThread As New InitThread
            Dim iStart As New ThreadStart(AddressOf iThread.execThread)
            Dim mythread As New Thread(iStart)

            ' The form and options are given to InitThread before the thread starts, so execThread
            ' always finds them set.
            iThread.initThread(Me, _options)

            ' Load returns at once while the worker carries on, leaving the splash screen in view.
            mythread.Start()
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Delegate types whose parameter lists match the form's callbacks, such as loadPage, showMenu,
    ''' initPanels and showError.
    ''' </summary>
    Private Delegate Function downloadHighStreamDelegate(ByVal channel As String) As Boolean

    Private Delegate Sub episodeThreadExitedEventDelegate(ByVal mythread As EpisodeThread)

    Private Delegate Sub downloadThreadExitedEventDelegate(ByVal mythread As DownloadThread)

    Private Delegate Sub errorMessageEventDelegate(ByVal msg As String)

    Private Delegate Sub infoMessageEventDelegate(ByVal msg As String, ByVal title As String)

    Private Delegate Sub showMenuDelegate()

    Private Delegate Sub loadPageDelegate(ByVal refresh As Boolean)

    Private Delegate Sub loadCompleteEventDelegate(ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)

    Private Delegate Sub initPanelsDelegate()

    Private Delegate Sub showErrorDelegate(ByVal myerror As String)

    Private Delegate Sub updateDownloadEventDelegate(ByVal episode As String, ByVal bytescomplete As Long, ByVal totalbytes As Long)

    Private Delegate Sub downloadLocationUnavailableDelegate(ByVal sender As Object, ByVal e As EventArgs)

    Private Delegate Sub processStreamEventDelegate(ByVal streamlink As String)

    Private Delegate Sub processInfoEventDelegate(ByVal title As String, ByVal synopsis As String, ByVal duration As String, ByVal availability As String, ByVal description As String, _
                                                  ByVal episode As String, ByVal episodesize As String)

End Class


''' <summary>
''' Carries the form and its options into the background start-up thread.
''' </summary>
Friend Class InitThread
    Dim _parent As myPlayerPPC
    Dim _options As optionSettings = Nothing
    Sub New()

    End Sub
    ''' <summary>
    ''' Must be called before execThread runs, since execThread reads both fields without checks.
    ''' </summary>
    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal options As optionSettings)
        _parent = parent
        _options = options
    End Sub
    ''' <summary>
    ''' Runs the rest of start-up in order: notifications, panels, execution log, restrictions, the
    ''' first page load and then the menu.
    ''' </summary>
    Friend Sub execThread()
        _parent.loadReadNotifications()

        _parent.initPanels()
        _parent.logExecution()
        _parent.applyRestrictions()
        _parent.loadPage(False)
        _parent.showMenu()

        ' Unfinished downloads are resumed only when the option asks for it, after the menu is
        ' shown.
        If _options.resumeDownloadOnStart Then _parent.resumeDownloadsOnStart()
    End Sub
End Class
