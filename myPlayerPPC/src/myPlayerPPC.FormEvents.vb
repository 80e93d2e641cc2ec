' Turns taps on the form into actions, loads the app on start-up, tidies up on close, and fetches
' item details on a worker thread. The mouse-up handler hit-tests each control in mypanel against
' the tap point, shifted by the scroll offset, and passes the first match to navigation, search,
' episode, info or channel handlers. Load shows a splash screen, runs set-up steps in a fixed
' order, then starts an InitThread that loads the panels and first page. Closing flags the worker
' threads to stop, deletes .mps files in the download folder and closes the connection. InfoThread
' is given a base URL, page text and item tag, then reports what it finds through its ProcessInfo
' or ErrorMessage events.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Resources
Imports System.Threading

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    '##### Start - Progress Bar Code Multi-Threaded - Start #####
    '##### Start - Progress Bar Code Multi-Threaded - End #####

    'Add option settings

    ' Custom Search Form

    ' Store URL for Navigation (Off-Line Guide)...

    ' Options / Doanload Panel...

    ' Selected Object Frame...

    Private Sub myPlayerPPC_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        ' Finds the control under a tap by geometry. Each control's bounds are compared with the
        ' tap point, and the first match decides the action. Most matches end the loop with Exit
        ' For, so control order in mypanel.Controls decides which control wins where hit boxes
        ' overlap.
        Dim x2, y2 As Integer
        Dim ctrl As Control
        Dim x1, y1 As Integer
        Dim tagText As String
        Dim frameX, frameY As Integer
        Dim searchField As TextBox
        ' Taps do nothing while mypanel is disabled. An open info panel takes the tap only to
        ' close itself, and no hit-testing follows.
        If mypanel.Enabled Then
            If _infoPanel IsNot Nothing Then
                closeInfo(sender, e)
            Else
                ' klist gets the tap first so its veloc and slidingY reflect the finished gesture
                ' before the click test reads them.
                klist.MouseUp(e)
                If Not mypanel.Visible Then
                    ' A tap counts as a click only when the list has almost stopped (veloc under
                    ' 2) and has moved fewer than 10 pixels since the press. For example, slidingY
                    ' 130 against _startY 125 is a click, while 125 against 140 is a drag.
                    If klist.veloc < 2 And Math.Abs(klist.slidingY - _startY) < 10 Then
                        For Each ctrl In mypanel.Controls
                            x1 = ctrl.Location.X
                            ' Control positions are in scrolled panel coordinates, so _slidingY is
                            ' subtracted to compare them with the tap. A control at Y 300 with
                            ' _slidingY 200 gives a hit band that starts at 100.
                            y1 = ctrl.Location.Y - _slidingY
                            x2 = ctrl.Location.X + ctrl.Width
                            y2 = ctrl.Location.Y + ctrl.Height - _slidingY
                            ' The "More ..." and "< Back" links get a larger hit box: 40 pixels
                            ' more on the left, 6 above, 10 on the right and 6*scaleY below.
                            If ctrl.Text = "More ..." Or ctrl.Text = "< Back" Then
                                x1 = x1 - 40
                                y1 = y1 - 6
                                x2 = x2 + 10
                                y2 = y2 + 6 * scaleY
                            Else
                                ' refresh_connection navigates as soon as the loop reaches it,
                                ' without checking where the tap landed.
                                If ctrl.Name = "refresh_connection" Then
                                    navigateLink(ctrl, e)
                                    Exit For
                                End If
                                If TypeOf ctrl Is PictureBox Then
                                    If ctrl.Tag IsNot Nothing AndAlso Not TypeOf ctrl.Tag Is PictureBox Then
                                        ' Square picture icons between 11 and 48 scaled pixels get
                                        ' padded hit boxes so small icons are easier to tap. The
                                        ' box grows 10 left, 20 up, 28*scaleX right and 20 down.
                                        If ctrl.Height = ctrl.Width And ctrl.Height > 11 * scaleY And ctrl.Height < 48 * scaleY Then
                                            x1 = x1 - 10
                                            y1 = y1 - 20
                                            x2 = x2 + 28 * scaleX
                                            y2 = y2 + 20
                                        End If
                                    End If
                                End If
                            End If
                            ' Bounds are inclusive on all four edges.
                            If e.X >= x1 And e.Y >= y1 And e.X <= x2 And e.Y <= y2 Then
                                If TypeOf ctrl Is PictureBox Then
                                    ' A picture box of exactly 180 by 35 scaled pixels acts as a
                                    ' navigation banner.
                                    If ctrl.Width = 180 * scaleX And ctrl.Height = 35 * scaleY Then
                                        navigateLink(ctrl, e)
                                        Exit For
                                    End If
                                    If ctrl.Name.StartsWith("navicon_") Then
                                        navigateLink(ctrl, e)
                                        Exit For
                                    End If
                                    ' Highlighting, invalidating and DoEvents let the highlight
                                    ' paint before doSearch runs on this thread.
                                    If ctrl.Name = "SearchButton" Then
                                        _highlight = ctrl
                                        updateHighlight()
                                        Me.Invalidate()
                                        Application.DoEvents()
                                        doSearch(ctrl, e)
                                        Exit For
                                    End If
                                    ' The download library opens only while the options panel is
                                    ' empty. No Exit For follows, so the icon also goes through
                                    ' the Tag handling below.
                                    If ctrl.Name = "download_icon" Then
                                        If _optionsPanel.Controls.Count = 0 Then
                                            showDownloadLibrary(sender, e)
                                        End If
                                    End If
                                    ' The loop ends here only when the picture box has a Tag. An
                                    ' untagged picture box lets the loop carry on to later
                                    ' controls.
                                    If ctrl.Tag IsNot Nothing Then
                                        ' A Tag that is itself a PictureBox marks an episode part.
                                        If TypeOf ctrl.Tag Is PictureBox Then
                                            clickEpisodePart(ctrl, e)
                                        Else
                                            tagText = ctrl.Tag.ToString()
                                            If tagText <> "" Then
                                                ' Square icons in the padded size range open info.
                                                ' On a page showing the "Play lists" heading under
                                                ' one site base, the tag's "playlist_all_" prefix is
                                                ' first rewritten to "playlist_" and the icon opens
                                                ' as an episode instead.
                                                If ctrl.Height = ctrl.Width And ctrl.Height > 11 * scaleY And ctrl.Height < 48 * scaleY Then
                                                    If _baseURL.StartsWith(urlSpotify) And _currentHTML.IndexOf("offsetlogo"">Play lists<") > -1 Then
                                                        ctrl.Tag = ctrl.Tag.ToString().Replace("playlist_all_", "playlist_")
                                                        clickEpisode(ctrl, e)
                                                    Else
                                                        clickInfo(ctrl, e)
                                                    End If
                                                ElseIf ctrl.Height > 16 Then
                                                    If tagText.StartsWith("http://www.todaypda.com/") Then
                                                        ' The selection frame sits 8*scaleY above the row,
                                                        ' corrected by _scrollOffset. Its X is
                                                        ' getScaledWidth(2), or one pixel more in landscape.
                                                        ' The frame is shown and the row brought to the
                                                        ' front before processEpisode runs.
                                                        frameY = ctrl.Location.Y - 8 * scaleY
                                                        frameY = frameY - _scrollOffset
                                                        frameX = getScaledWidth(2)
                                                        If landscape Then
                                                            frameX = frameX + 1
                                                        End If
                                                        _selectionFrame.Location = New Point(frameX, frameY)
                                                        _selectionFrame.Visible = True
                                                        ctrl.BringToFront()
                                                        _highlight = ctrl
                                                        updateHighlight()
                                                        Me.Invalidate()
                                                        Application.DoEvents()
                                                        processEpisode(tagText)
                                                    Else
                                                        clickEpisode(ctrl, e)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        Exit For
                                    End If
                                ElseIf TypeOf ctrl Is LinkLabel Then
                                    ' For link labels, add_favourite adds the channel. A tagged
                                    ' link is highlighted and then routed. A tag equal to
                                    ' urlBBCiPlayer goes back. Under the country-TV base, the
                                    ' small frame moves beside the link and the tag is processed
                                    ' as an episode. Anything else is navigated. Every link label
                                    ' ends the loop, tagged or not.
                                    If ctrl.Name = "add_favourite" Then
                                        addChannelToFavourites(ctrl, e)
                                    ElseIf ctrl.Tag IsNot Nothing Then
                                        _highlight = ctrl
                                        updateHighlight()
                                        Me.Invalidate()
                                        Application.DoEvents()
                                        If ctrl.Tag.ToString() = urlBBCiPlayer Then
                                            navigateBack(ctrl, e)
                                        ElseIf _baseURL.StartsWith("http://www.todaypda.com/en/stream/television_country_") Then
                                            _selectionFrameSmall.Location = New Point(ctrl.Location.X - 2 * scaleX, ctrl.Location.Y - 8 * scaleY)
                                            processEpisode(ctrl.Tag.ToString())
                                        Else
                                            navigateLink(ctrl, e)
                                        End If
                                    End If
                                    Exit For
                                ElseIf TypeOf ctrl Is Button Then
                                    ' Only buttons named "category_..." react, with the same
                                    ' routing as link labels. Other buttons let the loop continue.
                                    If ctrl.Name.StartsWith("category_") Then
                                        If ctrl.Tag IsNot Nothing Then
                                            _highlight = ctrl
                                            updateHighlight()
                                            Me.Invalidate()
                                            Application.DoEvents()
                                            If ctrl.Tag.ToString() = urlBBCiPlayer Then
                                                navigateBack(ctrl, e)
                                            ElseIf _baseURL.StartsWith("http://www.todaypda.com/en/stream/television_country_") Then
                                                _selectionFrameSmall.Location = New Point(ctrl.Location.X - 2 * scaleX, ctrl.Location.Y - 8 * scaleY)
                                                processEpisode(ctrl.Tag.ToString())
                                            Else
                                                navigateLink(ctrl, e)
                                            End If
                                        End If
                                        Exit For
                                    End If
                                ElseIf TypeOf ctrl Is TextBox Then
                                    ' Text boxes can hold a string Tag. An "[advert]-" prefix
                                    ' opens the upgrade screen and "[custom]" opens channel
                                    ' management, each ending the loop before any search handling.
                                    searchField = CType(ctrl, TextBox)
                                    If searchField.Tag IsNot Nothing Then
                                        If TypeOf searchField.Tag Is String Then
                                            If searchField.Tag.ToString().StartsWith("[advert]-") Then
                                                showUpgrade(sender, e)
                                                Exit For
                                            End If
                                            If searchField.Tag.ToString().StartsWith("[custom]") Then
                                                showManageChannels(New MenuItem(), Nothing)
                                                Exit For
                                            End If
                                        End If
                                    End If
                                    If searchField.Name = "text_search" Then
                                        ' The field is scrolled into view, and DoEvents lets
                                        ' _slidingY settle, before the overlay is placed. The
                                        ' _searchBox overlay is set over the field at its
                                        ' on-screen position, points back to it through Tag, and
                                        ' has all its text selected so typing replaces it.
                                        scrollToElement(searchField, 0)
                                        Application.DoEvents()
                                        _searchBox.Location = New Point(searchField.Location.X, searchField.Location.Y - _slidingY)
                                        _searchBox.Size = New Size(getScaledWidth(106), 16 * scaleY)
                                        _searchBox.Tag = searchField
                                        _searchBox.Visible = True
                                        _searchBox.BringToFront()
                                        _searchBox.Focus()
                                        _searchBox.SelectionStart = 0
                                        _searchBox.SelectionLength = _searchBox.Text.Length
                                    End If
                                    ' Any text box ends the loop, whether or not it matched a case
                                    ' above.
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub myPlayerPPC_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Dim downloadDir As DirectoryInfo
        Dim mpsFiles As FileInfo()
        Dim mpsFile As FileInfo
        ' Threads are only flagged to stop through terminate; nothing waits for them to finish.
        ' Every failure here is swallowed so the form still closes.
        Try
            If lThread IsNot Nothing Then
                lThread.terminate = True
            End If
            If eThread IsNot Nothing Then
                eThread.terminate = True
            End If
            If aThread IsNot Nothing Then
                aThread.terminate = True
            End If
            If bThread IsNot Nothing Then
                bThread.terminate = True
            End If
            ' Leftover .mps files are deleted only when a download path is set and exists and
            ' debug mode is off.
            If Directory.Exists(_options.downloadPath) And Not _options.downloadPath = "" And Not _options.debugmode Then
                downloadDir = New DirectoryInfo(_options.downloadPath)
                mpsFiles = downloadDir.GetFiles("*.mps")
                For Each mpsFile In mpsFiles
                    ' Each delete has its own handler, so one locked file does not stop the others
                    ' being tried.
                    Try
                        mpsFile.Delete()
                    Catch deleteError As Exception
                    End Try
                Next
            End If
            ' The connection is closed last, after the threads have been flagged and the files
            ' removed.
            closeConnection()
        Catch closeError As Exception
        End Try
    End Sub

    Private Sub myPlayerPPC_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim init As InitThread
        Dim resources As ResourceManager
        Dim initWorker As Thread
        Dim start As ThreadStart
        Try
            ' initResolution runs before any layout below that reads scaleX, scaleY, screenWidth
            ' or screenHeight.
            initResolution()
            ' Images come from the resource set named after the form plus ".Images", in the
            ' assembly named by _assemblyName.
            resources = New ResourceManager(Me.Name & ".Images", [Assembly].Load(_assemblyName))
            _splashScreen = New PictureBox()
            _splashScreen.Dock = DockStyle.Fill
            _splashScreen.BackColor = Color.Black
            ' The splash fills the form in black and is brought to the front to hide the UI while
            ' loading. The logo and version label are stacked above it.
            _splashScreen.Image = New Bitmap(CType(resources.GetObject("blank"), Image))
            Me.Controls.Add(_splashScreen)
            _splashScreen.BringToFront()
            _splashLogo = New PictureBox()
            _splashVersion = New Label()
            _splashVersion.BackColor = Color.Black
            _splashVersion.ForeColor = Color.Silver
            _splashVersion.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            _splashVersion.Text = _version
            ' A scaleX of 2 picks the 280x68 logo from resource "splash_<name>". Any other scale
            ' uses the 140x34 "_small" resource with slightly different centring offsets.
            If scaleX = 2 Then
                _splashLogo.Size = New Size(280, 68)
                _splashLogo.Location = New Point(CInt(screenWidth / 2 - getScaledWidth(70)), CInt(screenHeight / 2 - 106 * scaleY))
                _splashLogo.Image = New Bitmap(CType(resources.GetObject("splash_" & _applicationName.ToLower()), Image))
                _splashVersion.Location = New Point(CInt(screenWidth / 2 - getScaledWidth(15)), CInt(screenHeight / 2 - 72 * scaleY))
                _splashVersion.Size = New Size(getScaledWidth(58), 16 * scaleY)
            Else
                _splashLogo.Size = New Size(140, 34)
                _splashLogo.Location = New Point(CInt(screenWidth / 2 - getScaledWidth(72)), CInt(screenHeight / 2 - 106 * scaleY))
                _splashLogo.Image = New Bitmap(CType(resources.GetObject("splash_" & _applicationName.ToLower() & "_small"), Image))
                _splashVersion.Location = New Point(CInt(screenWidth / 2 - getScaledWidth(18)), CInt(screenHeight / 2 - 72 * scaleY))
                _splashVersion.Size = New Size(getScaledWidth(58), 16 * scaleY)
            End If
            Me.Controls.Add(_splashLogo)
            _splashLogo.BringToFront()
            Me.Controls.Add(_splashVersion)
            _splashVersion.BringToFront()
            ' Renderer, app state, options, URLs and stream settings are all set up on the UI
            ' thread before the worker starts.
            initRenderer()
            initApp()
            loadOptions(False)
            initURL()
            loadStreamSettings()
            init = New InitThread()
            start = New ThreadStart(AddressOf init.execThread)
            initWorker = New Thread(start)
            ' initThread must be called before Start so that _parent and _options are set when
            ' execThread begins on the worker.
            init.initThread(Me, _options)
            initWorker.Start()
        Catch ex As Exception
            ' Any start-up failure is shown with its full exception text.
            showError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Delegate signatures match methods that take the same arguments. For example,
    ''' showErrorDelegate takes one string and loadPageDelegate takes the refresh flag.
    ''' </summary>
    Private Delegate Function downloadHighStreamDelegate(ByVal channel As String) As Boolean
    Private Delegate Sub downloadLocationUnavailableDelegate(ByVal sender As Object, ByVal e As EventArgs)
    Private Delegate Sub downloadThreadExitedEventDelegate(ByVal mythread As DownloadThread)
    Private Delegate Sub episodeThreadExitedEventDelegate(ByVal mythread As EpisodeThread)
    Private Delegate Sub errorMessageEventDelegate(ByVal msg As String)
    Private Delegate Sub infoMessageEventDelegate(ByVal msg As String, ByVal title As String)
    Private Delegate Sub initPanelsDelegate()
    Private Delegate Sub loadCompleteEventDelegate(ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)
    Private Delegate Sub loadPageDelegate(ByVal refresh As Boolean)
    Private Delegate Sub processInfoEventDelegate(ByVal title As String, ByVal synopsis As String, ByVal duration As String, ByVal availability As String, ByVal description As String, ByVal episode As String, ByVal episodesize As String)
    Private Delegate Sub processStreamEventDelegate(ByVal streamlink As String)
    Private Delegate Sub showErrorDelegate(ByVal myerror As String)
    Private Delegate Sub showMenuDelegate()
    Private Delegate Sub updateDownloadEventDelegate(ByVal episode As String, ByVal bytescomplete As Long, ByVal totalbytes As Long)

