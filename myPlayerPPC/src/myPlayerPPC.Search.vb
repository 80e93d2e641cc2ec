' Positions highlight frames over the thumbnail rows, category grid and "more" links of a
' scrolling panel, and handles search input, search history and a few connection controls for the
' form. showSelection reads _selectionIndex, _moreIndex, _sectionSplit and _scrollOffset to place
' a frame and record the highlighted control; the panel's Paint handler keeps _scrollOffset
' current. Search history is kept both in the in-memory _searchHistory list and in searches.txt
' under programPath, one entry per line. updateSearchHistory appends one entry, saveSearchHistory
' rewrites the file from the list, and both refresh the menu afterwards.
Imports System.Threading
Imports System.Collections.ArrayList
Imports System.Drawing.Drawing2D.GraphicsPath
Imports System.Windows.Forms.Keys
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Partial Public Class myPlayerPPC
    Inherits Form


    ''' <summary>
    ''' All three frames are hidden and _highlight cleared first, so at most one frame is shown per
    ''' call. Indices below _programmeThumbs.Count address thumbnail rows and higher ones address
    ''' _programmeCategories. A _moreIndex above -1 means a "more" link is selected instead. When
    ''' episodeclick is True the frame is placed without scrolling to it.
    ''' </summary>
    Private Sub showSelection(ByVal loadcomplete As Boolean, ByVal episodeclick As Boolean)
        Try
            Dim basey As Integer = 0

            If Not _selectionFrame Is Nothing Then _selectionFrame.Visible = False
            If Not _selectionFrameSmall Is Nothing Then _selectionFrameSmall.Visible = False
            If Not _moreFrame Is Nothing Then _moreFrame.Visible = False
            _highlight = Nothing

            ' With nothing else to select, the first more link, if any, is highlighted at the top
            ' right; otherwise no frame is shown and _highlight stays Nothing.
            If _programmeThumbs.Count + _programmeCategories.Count = 0 Then
                If _moreLinks.Count > 0 Then
                    _moreIndex = 0
                    _moreFrame.Location = New Point(mypanel.Width - getScaledWidth(72), 30 * scaleY)
                    _moreFrame.Visible = True
                    _moreFrame.BringToFront()
                    CType(_moreLinks.Item(_moreIndex), LinkLabel).BringToFront()
                    _highlight = _moreLinks.Item(_moreIndex)
                End If
            ElseIf _selectionIndex < _programmeThumbs.Count Then
                If _moreIndex > -1 Then
                    basey = 30 * scaleY

                    'If clicking on more links after section split then extra offset
                    If _selectionIndex >= _sectionSplit And _sectionSplit <> -1 Then
                        ' Past the split the more frame sits below the split rows: with scaleY 1
                        ' and _sectionSplit 3 this gives 54*3+56 = 218 before the scroll offset is
                        ' subtracted.
                        basey = (54 * scaleY * _sectionSplit) + (56 * scaleY)
                    End If
                    ' Subtracting _scrollOffset turns the content position into a position within
                    ' the scrolled panel's visible area.
                    basey -= _scrollOffset

                    _moreFrame.Location = New Point(mypanel.Width - getScaledWidth(72), basey)
                    _moreFrame.Visible = True
                    _moreFrame.BringToFront()
                    CType(_moreLinks.Item(_moreIndex), LinkLabel).BringToFront()
                    _highlight = _moreLinks.Item(_moreIndex)

                    If Not episodeclick Then scrollToElement(_moreFrame, basey)
                Else
                    'Figure out the y position of the frame from the item index
                    basey = 50 * scaleY + 54 * scaleY * _selectionIndex
                    ' Rows are 54 units apart starting at 50, plus 26 once past the split: scaleY
                    ' 1, index 3, split 2 and offset 0 give 50+162+26 = 238.
                    If _selectionIndex >= _sectionSplit And _sectionSplit <> -1 Then
                        basey += 26 * scaleY
                    End If
                    basey -= _scrollOffset

                    'And the x position of the frame
                    Dim basex As Integer = getScaledWidth(2)
                    If landscape Then basex += 1

                    _selectionFrame.Location = New Point(basex, basey)
                    _selectionFrame.Visible = True

                    ' The thumbnail is raised above the frame so the frame does not cover it.
                    CType(_programmeThumbs.Item(_selectionIndex), PictureBox).BringToFront()
                    _highlight = _programmeThumbs.Item(_selectionIndex)

                    If Not episodeclick Then scrollToElement(_selectionFrame, basey)
                End If
            ElseIf _moreIndex > -1 And _moreIndex < _moreLinks.Count Then
                'Figure out the y position of the more frame
                basey = 30 * scaleY

                'If clicking on more links after section split then extra offset
                If _selectionIndex >= _sectionSplit And _sectionSplit <> -1 Then
                    basey = (54 * scaleY * _sectionSplit) + (56 * scaleY)
                End If
                basey -= _scrollOffset

                _moreFrame.Location = New Point(mypanel.Width - getScaledWidth(72), basey)
                _moreFrame.Visible = True
                _moreFrame.BringToFront()
                CType(_moreLinks.Item(_moreIndex), LinkLabel).BringToFront()
                _highlight = _moreLinks.Item(_moreIndex)

                If Not episodeclick Then scrollToElement(_moreFrame, basey)
            Else
                'Figure out the y position of the frame from the item index (smaller text)
                Dim textsize As Integer = 16
                ' Text rows are 16 units tall, or 30 when scaleX is 2, and are further multiplied
                ' by scaleY.
                If scaleX = 2 Then textsize = 30
                ' Categories follow the thumbnails two per row. For example, scaleY 1, 4
                ' thumbnails and index 7 give category 3 and row floor(3/2)=1, so the position is
                ' 50+216+16 = 282.
                basey = 50 * scaleY + (_programmeThumbs.Count * 54 * scaleY) + (textsize * scaleY * Math.Floor((_selectionIndex - _programmeThumbs.Count) / 2))
                If _selectionIndex >= _sectionSplit And _sectionSplit <> -1 Then
                    ' Past the split the category grid sits 52 units lower, twice the 26 used for
                    ' thumbnail rows.
                    basey += 52 * scaleY
                End If
                basey -= _scrollOffset

                'And the x position of the frame
                Dim basex As Integer = 0
                ' Odd category positions go in the right column, 100 scaled units across; category
                ' 3 in the example above lands there.
                If (_selectionIndex - _programmeThumbs.Count) Mod 2 > 0 Then basex = getScaledWidth(100)

                _selectionFrameSmall.Location = New Point(getScaledWidth(2) + basex, basey)
                _selectionFrameSmall.Visible = True
                _selectionFrameSmall.BringToFront()

                ' Category entries may be a LinkLabel or a Button, so the item is cast by its
                ' runtime type before being raised.
                If TypeOf _programmeCategories.Item(_selectionIndex - _programmeThumbs.Count) Is LinkLabel Then
                    CType(_programmeCategories.Item(_selectionIndex - _programmeThumbs.Count), LinkLabel).BringToFront()
                Else
                    CType(_programmeCategories.Item(_selectionIndex - _programmeThumbs.Count), Button).BringToFront()
                End If

                _highlight = _programmeCategories.Item(_selectionIndex - _programmeThumbs.Count)

                If Not episodeclick Then scrollToElement(_selectionFrameSmall, basey)
            End If

            ' In touchFlo mode updateHighlight is called instead of making the panel visible.
            If _options.touchFlo Then
                updateHighlight()
            Else
                mypanel.Visible = True
            End If

        Catch ex As Exception
            ' Any exception, including an index outside one of the lists, is reported through
            ' showError instead of propagating.
            showError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' showSelection subtracts the value recorded here from every frame y position.
    ''' </summary>
    Private Sub myscroller(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles mypanel.Paint
        'Core code - for the selection frame to work, need to track the scroll position 
        'of the panel that contains all the programme elements. The scroll position is reported
        'as a negative value, so its absolute value is used
        If Not mypanel Is Nothing Then _scrollOffset = Math.Abs(mypanel.AutoScrollPosition.Y)
    End Sub

    Private Sub searchEntered(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _options.touchFlo = True Then Exit Sub
        ' Outside touchFlo mode, a y of 999 scrolls the panel toward its bottom.
        mypanel.AutoScrollPosition = New Point(1, 999)
    End Sub

    Private Sub updateSearchHistory()
        Dim fileReader As StreamReader = Nothing
        Dim fileWriter As StreamWriter = Nothing

        Try
            Dim searchVal As String = _searchValue
            ' Spotify searches get an "[sp]" suffix, so the same term searched on Spotify and
            ' elsewhere is stored as two entries.
            If _baseURL.StartsWith(urlSpotify) Then
                searchVal = searchVal + "[sp]"
            End If

            ' Duplicates, empty text and a bare "[sp]" (an empty Spotify search) are not saved.
            If _searchHistory.Contains(searchVal) = False And searchVal <> "" And searchVal <> "[sp]" Then
                Dim savedSearches As String = ""
                If File.Exists(programPath + "searches.txt") = True Then
                    fileReader = New StreamReader(programPath + "searches.txt")
                    savedSearches = fileReader.ReadToEnd()
                    fileReader.Close()
                End If

                ' The whole file is read, the new entry is appended and the file is rewritten with
                ' append False. _searchHistory is extended only after the write returns.
                savedSearches = savedSearches + searchVal + vbNewLine
                fileWriter = New StreamWriter(programPath + "searches.txt", False)
                fileWriter.Write(savedSearches)
                fileWriter.Close()

                _searchHistory.Add(searchVal)
                showMenu()
            End If
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            ' Closing again here covers the paths where an exception skipped the Close calls
            ' above.
            If Not fileReader Is Nothing Then fileReader.Close()
            If Not fileWriter Is Nothing Then fileWriter.Close()
        End Try
    End Sub

    Private Sub saveSearchHistory()
        Dim fileWriter As StreamWriter = Nothing
        Try
            'This is being used to save favorites ad-hoc
            Dim savedSearches As String = ""
            ' The file is rebuilt entirely from the list, so removals from _searchHistory are
            ' persisted; an empty list leaves an empty file.
            For i As Integer = 0 To _searchHistory.Count - 1
                savedSearches = savedSearches + _searchHistory.Item(i).ToString() + vbNewLine
            Next

            fileWriter = New StreamWriter(programPath + "searches.txt", False)
            fileWriter.Write(savedSearches)
            fileWriter.Close()
            showMenu()
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            If Not fileWriter Is Nothing Then fileWriter.Close()
        End Try
    End Sub

    Private Sub doSearch(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Searching is blocked while _updateMandatory is set.
        If _updateMandatory Then Exit Sub

        'Called when enter is pressed while in search bax
        If Not _searchBox Is Nothing Then
            _searchValue = _searchBox.Text
            ' Every listed source menu item is unchecked and BBC catch-up is checked before
            ' navigateLink runs, so a typed search always runs with that item as the checked
            ' source.
            _menuLiveTV.Checked = False
            _menuLiveHDTV.Checked = False
            _menuLiveTVIndex.Checked = False
            _menuLiveRadio.Checked = False
            _menuITVCatchUp.Checked = False
            _menuPremLeague.Checked = False
            _menuEuropeanFootball.Checked = False
            _menuHighlights.Checked = False
            _menuFourOnDemand.Checked = False
            _menuFiveOnDemand.Checked = False
            _menuMSNVideo.Checked = False
            _menuSBS.Checked = False
            _menuSpotify.Checked = False


            _menuBBCRadio.Checked = False
            _menuBBCCatchUp.Checked = True
            navigateLink(sender, e)
        End If
    End Sub

    Private Sub menuSearch(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The clicked menu item's text becomes the search value unchanged.
        _searchValue = CType(sender, MenuItem).Text
        navigateLink(sender, e)
    End Sub

    Private Sub closeConnection()
        ' The reference is dropped after "exit" is sent, so later calls do nothing until a new
        ' connection is assigned.
        If Not mytelnet Is Nothing Then
            mytelnet.writeCommand("exit")
            mytelnet = Nothing
        End If
    End Sub

    Private Sub stopServerStreaming(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim buttonSender As Button = CType(sender, Button)
            ' The button's Tag must hold the status Label; any other Tag makes the cast fail and
            ' the error is reported.
            Dim labelStatus As Label = CType(buttonSender.Tag, Label)
            ' The button stays disabled while stopping; if an exception occurs it is not
            ' re-enabled.
            buttonSender.Enabled = False

            Dim aProcessStream As New StreamingThread()
            Dim aThreadDelegate As New ThreadStart(AddressOf aProcessStream.execThread)
            Dim aThread As New Thread(aThreadDelegate)

            AddHandler aProcessStream.ProcessStream, AddressOf processStreamEvent
            AddHandler aProcessStream.ErrorMessage, AddressOf errorMessageEvent

            ' Handlers are attached before initThread and execThread, so ProcessStream or
            ' ErrorMessage events raised during the stop reach this form.
            aProcessStream.initThread(Me, _applicationName, _version, _key, _deviceGuid, _deviceInfo, _deviceEmail, "--STOP--", _options, _baseURL, _applicationType)
            ' execThread is called directly, so the stop runs synchronously on the calling thread
            ' and the status text is set only after it returns.
            aProcessStream.execThread()

            labelStatus.Text = "Streaming stopped successfully"
            buttonSender.Enabled = True

        Catch ex As Exception
            showError(ex.ToString())
        End Try
    End Sub

    Private Sub dismissMessage(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only a CheckBox sender changes anything: its checked state is stored in note_commError
        ' and written to the options file straight away.
        If TypeOf sender Is CheckBox Then
            _options.note_commError = CType(sender, CheckBox).Checked
            saveOptionsToFile()
        End If
    End Sub


End Class
