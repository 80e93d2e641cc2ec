' Builds a listing screen from a fetched page. parseHTML splits the page text into lines, scans
' them in order and adds a header logo, section headings, category buttons, paging links,
' programme thumbnails and now/next text boxes to mypanel. Layout follows a running cursor
' (leftInit, topInit) that each element moves on. imageCount and programmeCount walk imagelist and
' proginfo by position, so each thumbnail is paired with its own info string. The method resets
' the now/next lists and the episode counter on entry, and sets form fields such as _hasNext,
' _hasPrev, _headerLogo and _sectionSplit that keep their values after the call. Any exception
' during the build ends in one message through showError.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Text.Encoding
Imports System.Net
Imports System.IO
Imports System.Drawing.Bitmap
Imports System.Drawing.Rectangle
Imports Status
Imports [lib]
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization


Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Renders one page. myhtml is the page text, and proginfo holds one info string per programme,
    ''' which may be led by an advertisement entry. imagelist holds image URLs that the header logos
    ''' and then the thumbnails use in order, and episodelist is passed on to
    ''' displayProgrammeThumbnail. All three lists are read by position, so their order must match
    ''' the order in which the matching lines appear in myhtml. proginfo is changed: a leading
    ''' advertisement entry is removed from it.
    ''' </summary>
    Friend Sub parseHTML(ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)
        ' Starts as an empty array so the error handler can test strArray.Length even when the
        ' failure comes before the split.
        Dim strArray() As String = New String() {}
        ' -1 means no line has been reached yet. The error handler prints a line only when
        ' lineCount is a valid index into strArray.
        Dim lineCount As Integer = -1

        Try
            ' Keeps the page text on the form after this call returns.
            _currentHTML = myhtml
            ' New lists on every render. Only channels whose now/next text is still blank are
            ' added to them below.
            _customNow = New ArrayList
            _customNext = New ArrayList
            ' Reset so the per-page cap of itvPlayerMax podcast items counts from zero on each
            ' page.
            _itvPlayerEpisodeCount = 0


            ' Set when a heading reads Search results. Together with programmeCount > 0, it
            ' triggers updateSearchHistory after the loop.
            Dim foundSearchResults As Boolean = False
            ' Set once the first '< Back' link is placed, so later headings don't add another one.
            Dim foundMoreLink As Boolean = False
            ' Makes displaySearchBox run at most once, even if several end markers appear.
            Dim foundSearchBox As Boolean = False
            Dim extraWidth As Integer = 0
            Dim foundLine As Boolean
            Dim imageCount As Integer
            Dim imgres As System.Resources.ResourceManager
            Dim programmeCount As Integer
            Dim leftInit As Integer
            Dim topInit As Integer
            Dim carouselLabel As Label
            Dim carouselImg As PictureBox
            Dim i As Integer
            Dim labelText As String
            Dim labelWidth As Integer
            Dim proglist As ArrayList
            Dim bmp As Bitmap
            Dim progInfo1 As String
            Dim advertTag As String
            Dim channelInfo As String
            Dim tb As TextBox
            Dim tb2 As TextBox
            Dim networkCount As Integer
            Dim progImg As String
            Dim sr As StreamReader
            Dim req As HttpWebRequest
            Dim resp As HttpWebResponse
            Dim ex As Exception
            Dim epg_img As PictureBox
            Dim bmp2 As Bitmap
            Dim col1, row1 As Integer
            Dim lnk As LinkLabel
            Dim moreLinkHOffset As Integer
            Dim moreLinkShift As LinkLabel
            Dim objRandom As Random
            Dim navFallback As String
            Dim navURL As String
            Dim navPlayIcons As Integer
            Dim btn As Button
            Dim lnk4 As PictureBox
            Dim col2, row2 As Integer
            Dim foundImg As Boolean
            Dim noStream As Boolean
            Dim result As String
            Dim lineBreak As Char()

            ' extraWidth widens the now/next text boxes and the programme labels. Example:
            ' touchFlo, landscape, widescreen, scaleX 1 gives (10 + 20) * 1.25 = 37.5, which
            ' rounds to 38 when stored in the Integer.
            If _options.touchFlo Then extraWidth = 10
            If landscape Then
                extraWidth = extraWidth + 20 * scaleX
                If widescreen Then
                    extraWidth = extraWidth * 1.25
                End If
            End If

            ' imageCount is the next unread index into imagelist. The header logos use the first
            ' entries before any programme thumbnail does.
            imageCount = 0
            ' leftInit and topInit form the layout cursor: each control is placed at it, then
            ' topInit moves down (or leftInit moves right in the category grid).
            leftInit = getScaledWidth(4)
            topInit = 0


            carouselImg = New PictureBox
            progInfo1 = ""
            advertTag = ""
            ' An advertisement entry counts only when it is first in proginfo. It is split at the
            ' first '|' into display text and advertTag, then removed, so index 0 becomes the
            ' first real programme and programmeCount stays in step with the thumbnails. Example:
            ' 'Watch advertisement|ad1' gives progInfo1 'Watch advertisement' and advertTag 'ad1'.
            ' Without a '|', advertTag stays empty.
            If proginfo.Count > 0 Then
                If proginfo(0).ToString.IndexOf("advertisement") > -1 Then
                    progInfo1 = proginfo(0).ToString
                    If progInfo1.IndexOf("|") > -1 Then
                        advertTag = progInfo1.Substring(progInfo1.IndexOf("|") + 1)
                        progInfo1 = progInfo1.Substring(0, progInfo1.IndexOf("|"))
                    End If
                    proginfo.RemoveAt(0)
                End If
            End If

            ' Loads bitmaps embedded under the form name plus '.Images' in the assembly named by
            ' _assemblyName. They supply channel logos, fallback icons and navigation icons.
            imgres = New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))

            ' The header logo size depends on the service, and scaleX 2 gives a larger size for
            ' high-resolution screens. In each branch the logo is the first unread imagelist
            ' entry, drawn only if its URL is already in imageURLs; the same index is used in
            ' imageCache. imageCount moves on even when the URL isn't cached, so that entry is
            ' used up either way.
            If _baseURL.StartsWith(urlITV) Then
                If scaleX = 2 Then
                    carouselImg.Size = New Size(212, 64)
                Else
                    carouselImg.Size = New Size(106, 32)
                End If
                carouselImg.Location = New Point(leftInit, topInit)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        carouselImg.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount = imageCount + 1
                End If

            ElseIf _baseURL.StartsWith(urlHighlights) Then
                If scaleX = 2 Then
                    carouselImg.Size = New Size(145, 64)
                Else
                    carouselImg.Size = New Size(70, 32)
                End If
                ' The highlights logo sits 2 pixels lower than the logos in the other branches.
                carouselImg.Location = New Point(leftInit, topInit + 2)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        carouselImg.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount = imageCount + 1
                End If
            ElseIf _baseURL.IndexOf(urlFourOnDemand) > -1 Or _baseURL.StartsWith(urlFiveOnDemand) Or _baseURL.StartsWith(urlMSNVideo) Or _baseURL.StartsWith(urlSBS) Or _baseURL.StartsWith(urlHulu) Or _baseURL.StartsWith(urlPremLeague) Or _baseURL.StartsWith("http://www.todaypda.com/") Or _baseURL.StartsWith(urlSpotify) Or (_baseURL.StartsWith(urlLiveHDTV) And _baseURL.IndexOf(urlLiveTV) = -1) Then
                ' In this group the urlSpotify logo is wider (360x70 or 180x35) than the 280x70 or
                ' 140x35 used by the others. urlFourOnDemand matches anywhere in the base URL, the
                ' others only as a prefix. urlLiveHDTV counts only when the URL is not also a live
                ' TV URL.
                If scaleX = 2 Then
                    If _baseURL.StartsWith(urlSpotify) Then
                        carouselImg.Size = New Size(360, 70)
                    Else
                        carouselImg.Size = New Size(280, 70)
                    End If
                Else
                    If _baseURL.StartsWith(urlSpotify) Then
                        carouselImg.Size = New Size(180, 35)
                    Else
                        carouselImg.Size = New Size(140, 35)
                    End If
                End If
                carouselImg.Location = New Point(leftInit, topInit)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        carouselImg.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount = imageCount + 1
                End If
            Else
                ' Any other base URL gets the standard 280x70 or 140x35 logo.
                If scaleX = 2 Then
                    carouselImg.Size = New Size(280, 70)
                Else
                    carouselImg.Size = New Size(140, 35)
                End If
                carouselImg.Location = New Point(leftInit, topInit)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        carouselImg.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount = imageCount + 1
                End If
            End If

            ' A click on the logo goes through navigateLink, like the other links built here.
            AddHandler carouselImg.Click, AddressOf navigateLink

            mypanel.Controls.Add(carouselImg)
            ' Stored on the form as the header logo. For highlights, the second header image added
            ' below is not stored there.
            _headerLogo = carouselImg
            carouselImg.BringToFront()

            ' These services get no second header image. The empty branch only keeps them out of
            ' the highlights case.
            If _baseURL.StartsWith(urlITV) _
                    Or _baseURL.StartsWith(urlFourOnDemand) _
                    Or _baseURL.StartsWith(urlFiveOnDemand) _
                    Or _baseURL.StartsWith(urlMSNVideo) _
                    Or _baseURL.StartsWith(urlSBS) _
                    Or _baseURL.StartsWith(urlHulu) _
                    Or _baseURL.StartsWith(urlPremLeague) _
                    Or _baseURL.StartsWith(urlSpotify) _
                    Or (_baseURL.StartsWith(urlLiveHDTV) And _baseURL.IndexOf(urlLiveTV) = -1) Then

            ElseIf _baseURL.StartsWith(urlHighlights) Then
                ' Highlights pages show a second header image 74 units to the right of the first
                ' (148 pixels at scaleX 2), and it takes the next imagelist entry.
                carouselImg = New PictureBox
                If scaleX = 2 Then
                    carouselImg.Size = New Size(300, 70)
                Else
                    carouselImg.Size = New Size(150, 35)
                End If
                carouselImg.Location = New Point(leftInit + 74 * scaleX, topInit)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        carouselImg.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount = imageCount + 1
                End If

                AddHandler carouselImg.Click, AddressOf navigateLink

                mypanel.Controls.Add(carouselImg)
                carouselImg.BringToFront()
            End If

            ' Content starts below a 32-unit header band, whatever height the logo has.
            topInit = topInit + 32 * scaleY

            carouselLabel = New Label

            ' Splitting on line feed alone leaves any carriage return at the end of a line. The
            ' IndexOf tests below are not affected, and extracted values are cut at quotes or
            ' tags.
            lineBreak = New Char(0) {ChrW(10)}
            strArray = myhtml.Split(lineBreak)

            ' foundLine makes sure the empty live heading is added only once.
            foundLine = False
            programmeCount = 0
            networkCount = 0
            ' navFallback records whether the latest heading mentioned TV or Radio. Radio makes
            ' iPlayer radio headings and items get skipped further down.
            navFallback = ""


            ' Each line is tested against one If/ElseIf chain, so a line triggers at most one
            ' branch. The order of the tests decides which branch wins.
            For lineCount = 0 To strArray.Length - 1

                'New line indicates end of a BBC program listing
                If strArray(lineCount).IndexOf("<p>&copy; BBC") > -1 Or strArray(lineCount).IndexOf("iPlayer Mobile - BBC") > -1 Or (strArray(lineCount).IndexOf("</ITVCatchUps>") > -1 And lineCount > strArray.Length - 10) Or strArray(lineCount).IndexOf("<footer />") > -1 Then
                    ' On live TV or radio pages, the rows come from _customLiveTVChannels or
                    ' _customLiveRadioStations rather than from the page, and they are built here
                    ' when the end marker is reached.
                    If _baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1 Then

                        proglist = New ArrayList
                        If _baseURL.IndexOf(urlLiveTV) > -1 Then
                            proglist = _customLiveTVChannels
                        Else
                            proglist = _customLiveRadioStations
                        End If
                        ' One row per channel, 54 units tall: a logo cell on the left and two text
                        ' boxes to its right.
                        For i = 0 To proglist.Count - 1
                            channelInfo = ""
                            ' When the channel already has info text, or now/next loading is off,
                            ' the row text is fixed as name|info: the first box shows the name and
                            ' the second the info. Otherwise channelInfo stays empty, both boxes
                            ' start blank, and they are queued in _customNow and _customNext.
                            If CType(proglist(i), addChannel).info <> "" Or Not (_options.loadNowNext) Then
                                channelInfo = CType(proglist(i), addChannel).name + "|" + CType(proglist(i), addChannel).info
                            Else
                                channelInfo = ""
                            End If

                            epg_img = New PictureBox
                            bmp = Nothing
                            ' Logo lookup order: first an embedded resource named by the channel's
                            ' image field, then an http URL fetched directly, and last the
                            ' 'buffering' resource if the fetch throws or the value is not a URL.
                            If imgres.GetObject(CType(proglist(i), addChannel).image) IsNot Nothing Then
                                bmp = New Bitmap(CType(imgres.GetObject(CType(proglist(i), addChannel).image), Image))
                            Else
                                ' The gray background shows through while no embedded resource
                                ' exists for the channel.
                                epg_img.BackColor = Color.Gray
                                progImg = CType(proglist(i), addChannel).image
                                If progImg.StartsWith("http") Then
                                    sr = Nothing
                                    Try
                                        'Try to load image from URL returned by BBC iPlayer
                                        req = CType(WebRequest.Create(progImg), HttpWebRequest)
                                        ' The request is synchronous, so rendering waits for each
                                        ' remote logo in turn.
                                        resp = CType(req.GetResponse(), HttpWebResponse)
                                        sr = New StreamReader(resp.GetResponseStream())
                                        ' The bitmap is decoded straight from the response stream.
                                        bmp = New Bitmap(sr.BaseStream)
                                        sr.Close()
                                        resp.Close()
                                    Catch ex
                                        'If there was a problem loading from URL, use generic image from resx file
                                        bmp = New Bitmap(CType(imgres.GetObject("buffering"), Image))
                                    Finally
                                        If sr IsNot Nothing Then
                                            sr.Close()
                                        End If
                                    End Try
                                Else
                                    'If image not a URL, use generic image from resx file
                                    bmp = New Bitmap(CType(imgres.GetObject("buffering"), Image))
                                End If
                            End If

                            epg_img.Image = bmp
                            epg_img.SizeMode = PictureBoxSizeMode.StretchImage
                            ' Centres the 66x37 logo in an 86x48 cell. At scale 1 the left offset
                            ' is (86 - 66) / 2 = 10 and the top offset is (48 - 37) / 2 = 5.5,
                            ' before conversion to Integer.
                            epg_img.Size = New Size(66 * scaleX, 37 * scaleY)
                            epg_img.Location = New Point(leftInit + (86 * scaleX - epg_img.Width) / 2, _
                                topInit + (48 * scaleY - epg_img.Height) / 2)
                            ' The Tag carries the channel's stream value, which clickEpisode
                            ' receives through the click.
                            epg_img.Tag = CType(proglist(i), addChannel).stream


                            ' Applies only on live TV when _applicationType is Pro or Premium. A
                            ' stream without 'RTSP' whose text contains one of the listed channel
                            ' keys gets its Tag replaced by a '[live]-' value; other streams keep
                            ' theirs.
                            If _baseURL.IndexOf(urlLiveTV) > -1 And epg_img.Tag.ToString.IndexOf("RTSP") = -1 And (_applicationType = "Pro" Or _applicationType = "Premium") Then
                                If epg_img.Tag.ToString.IndexOf("bbc1") > -1 Then
                                    epg_img.Tag = "[live]-" & "BBC1_1"
                                ElseIf epg_img.Tag.ToString.IndexOf("bbc2") > -1 Then
                                    epg_img.Tag = "[live]-" & "BBC2_2"
                                ElseIf epg_img.Tag.ToString.IndexOf("bbc3") > -1 Then
                                    epg_img.Tag = "[live]-" & "BBC3_12"
                                ElseIf epg_img.Tag.ToString.IndexOf("bbc4") > -1 Then
                                    epg_img.Tag = "[live]-" & "BBC4_13"
                                End If
                            End If

                            ' Only a logo with a non-empty Tag becomes clickable.
                            If epg_img.Tag <> "" Then
                                AddHandler epg_img.Click, AddressOf clickEpisode
                            End If

                            mypanel.Controls.Add(epg_img)
                            ' Also recorded in _programmeThumbs, so a later _sectionSplit value
                            ' counts these entries too.
                            _programmeThumbs.Add(epg_img)

                            tb = New TextBox
                            ' Named from the channel name with spaces removed and upper-cased; for
                            ' example 'News 24' gives 'NEWS24'. The second box gets the same name.
                            tb.Name = CType(proglist(i), addChannel).name.ToString().Replace(" ", "").ToUpper
                            ' The box grows by extraWidth on touchFlo or landscape screens.
                            tb.Size = New Size(getScaledWidth(120) + extraWidth, 18 * scaleY)
                            tb.BorderStyle = BorderStyle.None
                            ' hideFocus is attached to GotFocus, and HideSelection hides any
                            ' selection while the box lacks focus.
                            AddHandler tb.GotFocus, AddressOf hideFocus
                            tb.HideSelection = True
                            tb.BackColor = Color.Black
                            tb.ForeColor = Color.Silver

                            ' The text before the first '|' is the channel name.
                            If channelInfo.IndexOf("|") > -1 Then

                                tb.Text = channelInfo.Substring(0, channelInfo.IndexOf("|"))

                            End If

                            tb.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                            tb.Location = New Point(leftInit + 94 * scaleX, topInit + 6 * scaleY)
                            ' Only blank rows go into _customNow, so its entries match the
                            ' channels whose now text is still to be filled.
                            If CType(proglist(i), addChannel).info = "" And _options.loadNowNext Then
                                _customNow.Add(tb)
                            End If
                            mypanel.Controls.Add(tb)

                            tb2 = New TextBox
                            tb2.Name = CType(proglist(i), addChannel).name.ToString().Replace(" ", "").ToUpper
                            tb2.Size = New Size(getScaledWidth(120) + extraWidth, 18 * scaleY)
                            tb2.BorderStyle = BorderStyle.None
                            AddHandler tb2.GotFocus, AddressOf hideFocus
                            tb2.HideSelection = True
                            tb2.BackColor = Color.Black
                            tb2.ForeColor = Color.Silver

                            ' Everything after the first '|' is the info, and it may itself
                            ' contain '|'.
                            If channelInfo.IndexOf("|") > -1 Then

                                tb2.Text = channelInfo.Substring(channelInfo.IndexOf("|") + 1)

                            End If

                            tb2.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                            ' Placed 4 units below the name box (10 units down plus the first
                            ' box's height, against 6 for the first), which forms the two-line
                            ' row.
                            tb2.Location = New Point(leftInit + 94 * scaleX, topInit + 10 * scaleY + tb.Height)
                            If CType(proglist(i), addChannel).info = "" And _options.loadNowNext Then
                                _customNext.Add(tb2)
                            End If
                            mypanel.Controls.Add(tb2)

                            ' programmeCount later decides where paging links go and whether
                            ' updateSearchHistory runs.
                            programmeCount = programmeCount + 1
                            topInit = topInit + 54 * scaleY
                        Next

                        ' With fewer than two channels, a pending advertisement gets its own row
                        ' below the list, tagged '[custom]'. With two or more channels it is not
                        ' drawn in this branch.
                        If proglist.Count < 2 Then

                            If progInfo1 <> "" Then
                                epg_img = New PictureBox
                                bmp = Nothing
                                ' The playlist icon size follows the screen scale.
                                If scaleX = 2 Then
                                    bmp = New Bitmap(CType(imgres.GetObject("playlist"), Image))
                                Else
                                    bmp = New Bitmap(CType(imgres.GetObject("playlist_small"), Image))
                                End If
                                epg_img.Location = New Point(leftInit, topInit)
                                epg_img.Size = New Size(86 * scaleX, 48 * scaleY)
                                If Not (bmp Is Nothing) Then
                                    ' The icon is copied pixel by pixel into a blank 86x48
                                    ' (scaled) bitmap, 22 units across and 3 down. At scale 1,
                                    ' columns and rows 0 to 39 land at columns 22 to 61 and rows 3
                                    ' to 42, so the source icon must be at least that large.
                                    bmp2 = New Bitmap(86 * scaleX, 48 * scaleY)
                                    For col1 = 0 To 39 * scaleX
                                        For row1 = 0 To 39 * scaleY
                                            bmp2.SetPixel(col1 + 22 * scaleX, row1 + 3 * scaleY, bmp.GetPixel(col1, row1))
                                        Next
                                    Next
                                    epg_img.Image = bmp2
                                End If

                                mypanel.Controls.Add(epg_img)
                                epg_img.Tag = "[custom]"
                                _programmeThumbs.Add(epg_img)

                                ' The label gets the advertisement text and advertTag joined again
                                ' with '|'.
                                displayLabel(progInfo1 & "|" & advertTag, "", 99, leftInit, topInit, 12 * scaleX)
                                topInit = topInit + 54 * scaleY
                                ' Cleared so the advertisement is drawn only once per page.
                                progInfo1 = ""
                            End If
                        End If
                    End If

                    ' If the category grid left the cursor in the right-hand column, it moves back
                    ' to the left and down one 20-unit line.
                    If leftInit > getScaledWidth(4) Then
                        leftInit = getScaledWidth(4)
                        topInit = topInit + 20 * scaleY
                    End If

                    ' Adds a gap when paging links exist on a search page.
                    If (_hasNext Or _hasPrev) And _searchValue <> "" Then
                        topInit = topInit + 10 * scaleY
                    End If

                    ' The search box is added once, and only for BBC base URLs, the iPlayer
                    ' channel content page or urlSpotify. Its return value is added to topInit as
                    ' the height it used.
                    If foundSearchBox = False And (_baseURL.StartsWith("http://www.bbc.co.uk") Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1 Or _baseURL.StartsWith(urlSpotify)) Then
                        topInit = topInit + displaySearchBox(leftInit, topInit)
                        foundSearchBox = True
                    End If

                    ' The footer is built only while _footerLabel is Nothing. displayFooter's
                    ' return value also moves topInit down.
                    If _footerLabel Is Nothing Then
                        topInit = topInit + displayFooter(leftInit, topInit)
                    End If

                ElseIf (_baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1) And foundLine = False Then
                    ' On live pages, the first line that isn't an end marker adds one empty
                    ' 20-unit heading, and foundLine stops it repeating. The line that triggers
                    ' this is not tested against the branches below.
                    carouselLabel = New Label
                    If _baseURL.IndexOf(urlLiveTV) > -1 Then
                        carouselLabel.Text = ""
                    Else
                        carouselLabel.Text = ""
                    End If
                    carouselLabel.Size = New Size(getScaledWidth(100), 16 * scaleY)
                    carouselLabel.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                    carouselLabel.ForeColor = Color.White
                    carouselLabel.Location = New Point(leftInit, topInit)
                    mypanel.Controls.Add(carouselLabel)
                    topInit = topInit + 20 * scaleY
                    foundLine = True
                ElseIf (strArray(lineCount).IndexOf("</h2>") > -1 And strArray(lineCount).IndexOf("Last Played") = -1 And _baseURL.IndexOf(urlLiveTV) = -1 And _baseURL.IndexOf(urlLiveRadio) = -1) Or strArray(lineCount).IndexOf("<ITVCatchUps>") > -1 Then

                    ' Heading lines are a line closing an h2 (but not 'Last Played', and not on
                    ' live pages) or the opening ITV catch-up tag.
                    carouselLabel = New Label
                    labelText = ""
                    ' The catch-up tag gives a fixed heading only within the first 20 lines. Later
                    ' in the page it leaves labelText empty, and no heading is drawn.
                    If strArray(lineCount).IndexOf("<ITVCatchUps>") > -1 Then
                        If lineCount < 20 Then
                            labelText = "ITV Catch Up"
                        End If
                    Else
                        ' The heading is the content of the last tag before '</h2>'. Example:
                        ' '<h2><span>Most Popular</span></h2>' is cut to '<h2><span>Most
                        ' Popular</span>', then at the last '</' to '<h2><span>Most Popular', then
                        ' after the last '>' to 'Most Popular'.
                        labelText = strArray(lineCount).Substring(0, strArray(lineCount).IndexOf("</h2>"))
                        ' With no '<h2>' on the line, its IndexOf is -1, so any '</' on the line
                        ' triggers this cut.
                        If labelText.IndexOf("</") > -1 And labelText.IndexOf("</") > labelText.IndexOf("<h2>") Then
                            labelText = labelText.Substring(0, labelText.LastIndexOf("</"))
                        End If
                        labelText = labelText.Substring(labelText.LastIndexOf(">") + 1)
                    End If
                    ' On a search page an empty heading becomes 'Search results', and any heading
                    ' starting with those words is shortened to them, which sets
                    ' foundSearchResults.
                    If _baseURL.IndexOf("category=search") > -1 And labelText = "" Then
                        labelText = "Search results"
                    End If

                    If labelText.StartsWith("Search results") Then
                        labelText = "Search results"
                        foundSearchResults = True
                    End If

                    If labelText <> "" Then
                        ' Keeps only the part after the first ' - '; for example 'Channel -
                        ' Popular' becomes 'Popular'.
                        If labelText.IndexOf(" - ") > -1 Then
                            labelText = labelText.Substring(labelText.IndexOf(" - ") + 3)
                        End If
                        ' On urlPremLeague pages every heading is replaced.
                        If _baseURL.StartsWith(urlPremLeague) Then
                            labelText = "Premier League"
                        End If
                        ' 'Latest' is rewritten first, so the TV and Radio prefixes below are
                        ' matched in their new form. Example: 'TV Latest' becomes 'TV Recently
                        ' Added', then 'Recently Added'.
                        carouselLabel.Text = labelText.Replace("Latest", "Recently Added").Replace("No programmes found", "No programmes")
                        ' navFallback is read before the TV and Radio words are removed. If both
                        ' words appear, Radio wins because it is tested second.
                        If carouselLabel.Text.IndexOf("TV") > -1 Then
                            navFallback = "TV"
                        End If
                        If carouselLabel.Text.IndexOf("Radio") > -1 Then
                            navFallback = "Radio"
                        End If

                        carouselLabel.Text = carouselLabel.Text.Replace("TV Recently Added", "Recently Added").Replace("Popular TV", "Popular")
                        carouselLabel.Text = carouselLabel.Text.Replace("Radio Recently Added", "Recently Added").Replace("Popular Radio", "Popular")
                        carouselLabel.Text = carouselLabel.Text.Replace("More Recently Added", "Recently Added").Replace("More Most Popular", "Most Popular")
                        ' Trims only space characters, not other whitespace.
                        carouselLabel.Text = carouselLabel.Text.TrimStart(New Char(0) {ChrW(32)})
                        carouselLabel.Text = carouselLabel.Text.TrimEnd(New Char(0) {ChrW(32)})

                        ' These headings get a 6-unit gap above them, and so does a raw line with
                        ' the offsetlogo class.
                        If (carouselLabel.Text = "Most Popular" And _baseURL.IndexOf(urlBBCiPlayer) > -1) Or carouselLabel.Text = "Categories" Or carouselLabel.Text = "Select a Country" Or strArray(lineCount).IndexOf("class=" & Chr(34) & "offsetlogo" & Chr(34)) > -1 Then
                            topInit = topInit + 6 * scaleY
                        End If

                        ' Any heading starting with 'sorry', in any letter case, is shown as
                        ' 'Service Unavailable'.
                        If carouselLabel.Text.ToLower.StartsWith("sorry") Then
                            carouselLabel.Text = "Service Unavailable"
                        End If

                        ' In the mySpot application, a 'play lists' heading adds a refresh icon at
                        ' the top right. Its Tag holds the playlist URL with refresh_all=true, and
                        ' the password is passed through encryptParam.
                        If _applicationName = "mySpot" And carouselLabel.Text.ToLower = "play lists" Then
                            lnk4 = New PictureBox
                            lnk4.Name = "navicon_refresh"
                            If scaleX = 2 Then
                                lnk4.Image = New Bitmap(CType(imgres.GetObject("refresh"), Image))
                                lnk4.Size = New Size(46, 59)
                            Else
                                lnk4.Image = New Bitmap(CType(imgres.GetObject("refresh_small"), Image))
                                lnk4.Size = New Size(23, 29)
                            End If
                            lnk4.Location = New Point(getScaledWidth(199), 0)
                            lnk4.Tag = urlSpotify & "&playlists=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd) & "&refresh_all=true"
                            mypanel.Controls.Add(lnk4)
                        End If

                        ' iPlayer radio sections show no heading: topInit drops 20 here, and the
                        ' 20 added after the heading cancels it, so the next content starts where
                        ' the heading would have been.
                        If _baseURL.IndexOf(urlBBCiPlayer) > -1 And navFallback = "Radio" Then
                            topInit = topInit - 20 * scaleY
                        Else
                            ' Label width is in unscaled units: 100 by default, 140 or 180 for the
                            ' listed services, then replaced for particular messages. The last
                            ' matching rule wins.
                            labelWidth = 100
                            If _baseURL.StartsWith(urlHighlights) Or _baseURL.StartsWith(urlPremLeague) _
                                    Or _baseURL.StartsWith(urlFourOnDemand) Or _baseURL.StartsWith(urlFiveOnDemand) Or _baseURL.StartsWith(urlHulu) Then
                                labelWidth = 140
                            End If
                            If _baseURL.StartsWith(urlMSNVideo) Or _baseURL.StartsWith(urlSBS) Or _baseURL.StartsWith(urlSpotify) Or _baseURL.StartsWith(urlLiveHDTV) Then
                                labelWidth = 180
                            End If
                            'change size of "No episodes..." label to give it a bit of vertical offfset
                            If carouselLabel.Text = "Service Unavailable" Then
                                labelWidth = 140
                            End If
                            If carouselLabel.Text = "No episodes available" Then
                                labelWidth = 150
                            End If
                            If carouselLabel.Text = "Invalid username and / or password" Then
                                labelWidth = 210
                                ' This 14, and the 20 added after the label is placed, are not
                                ' scaled, unlike the other offsets.
                                topInit = topInit + 14
                            End If
                            carouselLabel.Size = New Size(getScaledWidth(labelWidth), 16 * scaleY)
                            carouselLabel.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                            carouselLabel.ForeColor = Color.White
                            carouselLabel.Location = New Point(leftInit, topInit)
                            mypanel.Controls.Add(carouselLabel)

                            If carouselLabel.Text = "No episodes available" Or carouselLabel.Text = "Invalid username and / or password" Then
                                topInit = topInit + 20
                            End If
                            'show more text and allow navigation for categories with more than 12 shows
                            If carouselLabel.Text <> "Categories" And carouselLabel.Text <> "Select a Country" And carouselLabel.Text <> "ITV Catch Up" And carouselLabel.Text <> "Service Unavailable" And carouselLabel.Text <> "Spotify" Then
                                ' The iPlayer base gets a 'More ...' link and every other base a
                                ' '< Back' link. The headings excluded just above get neither.
                                lnk = New LinkLabel
                                If _baseURL.IndexOf(urlBBCiPlayer) > -1 Then
                                    lnk.Text = "More ..."
                                Else
                                    lnk.Text = "< Back"
                                End If
                                ' Only the first '< Back' link is placed. For later ones topInit
                                ' moves up 20, which cancels the 20-unit step after the heading.
                                If foundMoreLink And lnk.Text = "< Back" Then
                                    topInit = topInit - 20 * scaleY
                                Else
                                    lnk.Size = New Size(getScaledWidth(46), 16 * scaleY)
                                    lnk.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                                    lnk.TextAlign = ContentAlignment.TopCenter
                                    lnk.ForeColor = Color.White
                                    moreLinkHOffset = 0

                                    ' Sits 70 units in from the right screen edge, on the
                                    ' heading's row. moreLinkHOffset is always 0 here.
                                    lnk.Location = New Point(screenWidth - getScaledWidth(70) + moreLinkHOffset, topInit)
                                    If _baseURL.IndexOf(urlBBCiPlayer) > -1 Then
                                        ' Only 'Recently Added' and 'Most Popular' get a target;
                                        ' other headings leave the Tag empty. 'Most Popular' also
                                        ' stores in _sectionSplit how many thumbnails come before
                                        ' this section.
                                        Select Case carouselLabel.Text
                                            Case "Recently Added"
                                                lnk.Tag = "http://www.bbc.co.uk/mobile/iplayer/tv/highlights"
                                            Case "Most Popular"
                                                _sectionSplit = _programmeThumbs.Count
                                                lnk.Tag = "http://www.bbc.co.uk/mobile/iplayer/tv/mostpopular"
                                        End Select
                                        AddHandler lnk.Click, AddressOf navigateLink
                                    Else
                                        ' Back links carry urlBBCiPlayer and use navigateBack
                                        ' instead of navigateLink.
                                        lnk.Tag = urlBBCiPlayer
                                        AddHandler lnk.Click, AddressOf navigateBack
                                    End If
                                    ' 'More ...' links are kept in _moreLinks but are not added to
                                    ' the panel here.
                                    If lnk.Text <> "More ..." Then
                                        mypanel.Controls.Add(lnk)
                                    End If
                                    _moreLinks.Add(lnk)

                                    If lnk.Text = "< Back" Then
                                        foundMoreLink = True
                                    End If

                                    ' On the TV index pages a fixed "Add to Favourites" link is placed
                                    ' near the top right.
                                    If _baseURL.IndexOf("http://www.todaypda.com/") > -1 Then
                                        ' Placed at a fixed spot 13 units down at the right edge,
                                        ' not at topInit. This base always produces a '< Back'
                                        ' link, so with the foundMoreLink check this runs once per
                                        ' page.
                                        moreLinkShift = New LinkLabel
                                        moreLinkShift.Name = "add_favourite"
                                        moreLinkShift.Location = New Point(screenWidth - getScaledWidth(102), 13 * scaleY)
                                        moreLinkShift.Size = New Size(getScaledWidth(102), 14 * scaleY)
                                        moreLinkShift.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                                        moreLinkShift.TextAlign = ContentAlignment.TopCenter
                                        moreLinkShift.ForeColor = Color.Silver
                                        moreLinkShift.Text = "Add to Favourites"
                                        mypanel.Controls.Add(moreLinkShift)
                                    End If
                                End If
                            End If
                        End If

                        ' The standard 20-unit step below every non-empty heading.
                        topInit = topInit + 20 * scaleY

                        ' A 'Spotify' heading adds a row of three 40x40 icons (80x80 at scale 2)
                        ' at 66 units down, each with a caption at 110 units. Without '&view=' in
                        ' the base URL they are play lists, top lists and settings; otherwise they
                        ' are tracks, artists and albums.
                        If labelText = "Spotify" Then
                            If _baseURL.IndexOf("&view=") = -1 Then
                                lnk4 = New PictureBox
                                lnk4.Name = "navicon_playlist"
                                If scaleX = 2 Then
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("playlist"), Image))
                                    lnk4.Size = New Size(80, 80)
                                Else
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("playlist_small"), Image))
                                    lnk4.Size = New Size(40, 40)
                                End If
                                lnk4.Location = New Point(getScaledWidth(30), 66 * scaleY)
                                ' The random rnd value, together with cache=false, gives each
                                ' build's playlist URL a different query.
                                objRandom = New Random
                                lnk4.Tag = urlSpotify & "&playlists=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd) & "&cache=false&rnd=" & objRandom.Next
                                mypanel.Controls.Add(lnk4)
                                lnk4.BringToFront()

                                carouselLabel = New Label
                                carouselLabel.Name = "navlabel_playist"
                                carouselLabel.Text = "Play lists"
                                carouselLabel.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                carouselLabel.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                carouselLabel.ForeColor = Color.Silver
                                carouselLabel.Location = New Point(leftInit + getScaledWidth(28), 110 * scaleY)
                                mypanel.Controls.Add(carouselLabel)

                                lnk4 = New PictureBox
                                lnk4.Name = "navicon_toplist"
                                If scaleX = 2 Then
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("toplist"), Image))
                                    lnk4.Size = New Size(80, 80)
                                Else
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("toplist_small"), Image))
                                    lnk4.Size = New Size(40, 40)
                                End If
                                lnk4.Location = New Point(getScaledWidth(96), 66 * scaleY)
                                lnk4.Tag = urlSpotify & "&view=toplists"
                                mypanel.Controls.Add(lnk4)
                                lnk4.BringToFront()

                                carouselLabel = New Label
                                carouselLabel.Name = "navlabel_toplist"
                                carouselLabel.Text = "Top lists"
                                carouselLabel.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                carouselLabel.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                carouselLabel.ForeColor = Color.Silver
                                carouselLabel.Location = New Point(leftInit + getScaledWidth(95), 110 * scaleY)
                                mypanel.Controls.Add(carouselLabel)

                                lnk4 = New PictureBox
                                lnk4.Name = "navicon_settings"
                                If scaleX = 2 Then
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("repeat"), Image))
                                    lnk4.Size = New Size(80, 80)
                                Else
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("repeat_small"), Image))
                                    lnk4.Size = New Size(40, 40)
                                End If
                                lnk4.Location = New Point(getScaledWidth(162), 66 * scaleY)
                                lnk4.Tag = urlSpotify & "&view=settings"
                                mypanel.Controls.Add(lnk4)
                                lnk4.BringToFront()

                                carouselLabel = New Label
                                carouselLabel.Name = "navlabel_settings"
                                carouselLabel.Text = "Settings"
                                carouselLabel.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                carouselLabel.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                carouselLabel.ForeColor = Color.Silver
                                carouselLabel.Location = New Point(leftInit + getScaledWidth(162), 110 * scaleY)
                                mypanel.Controls.Add(carouselLabel)
                                ' Moves the cursor past the 66-unit icon row.
                                topInit = topInit + 66 * scaleY
                            Else
                                lnk4 = New PictureBox
                                lnk4.Name = "navicon_track"
                                If scaleX = 2 Then
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("track"), Image))
                                    lnk4.Size = New Size(80, 80)
                                Else
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("track_small"), Image))
                                    lnk4.Size = New Size(40, 40)
                                End If
                                lnk4.Location = New Point(getScaledWidth(30), 66 * scaleY)
                                ' Each top-list icon's Tag carries the result cap, the user and
                                ' the password from _options, with the password passed through
                                ' encryptParam.
                                lnk4.Tag = urlSpotify & "&toplist_track=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                                mypanel.Controls.Add(lnk4)
                                lnk4.BringToFront()

                                carouselLabel = New Label
                                carouselLabel.Name = "navlabel_track"
                                carouselLabel.Text = "  Tracks"
                                carouselLabel.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                carouselLabel.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                carouselLabel.ForeColor = Color.Silver
                                carouselLabel.Location = New Point(leftInit + getScaledWidth(27), 110 * scaleY)
                                mypanel.Controls.Add(carouselLabel)

                                lnk4 = New PictureBox
                                lnk4.Name = "navicon_artist"
                                If scaleX = 2 Then
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("artist"), Image))
                                    lnk4.Size = New Size(80, 80)
                                Else
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("artist_small"), Image))
                                    lnk4.Size = New Size(40, 40)
                                End If
                                lnk4.Location = New Point(getScaledWidth(96), 66 * scaleY)
                                lnk4.Tag = urlSpotify & "&toplist_artist=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                                mypanel.Controls.Add(lnk4)
                                lnk4.BringToFront()

                                carouselLabel = New Label
                                carouselLabel.Name = "navlabel_artist"
                                carouselLabel.Text = "Artists"
                                carouselLabel.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                carouselLabel.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                carouselLabel.ForeColor = Color.Silver
                                carouselLabel.Location = New Point(leftInit + getScaledWidth(99), 110 * scaleY)
                                mypanel.Controls.Add(carouselLabel)

                                lnk4 = New PictureBox
                                lnk4.Name = "navicon_album"
                                If scaleX = 2 Then
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("album"), Image))
                                    lnk4.Size = New Size(80, 80)
                                Else
                                    lnk4.Image = New Bitmap(CType(imgres.GetObject("album_small"), Image))
                                    lnk4.Size = New Size(40, 40)
                                End If
                                lnk4.Location = New Point(getScaledWidth(162), 66 * scaleY)
                                lnk4.Tag = urlSpotify & "&toplist_album=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                                mypanel.Controls.Add(lnk4)
                                lnk4.BringToFront()

                                carouselLabel = New Label
                                carouselLabel.Name = "navlabel_album"
                                carouselLabel.Text = "Albums"
                                carouselLabel.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                carouselLabel.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                carouselLabel.ForeColor = Color.Silver
                                carouselLabel.Location = New Point(leftInit + getScaledWidth(163), 110 * scaleY)
                                mypanel.Controls.Add(carouselLabel)
                                topInit = topInit + 66 * scaleY
                            End If
                        ElseIf labelText = "Service Unavailable" Then
                            ' This tests labelText, which the 'sorry' rewrite does not change. The
                            ' extra line therefore appears only when the heading text itself is
                            ' 'Service Unavailable'.
                            carouselLabel = New Label
                            carouselLabel.Text = "The BBC iPlayer is currently being updated."
                            carouselLabel.Size = New Size(getScaledWidth(220), 16 * scaleY)
                            carouselLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                            carouselLabel.ForeColor = Color.Silver
                            carouselLabel.Location = New Point(leftInit, topInit)
                            mypanel.Controls.Add(carouselLabel)
                            topInit = topInit + 20 * scaleY
                        End If
                    End If

                ElseIf (strArray(lineCount).IndexOf("Next</a>") > -1 Or strArray(lineCount).IndexOf("Previous</a>") > -1) And _baseURL.IndexOf("http://www.bbc.co.uk/") > -1 Then

                    'display multiple pages links for iPlayer results

                    If strArray(lineCount).IndexOf("Next</a>") > -1 And _hasNext = False Then
                        ' Each paging link is taken once; _hasNext and _hasPrev stay set on the
                        ' form. Example: for <a href="P">Next</a> the line is cut just after
                        ' 'Next', then 9 characters past the last '<a href="', giving P">Next. The
                        ' Tag is the site root plus P, and the text is what follows the last '>',
                        ' 'Next'.
                        lnk = New LinkLabel
                        result = strArray(lineCount).Substring(0, strArray(lineCount).IndexOf("Next</a>") + 4)
                        result = result.Substring(result.LastIndexOf("<a href=" & Chr(34)) + 9)
                        lnk.Tag = "http://www.bbc.co.uk" & result.Substring(0, result.IndexOf(Chr(34)))
                        AddHandler lnk.Click, AddressOf navigateLink
                        result = result.Substring(result.LastIndexOf(">") + 1)
                        lnk.Text = result
                        lnk.Size = New Size(getScaledWidth(32), 16 * scaleY)
                        lnk.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                        lnk.ForeColor = Color.White
                        ' With no programmes yet, the link sits on the heading row 20 units up;
                        ' otherwise it goes on the current row.
                        If programmeCount = 0 Then
                            lnk.Location = New Point(leftInit + getScaledWidth(94), topInit - 20 * scaleY)
                        Else
                            lnk.Location = New Point(leftInit + getScaledWidth(114), topInit)
                        End If
                        mypanel.Controls.Add(lnk)
                        lnk.BringToFront()

                        _hasNext = True
                    End If
                    If strArray(lineCount).IndexOf("Previous</a>") > -1 And _hasPrev = False Then
                        lnk = New LinkLabel
                        ' Previous is parsed the same way, cut after its 8 letters. The text keeps
                        ' only its first 4 characters, so 'Previous' shows as 'Prev'.
                        result = strArray(lineCount).Substring(0, strArray(lineCount).IndexOf("Previous</a>") + 8)
                        result = result.Substring(result.LastIndexOf("<a href=" & Chr(34)) + 9)
                        lnk.Tag = "http://www.bbc.co.uk" & result.Substring(0, result.IndexOf(Chr(34)))
                        AddHandler lnk.Click, AddressOf navigateLink
                        result = result.Substring(result.LastIndexOf(">") + 1)
                        lnk.Text = result.Substring(0, 4)
                        lnk.Size = New Size(getScaledWidth(32), 16 * scaleY)
                        lnk.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                        lnk.ForeColor = Color.White
                        ' Previous sits 32 units to the right of Next in both positions.
                        If programmeCount = 0 Then
                            lnk.Location = New Point(leftInit + getScaledWidth(126), topInit - 20 * scaleY)
                        Else
                            lnk.Location = New Point(leftInit + getScaledWidth(146), topInit)
                        End If
                        mypanel.Controls.Add(lnk)
                        lnk.BringToFront()

                        _hasPrev = True
                    End If


                    'search for any anchor tags in the section identified in the first if statement
                ElseIf _
                    strArray(lineCount).IndexOf("href=" & Chr(34) & "/mobile/iplayer/categories/") > -1 _
                    Or strArray(lineCount).IndexOf("href=" & Chr(34) & "/mobile/iplayer/list/") > -1 _
                    Or strArray(lineCount).IndexOf("href=" & Chr(34) & "categories/") > -1 _
                    And (_baseURL.IndexOf(urlHighlights) > -1 _
                    Or _baseURL.IndexOf(urlPremLeague) > -1 _
                    Or _baseURL.IndexOf(urlITV) > -1 _
                    Or _baseURL.IndexOf(urlFourOnDemand) > -1 _
                    Or _baseURL.IndexOf(urlFiveOnDemand) > -1 _
                    Or _baseURL.IndexOf(urlMSNVideo) > -1 _
                    Or _baseURL.IndexOf(urlSBS) > -1 _
                    Or _baseURL.IndexOf(urlHulu) > -1 _
                    Or _baseURL.IndexOf(urlLiveHDTV) > -1 Or _baseURL.StartsWith("http://www.todaypda.com/")) Then

                    ' Category links. Because And binds more tightly than Or, the service list
                    ' applies only to the relative 'categories/' pattern; the two
                    ' '/mobile/iplayer/' patterns match on any base. navPlayIcons is the item
                    ' height: 14, 28 or 42 units, chosen by labelSpacing.
                    navPlayIcons = 14
                    If _options.labelSpacing = "large" Then navPlayIcons = 28
                    If _options.labelSpacing = "largest" Then navPlayIcons = 42

                    ' At scaleX 2 categories are Buttons, otherwise LinkLabels. Both get the same
                    ' text, name, size, tag and handler.
                    If scaleX = 2 Then
                        btn = New Button
                        ' The text is the anchor content before the first '</a>'. Names starting
                        ' with 'Northern' or 'Religion' are shortened, '& ' is dropped and '[amp]'
                        ' becomes '&'.
                        result = strArray(lineCount).Substring(0, strArray(lineCount).IndexOf("</a>"))
                        result = result.Substring(result.LastIndexOf(">") + 1)
                        If result.StartsWith("Northern") Then result = "N Ireland"
                        If result.StartsWith("Religion") Then result = "Religion"
                        btn.Text = result.Replace("& ", "")
                        btn.Text = btn.Text.Replace("[amp]", "&")
                        ' The name is 'category_' plus the text after removeNonAlphaStrict.
                        btn.Name = "category_" + removeNonAlphaStrict(btn.Text)
                        btn.Size = New Size(getScaledWidth(90), navPlayIcons * scaleY)
                        btn.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                        btn.ForeColor = Color.White
                        btn.Location = New Point(leftInit, topInit)

                        ' Example: for href="/mobile/iplayer/categories/comedy">Comedy</a>
                        ' everything from 9 characters past '/iplayer/' is taken. The cut at the
                        ' first quote below leaves 'categories/comedy', added after the iPlayer
                        ' root.
                        If strArray(lineCount).IndexOf("/mobile/iplayer") > -1 Then
                            btn.Tag = "http://www.bbc.co.uk/mobile/iplayer/" + strArray(lineCount).Substring(strArray(lineCount).IndexOf("/iplayer/") + 9)
                        Else
                            If _baseURL.StartsWith("http://www.todaypda.com/") Then
                                navURL = _baseURL
                                ' TV index links replace the last path segment of the base URL.
                                ' Other services add the category as a query parameter.
                                navURL = navURL.Substring(0, navURL.LastIndexOf("/"))
                                btn.Tag = navURL + "/" + strArray(lineCount).Substring(strArray(lineCount).IndexOf("categories/") + 11)
                            Else
                                ' Other services add the text starting 11 characters past
                                ' 'categories/' as a &category= value, e.g. '&category=drama' once
                                ' the cut at the quote is made.
                                btn.Tag = _baseURL & "&category=" & strArray(lineCount).Substring(strArray(lineCount).IndexOf("categories/") + 11)
                            End If
                        End If
                        ' Cut at the first double quote, which closes the href value; the tag text
                        ' must contain one after the path.
                        btn.Tag = btn.Tag.ToString.Substring(0, btn.Tag.ToString.IndexOf(Chr(34)))
                        AddHandler btn.Click, AddressOf navigateLink

                        mypanel.Controls.Add(btn)
                        _programmeCategories.Add(btn)
                    Else
                        lnk = New LinkLabel

                        result = strArray(lineCount).Substring(0, strArray(lineCount).IndexOf("</a>"))
                        result = result.Substring(result.LastIndexOf(">") + 1)
                        If result.StartsWith("Northern") Then result = "N Ireland"
                        If result.StartsWith("Religion") Then result = "Religion"
                        lnk.Text = result.Replace("& ", "")
                        lnk.Text = lnk.Text.Replace("[amp]", "&")
                        lnk.Name = "category_" + removeNonAlphaStrict(lnk.Text)
                        lnk.Size = New Size(getScaledWidth(90), navPlayIcons * scaleY)
                        lnk.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                        lnk.ForeColor = Color.White
                        lnk.Location = New Point(leftInit, topInit)
                        If strArray(lineCount).IndexOf("/mobile/iplayer") > -1 Then
                            lnk.Tag = "http://www.bbc.co.uk/mobile/iplayer/" + strArray(lineCount).Substring(strArray(lineCount).IndexOf("/iplayer/") + 9)
                        Else
                            If _baseURL.StartsWith("http://www.todaypda.com/") Then
                                navURL = _baseURL
                                navURL = navURL.Substring(0, navURL.LastIndexOf("/"))
                                lnk.Tag = navURL + "/" + strArray(lineCount).Substring(strArray(lineCount).IndexOf("categories/") + 11)
                            Else
                                lnk.Tag = _baseURL & "&category=" & strArray(lineCount).Substring(strArray(lineCount).IndexOf("categories/") + 11)
                            End If
                        End If
                        lnk.Tag = lnk.Tag.ToString.Substring(0, lnk.Tag.ToString.IndexOf(Chr(34)))
                        AddHandler lnk.Click, AddressOf navigateLink

                        mypanel.Controls.Add(lnk)
                        _programmeCategories.Add(lnk)
                    End If

                    ' Two items per row: an odd count moves 100 units right, an even count returns
                    ' to the left and steps down navPlayIcons + 2. Example: labelSpacing 'large'
                    ' puts rows 30 units apart.
                    networkCount = networkCount + 1
                    If networkCount Mod 2 = 0 Then
                        leftInit = getScaledWidth(4)
                        topInit = topInit + (navPlayIcons + 2) * scaleY
                    Else
                        leftInit = leftInit + getScaledWidth(100)
                    End If

                ElseIf (strArray(lineCount).IndexOf("<img src=") > -1 And strArray(lineCount).IndexOf("images/episode/") > -1) Or (strArray(lineCount).IndexOf("<img src=") > -1 And strArray(lineCount).IndexOf(".png") > -1 And strArray(lineCount).IndexOf("bbc_iplayer.png") = -1 And (_baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1)) Or (strArray(lineCount).IndexOf("<img src=") > -1 And (_baseURL.StartsWith(urlHighlights) Or _baseURL.StartsWith(urlPremLeague) Or _baseURL.StartsWith(urlFourOnDemand) Or _baseURL.StartsWith(urlFiveOnDemand) Or _baseURL.StartsWith(urlMSNVideo) Or _baseURL.StartsWith(urlHulu) Or _baseURL.StartsWith(urlSpotify) Or _baseURL.StartsWith(urlSBS) Or _baseURL.StartsWith(urlLiveHDTV))) Then

                    ' Thumbnail lines are episode images, non-iPlayer .png images on live pages,
                    ' or any <img> on the listed services. foundImg starts True, and the checks
                    ' below can skip the line.
                    foundImg = True

                    If _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/tv/highlights") > -1 Or _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/tv/mostpopular") > -1 Or _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/search") > -1 Or _baseURL.IndexOf("category=search") > -1 Then
                        ' On listing and search pages, an item whose next line contains
                        ' 'audio_rollover' is skipped. The bounds check keeps lineCount + 1 inside
                        ' the array.
                        If lineCount < strArray.Length - 1 Then
                            If strArray(lineCount + 1).IndexOf("audio_rollover") > -1 Then
                                foundImg = False
                            End If
                        End If
                    ElseIf _baseURL.IndexOf(urlBBCiPlayer) > -1 And navFallback = "Radio" Then
                        ' iPlayer radio items draw nothing but still use up their image and info
                        ' entries, so later items stay paired with the right data.
                        imageCount = imageCount + 1
                        programmeCount = programmeCount + 1
                        foundImg = False
                    ElseIf _baseURL.IndexOf(urlLiveTV) > -1 And _options.showBBCLiveTV = False And strArray(lineCount).IndexOf("http://static.bbc.co.uk/mobile") > -1 Then
                        foundImg = False
                    End If

                    If foundImg Then

                        ' A pending advertisement is drawn once, just before the first thumbnail
                        ' shown, tagged '[advert]-' plus advertTag.
                        If progInfo1 <> "" Then
                            epg_img = New PictureBox
                            bmp = Nothing
                            If scaleX = 2 Then
                                bmp = New Bitmap(CType(imgres.GetObject("playlist"), Image))
                            Else
                                bmp = New Bitmap(CType(imgres.GetObject("playlist_small"), Image))
                            End If
                            epg_img.Location = New Point(leftInit, topInit)
                            epg_img.Size = New Size(86 * scaleX, 48 * scaleY)
                            If Not (bmp Is Nothing) Then
                                bmp2 = New Bitmap(86 * scaleX, 48 * scaleY)
                                For col2 = 0 To 39 * scaleX
                                    For row2 = 0 To 39 * scaleY
                                        bmp2.SetPixel(col2 + 22 * scaleX, row2 + 3 * scaleY, bmp.GetPixel(col2, row2))
                                    Next
                                Next
                                epg_img.Image = bmp2
                            End If

                            mypanel.Controls.Add(epg_img)
                            epg_img.Tag = "[advert]-" & advertTag
                            _programmeThumbs.Add(epg_img)

                            displayLabel(progInfo1 & "|" & advertTag, "", 99, leftInit, topInit, 12 * scaleX)
                            topInit = topInit + 54 * scaleY
                            progInfo1 = ""
                        End If

                        progImg = ""
                        ' imagelist must have an entry at imageCount. Indexing past its end
                        ' throws, which sends the whole page to the error screen.
                        If programmeCount < proginfo.Count Then result = CType(proginfo.Item(programmeCount), String) Else result = ""
                        ' An info string containing '[nostream]' marks the thumbnail as having no
                        ' stream. A missing info entry counts as an empty string.
                        noStream = False
                        If result.IndexOf("[nostream]") > -1 Then
                            noStream = True
                        End If
                        ' displayProgrammeThumbnail places the image at the cursor and returns its
                        ' PictureBox; the code below reads its Tag.
                        epg_img = displayProgrammeThumbnail(strArray(lineCount), episodelist, imagelist, imageCount, leftInit, topInit, noStream)

                        ' How imageCount advances: a '_greyed' image is always used up. Otherwise
                        ' the count moves only when the thumbnail has a non-empty Tag, so a line
                        ' without a usable image leaves the same entry for the next line.
                        If imagelist(imageCount).ToString.IndexOf("_greyed") > -1 Then
                            imageCount = imageCount + 1
                        Else
                            If Not (epg_img.Tag Is Nothing) Then
                                progImg = epg_img.Tag.ToString
                                If progImg <> "" Then
                                    imageCount = imageCount + 1
                                End If
                            End If
                        End If

                        ' Info is shown beside the thumbnail only while proginfo still has
                        ' entries, and programmeCount advances only then.
                        If programmeCount < proginfo.Count Then
                            displayProgrammeInfo(CType(proginfo.Item(programmeCount), String), epg_img, leftInit, topInit, extraWidth)
                            programmeCount = programmeCount + 1
                        End If

                        ' Each thumbnail row is 54 units tall.
                        topInit = topInit + 54 * scaleY
                    End If
                ElseIf strArray(lineCount).IndexOf("<ItemMediaUrl>") > -1 Then
                    'itv.com images in podcast responses

                    If _itvPlayerEpisodeCount < _options.itvPlayerMax Then
                        ' Podcast items are capped at _options.itvPlayerMax per page. After the
                        ' cap these lines are ignored and no index advances. noStream is always
                        ' False here.
                        progImg = ""
                        epg_img = displayProgrammeThumbnail(strArray(lineCount), episodelist, imagelist, imageCount, leftInit, topInit, False)
                        If Not (epg_img.Tag Is Nothing) Then
                            progImg = epg_img.Tag.ToString
                            If progImg <> "" Then
                                imageCount = imageCount + 1
                            End If
                        End If

                        If programmeCount < proginfo.Count Then
                            displayProgrammeInfo(CType(proginfo.Item(programmeCount), String), epg_img, leftInit, topInit, extraWidth)
                            programmeCount = programmeCount + 1
                        End If

                        topInit = topInit + 54 * scaleY

                        _itvPlayerEpisodeCount = _itvPlayerEpisodeCount + 1
                    End If
                End If

            Next

            ' Search history is updated only when a 'Search results' heading was seen and at least
            ' one programme was counted.
            If foundSearchResults And programmeCount > 0 Then
                updateSearchHistory()
            End If

        Catch ex As Exception
            Dim errorText As String
            ' Every failure ends in one message naming _applicationName. debugmode adds the line
            ' being parsed and the full exception text.
            errorText = _applicationName + " was unable to access the content requested." + vbNewLine + vbNewLine
            If _options.debugmode Then
                ' The bounds check leaves out the line text when the failure came before the loop
                ' (lineCount -1) or after it finished (lineCount equal to the array length).
                If lineCount > -1 And lineCount < strArray.Length Then
                    errorText = errorText & "mystr(" & lineCount & "): " & strArray(lineCount) & vbNewLine & vbNewLine
                End If
                errorText = errorText + ex.ToString
            End If
            showError(errorText)
        End Try

    End Sub

End Class