End Class

''' <summary>
''' Finishes start-up on a worker thread. initThread stores the form and options, then execThread
''' calls the form's steps in a fixed order: notifications, panels, logging, restrictions, the first
''' page and the menu. Downloads resume last, and only when the option is set.
''' </summary>
Class InitThread
    Private _parent As myPlayerPPC
    ''' <summary>
    ''' Stays Nothing until initThread runs; execThread reads it for resumeDownloadOnStart.
    ''' </summary>
    Private _options As optionSettings = Nothing

    Public Sub New()
    End Sub

    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal options As optionSettings)
        _parent = parent
        _options = options
    End Sub

    Friend Sub execThread()
        ' These form methods are called on the worker thread that Load starts.
        _parent.loadReadNotifications()
        _parent.initPanels()
        _parent.logExecution()
        _parent.applyRestrictions()
        _parent.loadPage(False)
        _parent.showMenu()
        If _options.resumeDownloadOnStart Then
            _parent.resumeDownloadsOnStart()
        End If
    End Sub
End Class

' Info Thread... (Multi-Threaded VLC / Microsoft Network)
Class InfoThread
    ''' <summary>
    ''' The form is used only to read its URL prefixes.
    ''' </summary>
    Private _parent As myPlayerPPC

    ' Base HTML ang URL of TV Guide or Stream...
    Private _baseURL As String = ""
    ''' <summary>
    ''' Also acts as a mode switch: the value "[load_tv_guide]" makes execThread load the guide
    ''' instead of item details.
    ''' </summary>
    Private _currentHTML As String = ""
    ''' <summary>
    ''' Identifies the tapped item. Its prefix picks the scraping path, and it is sent back as the
    ''' episode field of ProcessInfo.
    ''' </summary>
    Private _objectTag As String = ""

    ''' <summary>
    ''' The description "[tv_guide]" marks an event whose title holds guide HTML rather than item
    ''' details.
    ''' </summary>
    Friend Event ProcessInfo(ByVal sender As Object, ByVal title As String, ByVal synopsis As String, ByVal duration As String, ByVal availability As String, ByVal description As String, ByVal episode As String, ByVal episodesize As String)
    Friend Event ErrorMessage(ByVal sender As Object, ByVal msg As String)

    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal baseURL As String, ByVal currentHTML As String, ByVal objectTag As String)
        ' Must be called before execThread, which reads all of these fields.
        _parent = parent

        _baseURL = baseURL
        _currentHTML = currentHTML
        _objectTag = objectTag
    End Sub

    ' Convert 24 Hour Time into AM/PM Format...
    Private Function parseTime(ByVal time As String) As String
        ' Expects the hour in the first two characters. An hour above 11 has 12 subtracted and
        ' "pm" added, so "14:30" gives "2:30pm" and "12:00" gives "0:00pm". Otherwise "am" is
        ' added, so "09:15" gives "09:15am".
        If Integer.Parse(time.Substring(0, 2)) > 11 Then
            time = (Integer.Parse(time.Substring(0, 2)) - 12) & time.Substring(2) & "pm"
        Else
            time = time + "am"
        End If
        Return time
    End Function

    ' Parse Day with 'st', 'nd' rd'...
    Private Function parseDay(ByVal day As String) As String
        ' One leading zero is dropped, then suffixes are added by last digit, with 11, 12 and 13
        ' excluded. "01" gives "1st", "22" gives "22nd", "11" stays "11" and "24" stays "24".
        If day.StartsWith("0") Then day = day.Substring(1)
        If day.EndsWith("1") And day <> "11" Then
            day = day + "st"
        ElseIf day.EndsWith("2") And day <> "12" Then
            day = day + "nd"
        ElseIf day.EndsWith("3") And day <> "13" Then
            day = day + "rd"
        End If
        Return day
    End Function

    ' Convert Month from Numeric to Text Month Name...
    Private Function parseMonth(ByVal monthnum As Integer) As String
        Dim month As String = ""
        ' Numbers outside 1 to 12 return an empty string.
        Select Case monthnum
            Case 1
                month = "Jan"
            Case 2
                month = "Feb"
            Case 3
                month = "Mar"
            Case 4
                month = "Apr"
            Case 5
                month = "May"
            Case 6
                month = "Jun"
            Case 7
                month = "Jul"
            Case 8
                month = "Aug"
            Case 9
                month = "Sep"
            Case 10
                month = "Oct"
            Case 11
                month = "Nov"
            Case 12
                month = "Dec"
        End Select
        Return month
    End Function

    ' Load Off-Line TV Guide...
    ''' <summary>
    ''' Fetches the TV guide's page of what is on now and hands it to the form as guide text
    ''' (description "[tv_guide]"), where getProgInfo reads each channel's now and next from it. A
    ''' guide that cannot be fetched leaves the now/next boxes blank; no error is shown.
    ''' </summary>
    Private Sub loadTVGuide()
        Dim reader As StreamReader = Nothing
        Try
            ' The whole page is read into memory and closed before the event is raised.
            Dim request As HttpWebRequest = HttpWebRequest.Create("http://www.tiscali.co.uk/tv/")
            Dim response As HttpWebResponse = request.GetResponse
            reader = New StreamReader(response.GetResponseStream())
            Dim html As String = reader.ReadToEnd()
            reader.Close()
            response.Close()
            ' The guide HTML is carried in the title slot; every other field is empty apart from
            ' the "[tv_guide]" marker.
            RaiseEvent ProcessInfo(Me, html, "", "", "", "[tv_guide]", "", "")
        Catch ex As Exception
        Finally
            ' The reader is closed on every path, and fetch errors are swallowed silently.
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Gathers details for the item in _objectTag. One site family is queried over HTTP for
    ''' bracket-marked fields. Others are scraped from the stored page, starting at the item's own
    ''' tag. ProcessInfo is raised only when a title is found.
    ''' </summary>
    Private Sub loadInfo()
        Dim reader As StreamReader = Nothing
        Try
            Dim html As String
            Dim title As String
            Dim synopsis As String
            Dim duration As String
            Dim availability As String
            Dim description As String
            Dim contenttype As String
            Dim episodesize As String

            html = ""
            contenttype = ""
            episodesize = ""
            ' Makes at most four passes, retry 1 to 4, sleeping 500 ms after each pass that leaves
            ' html at 5 characters or fewer. The wait totals at most about 2 seconds.
            Dim retry As Integer = 1
            Do Until retry = 5
                ' 'BBCiPlayer(DownloadHighStream)' '
                If _baseURL.StartsWith("http://www.bbc.co.uk/") Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1 Then
                    ' BBCiPLayer Episode URLs...
                    Exit Do
                ElseIf _baseURL.StartsWith(_parent.urlHighlights) Or _baseURL.StartsWith(_parent.urlITV) Or _baseURL.StartsWith(_parent.urlPremLeague) Or _baseURL.StartsWith(_parent.urlFourOnDemand) Or _baseURL.StartsWith(_parent.urlFiveOnDemand) Or _baseURL.StartsWith(_parent.urlMSNVideo) Or _baseURL.StartsWith(_parent.urlHulu) Or _baseURL.StartsWith(_parent.urlSpotify) Then
                    If _objectTag.ToString.StartsWith("[vlc]-") Or _objectTag.ToString.StartsWith("[ogg]-") Or _objectTag.ToString.StartsWith("youtube://") Then
                        contenttype = _objectTag.ToString()
                        html = _currentHTML
                    End If
                ElseIf _baseURL.StartsWith(_parent.urlSBS) Then
                    If _objectTag.ToString.StartsWith("http://videocdn.sbs.com.au") Then
                        contenttype = _objectTag.ToString()
                        html = _currentHTML
                    End If
                End If
                ' Page text longer than 5 characters ends the wait early.
                If html.Length > 5 Then
                    Exit Do
                Else
                    Thread.Sleep(500)
                End If
                retry += 1
            Loop

            title = ""
            synopsis = ""
            description = ""
            duration = ""
            availability = ""
            If _baseURL.StartsWith("http://www.bbc.co.uk/") Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1 Then
                ' BBCiPLayer Episode URLs...
                Dim url As String
                ' The item tag is added to the query string of the details request.
                url = "http://203.0.113.10/content.aspx?details=" + _objectTag.ToString()
                Dim request As HttpWebRequest = HttpWebRequest.Create(url)
                Dim response As HttpWebResponse = request.GetResponse
                reader = New StreamReader(response.GetResponseStream())
                html = reader.ReadToEnd()
                reader.Close()
                response.Close()
                ' The reply marks fields as "[name=value]". Each value runs from the end of its
                ' marker to the next "]". The added offsets 7, 10, 14 and 13 are the marker
                ' lengths, so "[title=News]" yields "News". A marker with no closing "]" throws
                ' and is reported as an error.
                If html.IndexOf("[title=") > -1 Then
                    title = html.Substring(html.IndexOf("[title=") + 7)
                    title = title.Substring(0, title.IndexOf("]"))
                End If
                If html.IndexOf("[synopsis=") > -1 Then
                    synopsis = html.Substring(html.IndexOf("[synopsis=") + 10)
                    synopsis = synopsis.Substring(0, synopsis.IndexOf("]"))
                End If
                If html.IndexOf("[duration=") > -1 Then
                    duration = html.Substring(html.IndexOf("[duration=") + 10)
                    duration = duration.Substring(0, duration.IndexOf("]"))
                End If
                If html.IndexOf("[availability=") > -1 Then
                    availability = html.Substring(html.IndexOf("[availability=") + 14)
                    availability = availability.Substring(0, availability.IndexOf("]"))
                End If
                If html.IndexOf("[description=") > -1 Then
                    description = html.Substring(html.IndexOf("[description=") + 13)
                    description = description.Substring(0, description.IndexOf("]"))
                End If
            ElseIf contenttype.StartsWith("[vlc]-") Or contenttype.StartsWith("[ogg]-") Or contenttype.StartsWith("youtube://") Or _baseURL.StartsWith(_parent.urlSBS) Or _baseURL.StartsWith(_parent.urlLiveHDTV) Then
                ' Cutting the page at the first copy of the tag makes later searches find this
                ' item's block, not an earlier one.
                html = html.Substring(html.IndexOf(contenttype))
                Dim album As String
                Dim artist As String
                Dim artistid As String
                Dim albumid As String
                ' Each field moves html forward, so fields are read only in page order: title
                ' after the play_video marker, then the <p> synopsis, then the <ShortSynopsis>
                ' description. Each ends at the next "</".
                If html.IndexOf("class=""play_video"">") > -1 Then
                    html = html.Substring(html.IndexOf("class=""play_video"">") + 19)
                    title = html.Substring(0, html.IndexOf("</"))
                    If html.IndexOf("<p>") > -1 Then
                        html = html.Substring(html.IndexOf("<p>") + 3)
                        synopsis = html.Substring(0, html.IndexOf("</"))
                    End If
                    If html.IndexOf("<ShortSynopsis>") > -1 Then
                        html = html.Substring(html.IndexOf("<ShortSynopsis>") + 15)
                        description = html.Substring(0, html.IndexOf("</"))
                    End If
                    If html.IndexOf("<album id=""") > -1 Then
                        ' The id is read from between the quotes. The name follows the full
                        ' opening tag, whose fixed part is 13 characters plus the id length. Album
                        ' id "42" named "Blue" gives description "<album>Blue|42|" plus two line
                        ' breaks, replacing any short synopsis.
                        albumid = html.Substring(html.IndexOf("<album id=""") + 11)
                        albumid = albumid.Substring(0, albumid.IndexOf(""""))
                        album = html.Substring(html.IndexOf("<album id=""" & albumid & """>") + 13 + albumid.Length)
                        album = album.Substring(0, album.IndexOf("</"))
                        description = "<album>" & album & "|" & albumid & "|" & vbCrLf & vbCrLf
                    End If
                    If html.IndexOf("<artist id=""") > -1 Then
                        ' Same scheme for the artist, with a 14-character fixed tag. The result
                        ' "<artist>name|id|" plus a line break is appended after the album entry.
                        artistid = html.Substring(html.IndexOf("<artist id=""") + 12)
                        artistid = artistid.Substring(0, artistid.IndexOf(""""))
                        artist = html.Substring(html.IndexOf("<artist id=""" & artistid & """>") + 14 + artistid.Length)
                        artist = artist.Substring(0, artist.IndexOf("</"))
                        description = description & "<artist>" & artist & "|" & artistid & "|" & vbCrLf
                    End If
                    ' For one site base, an item with no description is marked "<unknown_album>".
                    If description = "" And _baseURL.StartsWith(_parent.urlSpotify) Then
                        description = "<unknown_album>"
                    End If
                    ' If Hulu, single HTML tag for both Title and Synopsis...
                    If _baseURL.StartsWith(_parent.urlHulu) Then
                        ' The <p> text moves to availability, and the title is split at its first
                        ' " - ". "Show - Episode 3" gives title "Show" and synopsis "Episode 3".
                        availability = synopsis
                        If title.IndexOf(" - ") > -1 Then
                            synopsis = title.Substring(title.IndexOf(" - ") + 3)
                            title = title.Substring(0, title.IndexOf(" - "))
                        End If
                    ElseIf _baseURL.StartsWith(_parent.urlHighlights) Then
                        ' For Highlights, scrape for current 'Sport' name...
                        Dim mytitle As String = ""
                        ' The full stored page is searched again, because html has already been
                        ' cut down to the item block.
                        html = _currentHTML
                        If html.IndexOf("<h2 class=""offsetlogo"">") > -1 Then
                            html = html.Substring(html.IndexOf("<h2 class=""offsetlogo"">") + 23)
                            mytitle = html.Substring(0, html.IndexOf("</h2>"))
                        End If
                        ' A "Highlights" heading shifts the fields so the heading becomes the
                        ' title and the old title the synopsis, with the old synopsis becoming the
                        ' description. Any other non-empty heading does the same but moves the old
                        ' synopsis to availability. An empty heading leaves the fields unchanged.
                        If mytitle = "Highlights" Then
                            description = synopsis
                            synopsis = title
                            title = "Highlights"
                        ElseIf mytitle <> "" Then
                            availability = synopsis
                            synopsis = title
                            title = mytitle
                        End If
                    End If
                End If
            End If
            ' Without a title nothing is reported, so the caller gets no event at all.
            If title <> "" Then
                RaiseEvent ProcessInfo(Me, title, synopsis, duration, availability, description, _objectTag.ToString(), episodesize)
            End If
        Catch ex As Exception
            ' Network failures get a short connection message; any other error is reported with
            ' its full exception text.
            If TypeOf ex Is WebException Then
                RaiseEvent ErrorMessage(Me, "Failed to load content - unable to establish a connection." & vbCrLf & vbCrLf & _
                                        "Please ensure your device has access to the Internet." & vbCrLf)
            Else
                RaiseEvent ErrorMessage(Me, ex.ToString())
            End If
        Finally
            ' Ensure Stream Reader is Closed...
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Try
    End Sub

    Friend Sub execThread()
        ' Chooses guide loading or detail loading from the page text given to initThread.
        If _currentHTML = "[load_tv_guide]" Then
            loadTVGuide()
        Else
            loadInfo()
        End If
    End Sub

End Class
