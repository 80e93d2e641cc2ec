Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Resources
Imports System.IO
Imports System.IO.Ports
Imports System.Drawing.Imaging
Imports System.Net

Partial Public Class myPlayerPPC
    Inherits Form

    ''' <summary>
    ''' Builds every control for one catalogue page on mypanel by reading the page markup one line
    ''' at a time and sorting each line through the If/ElseIf chain below. Only the first matching
    ''' branch runs for a line, so the order of the tests decides how a line is read. imagelist
    ''' gives image URLs, used in order through imageCount. proginfo gives per-episode text, indexed
    ''' by episodeCount. Both counters must move together with the thumbnails shown. Layout advances
    ''' through xoff and yoff. Any exception is caught at the end and reported through showError
    ''' instead of escaping to the caller.
    ''' </summary>
    Friend Sub parseHTML(ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)

        '__bbc parsing functions
        Dim j, yoff As Integer
        Dim programme_details As Boolean
        ' j starts at -1 and lines starts as an empty array. The Catch block can then test j
        ' against lines.Length even when the failure happens before the split, and it prints a
        ' markup line only when the loop had really reached one.
        j = -1 : Dim lines(-1) As String

        Try

            ' Keeps the markup for later use and resets the now/next control lists and the
            ' per-page episode counter, so controls from an earlier page are never gathered
            ' together with this page's.
            _currentHTML = myhtml
            _customNow = New ArrayList
            _customNext = New ArrayList
            _itvPlayerEpisodeCount = 0
            Dim searchresult_count As Boolean = False
            Dim has_back As Boolean = False
            Dim searched As Boolean = False
            ' addSpace is extra width for the channel now/next text boxes. With touchFlo on,
            ' landscape and scaleX 1, it is 10 + 20 = 30. Widescreen makes that 37.5, and storing
            ' it in an Integer rounds it to 38. With scaleX 2 it is 50, then 62.5, which rounds to
            ' the even value 62.
            Dim addSpace As Integer

            If _options.touchFlo = True Then addSpace = 10 Else addSpace = 0

            If landscape Then
                addSpace = addSpace + (20 * scaleX)
                If widescreen Then
                    addSpace = addSpace * 1.25
                End If
            End If

            Dim imageCount As Integer = 0
            ' xoff is the left margin, and it also serves as the column cursor for the two-column
            ' category grid. yoff is the vertical cursor. Each control is placed at the cursor,
            ' and yoff is then moved down by the height that control uses.
            Dim xoff As Integer = getScaledWidth(4) : yoff = 0

            Dim programme_thumb As New PictureBox
            Dim adsense3 As String = "" : Dim adsense4 As String = ""

            ' An advertisement entry, if there is one, must be first in proginfo. Its text before
            ' the first "|" becomes the caption (adsense3) and its text after the "|" becomes the
            ' tag suffix (adsense4). The entry is removed from the caller's list so that episode
            ' text is indexed from 0 again by episodeCount.
            If proginfo.Count > 0 Then
                If proginfo(0).ToString.IndexOf("advertisement") > -1 Then
                    adsense3 = proginfo(0).ToString
                    If adsense3.IndexOf("|") > -1 Then
                        adsense4 = adsense3.Substring(adsense3.IndexOf("|") + 1)
                        adsense3 = adsense3.Substring(0, adsense3.IndexOf("|"))
                    End If
                    proginfo.RemoveAt(0)
                End If
            End If

            ' Embedded images are looked up by name in the "<form name>.Images" resources of the
            ' assembly named by _assemblyName. The channel code below checks GetObject for Nothing
            ' before it uses a result.
            Dim rm As New ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

            'show logo 
            If _baseURL.StartsWith(urlITV) Then
                If scaleX = 2 Then
                    programme_thumb.Size = New Size(212, 64)
                Else
                    programme_thumb.Size = New Size(106, 32)
                End If
                programme_thumb.Location = New Point(xoff, yoff)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        programme_thumb.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount += 1
                End If
            ElseIf _baseURL.StartsWith(urlHighlights) Then
                If scaleX = 2 Then
                    programme_thumb.Size = New Size(145, 64)
                Else
                    programme_thumb.Size = New Size(70, 32)
                End If
                programme_thumb.Location = New Point(xoff, yoff + 2)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        programme_thumb.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount += 1
                End If
            ElseIf _baseURL.IndexOf(urlFourOnDemand) > -1 Or _
            _baseURL.StartsWith(urlFiveOnDemand) Or _
            _baseURL.StartsWith(urlMSNVideo) Or _
            _baseURL.StartsWith(urlSBS) Or _
            _baseURL.StartsWith(urlHulu) Or _
            _baseURL.StartsWith(urlPremLeague) Or _
            _baseURL.StartsWith("http://www.mediaguide.example/") Or _
            _baseURL.StartsWith(urlSpotify) Or _
            (_baseURL.StartsWith(urlLiveHDTV) And _baseURL.IndexOf(urlLiveTV) = -1) Then
                If scaleX = 2 Then
                    If _baseURL.StartsWith(urlSpotify) Then
                        programme_thumb.Size = New Size(360, 70)
                    Else
                        programme_thumb.Size = New Size(280, 70)
                    End If
                Else
                    If _baseURL.StartsWith(urlSpotify) Then
                        programme_thumb.Size = New Size(180, 35)
                    Else
                        programme_thumb.Size = New Size(140, 35)
                    End If
                End If
                programme_thumb.Location = New Point(xoff, yoff)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        programme_thumb.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount += 1
                End If
            Else
                ' This is the default header for sites not listed above. It uses a smaller logo
                ' with a small inset from the top-left corner. The second logo placed further down
                ' is positioned from this logo's width.
                If scaleX = 2 Then
                    programme_thumb.Size = New Size(107, 32)
                    programme_thumb.Location = New Point(xoff + 10, yoff + 12)
                Else
                    programme_thumb.Size = New Size(61, 20)
                    programme_thumb.Location = New Point(xoff + 2, yoff + 6)
                End If
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        programme_thumb.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount += 1
                End If
            End If

            ' The header logo is clickable through navigateLink. It is stored in _headerLogo so
            ' the second logo in the default branch can be placed just to its right.
            AddHandler programme_thumb.Click, AddressOf navigateLink
            Me.mypanel.Controls.Add(programme_thumb)
            _headerLogo = programme_thumb
            programme_thumb.BringToFront()

            ' The site prefixes in this test show only the single header logo, so nothing is drawn
            ' and no further imagelist entry is used. Highlights pages add a banner, and every
            ' other site adds a second logo.
            If _baseURL.StartsWith(urlITV) Or _
            _baseURL.StartsWith(urlFourOnDemand) Or _
            _baseURL.StartsWith(urlFiveOnDemand) Or _
            _baseURL.StartsWith(urlMSNVideo) Or _
            _baseURL.StartsWith(urlSBS) Or _
            _baseURL.StartsWith(urlHulu) Or _
            _baseURL.StartsWith(urlPremLeague) Or _
            _baseURL.StartsWith(urlSpotify) Or _
            (_baseURL.StartsWith(urlLiveHDTV) And _baseURL.IndexOf(urlLiveTV) = -1) Then
            ElseIf _baseURL.StartsWith(urlHighlights) Then
                programme_thumb = New PictureBox
                If scaleX = 2 Then
                    programme_thumb.Size = New Size(300, 70)
                Else
                    programme_thumb.Size = New Size(150, 35)
                End If
                ' The banner starts 74 units (times scaleX) right of the left margin. That clears
                ' the highlights header logo, which is 70 or 145 pixels wide.
                programme_thumb.Location = New Point(xoff + (74 * scaleX), yoff)
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        programme_thumb.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount += 1
                End If
                AddHandler programme_thumb.Click, AddressOf navigateLink
                Me.mypanel.Controls.Add(programme_thumb)
                programme_thumb.BringToFront()
            Else
                programme_thumb = New PictureBox
                programme_thumb.Name = "iplayer_logo"
                programme_thumb.SizeMode = PictureBoxSizeMode.StretchImage
                If scaleX = 2 Then
                    programme_thumb.Size = New Size(99, 32)
                    ' The second logo sits just right of the header logo. At scaleX 1 with a
                    ' 61-pixel header logo, x is getScaledWidth(4) + 61 + 12.
                    programme_thumb.Location = New Point(xoff + _headerLogo.Width + 28, yoff + 15)
                Else
                    programme_thumb.Size = New Size(78, 28)
                    programme_thumb.Location = New Point(xoff + _headerLogo.Width + 12, yoff + 5)
                End If
                If imageCount < imagelist.Count Then
                    If imageURLs.IndexOf(imagelist(imageCount).ToString) > -1 Then
                        programme_thumb.Image = imageCache(imageURLs.IndexOf(imagelist(imageCount).ToString))
                    End If
                    imageCount += 1
                End If

                ' Only at scaleX 2 is the logo copied into a new Bitmap and recoloured before
                ' display. Its pure white pixels are replaced by a dark vertical gradient, so the
                ' logo blends into the black background.
                If scaleX = 2 Then
                    Dim startColor As Color = Color.FromArgb(34, 34, 34)
                    Dim endColor As Color = Color.FromArgb(7, 7, 7)

                    If programme_thumb.Image Is Nothing = False Then
                        Dim b As Bitmap = New Bitmap(programme_thumb.Image)
                        Dim c As Color
                        Dim incb, incg, incr As Double
                        Dim red, green, blue As Integer
                        incr = -0.6
                        incg = -0.6
                        incb = -0.6

                        For h As Integer = 0 To b.Width - 1
                            For v As Integer = 0 To b.Height - 1
                                ' Each channel starts at 34 and falls by v/0.6, then is clamped to
                                ' 0..255. For example, row 12 gives 34 - 20 = 14, and row 30 gives
                                ' 34 - 50 = -16, which is clamped to 0. Every row below about 20
                                ' therefore becomes black.
                                red = Math.Max(Math.Min(startColor.R + Math.Round(v / incr), 255), 0)
                                green = Math.Max(Math.Min(startColor.G + Math.Round(v / incg), 255), 0)
                                blue = Math.Max(Math.Min(startColor.B + Math.Round(v / incb), 255), 0)
                                c = b.GetPixel(h, v)
                                ' ToArgb returns -1 only for opaque pure white. Pixels of any
                                ' other colour or transparency are left unchanged.
                                If c.ToArgb = -1 Then
                                    b.SetPixel(h, v, Color.FromArgb(red, green, blue))
                                End If
                            Next
                        Next
                        programme_thumb.Image = b
                    End If
                End If

                AddHandler programme_thumb.Click, AddressOf navigateLink
                Me.mypanel.Controls.Add(programme_thumb)
                programme_thumb.BringToFront()

            End If

            ' Reserves the 32-unit header band (times scaleY) before any page content is placed.
            yoff += (32 * scaleY)

            Dim p As New Label
            ' The markup is split on line feeds only, so a carriage return can remain at the end
            ' of each line. Every test below uses IndexOf, so that trailing character does not
            ' affect matching.
            lines = myhtml.Split(Microsoft.VisualBasic.ControlChars.Lf)
            programme_details = False
            ' episodeCount both indexes proginfo and counts the rows drawn. index counts category
            ' links to lay out the two-column grid. selectedChannel remembers the last heading
            ' that mentioned TV or Radio, and later lines depend on it.
            Dim episodeCount As Integer = 0 'num of programme eps
            Dim index As Integer = 0
            Dim selectedChannel As String = ""

            For j = 0 To lines.Length - 1
                'go through each element
                If lines(j).IndexOf("<p>&copy; BBC") > -1 Or _
                        lines(j).IndexOf("iPlayer Mobile - BBC") > -1 Or _
                        (lines(j).IndexOf("</ITVCatchUps>") > -1 And j > lines.Length - 10) Or _
                        lines(j).IndexOf("<footer />") > -1 Then

                    ' On live TV or radio pages, the channel rows are built from the stored custom
                    ' channel lists, not from the markup. Each row gets a logo, a bold name box
                    ' and a box for the programme information below it.
                    If _baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1 Then

                        Dim myChannels As New ArrayList
                        If _baseURL.IndexOf(urlLiveTV) > -1 Then
                            myChannels = _customLiveTVChannels
                        Else
                            myChannels = _customLiveRadioStations
                        End If

                        For i As Integer = 0 To myChannels.Count - 1

                            Dim next_channel As String = ""
                            ' When a channel has info text, or now/next loading is off, the row
                            ' text is "name|info". Otherwise the text is empty, and the two boxes
                            ' are left blank and kept in _customNow and _customNext.
                            If (Not CType(myChannels(i), addChannel).info = "") Or _options.loadNowNext = False Then
                                next_channel = CType(myChannels(i), addChannel).name & "|" & CType(myChannels(i), addChannel).info
                            Else
                                next_channel = ""
                            End If

                            programme_thumb = New PictureBox
                            Dim img As Bitmap = Nothing
                            ' The channel logo is taken from the embedded resources by the
                            ' channel's image name. If there is none and the name is an http URL,
                            ' the logo is downloaded. Any download failure is ignored, which
                            ' leaves a gray box with no image.
                            If rm.GetObject(CType(myChannels(i), addChannel).image) Is Nothing = False Then
                                img = New Bitmap(CType(rm.GetObject(CType(myChannels(i), addChannel).image), Image))
                            Else
                                programme_thumb.BackColor = Color.Gray
                                Dim imgurl As String = CType(myChannels(i), addChannel).image
                                If imgurl.StartsWith("http") Then
                                    Dim sr As StreamReader = Nothing
                                    Try
                                        Dim req As HttpWebRequest
                                        Dim resp As HttpWebResponse
                                        req = DirectCast(WebRequest.Create(imgurl), HttpWebRequest)
                                        resp = DirectCast(req.GetResponse(), HttpWebResponse)
                                        sr = New StreamReader(resp.GetResponseStream())
                                        img = New Bitmap(sr.BaseStream)
                                        sr.Close()
                                        resp.Close()
                                    Catch ex As Exception
                                    Finally
                                        If Not sr Is Nothing Then sr.Close()
                                    End Try
                                End If
                            End If
                            programme_thumb.Image = img
                            programme_thumb.SizeMode = PictureBoxSizeMode.StretchImage
                            programme_thumb.Size = New Size(66 * scaleX, 37 * scaleY)
                            ' Centres the 66x37 logo in an 86x48 cell. At scale 1 this gives x
                            ' offset (86 - 66) / 2 = 10 and y offset (48 - 37) / 2 = 5.5. The y
                            ' value is rounded when converted to Integer for the Point.
                            programme_thumb.Location = New Point(xoff + ((86 * scaleX - programme_thumb.Width) / 2), yoff + ((48 * scaleY - programme_thumb.Height) / 2))
                            programme_thumb.Tag = CType(myChannels(i), addChannel).stream
                            ' Only channels with a non-empty stream tag get a click handler, so
                            ' logos without a stream cannot be clicked.
                            If programme_thumb.Tag <> "" Then
                                AddHandler programme_thumb.Click, AddressOf clickEpisode
                            End If
                            Me.mypanel.Controls.Add(programme_thumb)
                            _programmeThumbs.Add(programme_thumb)

                            Dim labeltxt As New TextBox
                            ' Both text boxes in a row get the same name: the channel name in
                            ' upper case with its spaces removed.
                            labeltxt.Name = CType(myChannels(i), addChannel).name.ToString.Replace(" ", "").ToUpper
                            labeltxt.Size = New Size(getScaledWidth(120) + addSpace, 18 * scaleY)
                            labeltxt.BorderStyle = BorderStyle.None
                            AddHandler labeltxt.GotFocus, AddressOf hideFocus
                            labeltxt.HideSelection = True
                            labeltxt.BackColor = Color.Black
                            labeltxt.ForeColor = Color.Silver
                            If next_channel.IndexOf("|") > -1 Then
                                labeltxt.Text = next_channel.Substring(0, next_channel.IndexOf("|"))
                            End If
                            labeltxt.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                            labeltxt.Location = New Point(xoff + (94 * scaleX), yoff + (6 * scaleY))
                            ' Only boxes for channels with no info, while now/next loading is on,
                            ' are queued. The queue order follows the channel order.
                            If CType(myChannels(i), addChannel).info = "" And _options.loadNowNext Then _customNow.Add(labeltxt)
                            Me.mypanel.Controls.Add(labeltxt)

                            Dim labeltxt2 As New TextBox
                            labeltxt2.Name = CType(myChannels(i), addChannel).name.ToString.Replace(" ", "").ToUpper
                            labeltxt2.Size = New Size(getScaledWidth(120) + addSpace, 18 * scaleY)
                            labeltxt2.BorderStyle = BorderStyle.None
                            AddHandler labeltxt2.GotFocus, AddressOf hideFocus
                            labeltxt2.HideSelection = True
                            labeltxt2.BackColor = Color.Black
                            labeltxt2.ForeColor = Color.Silver
                            If next_channel.IndexOf("|") > -1 Then
                                labeltxt2.Text = next_channel.Substring(next_channel.IndexOf("|") + 1)
                            End If
                            labeltxt2.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                            ' The second box sits below the first box by the first box's height
                            ' plus 10 scaled units, which keeps the gap right when the font size
                            ' changes its height.
                            labeltxt2.Location = New Point(xoff + (94 * scaleX), yoff + (10 * scaleY) + labeltxt.Height)
                            If CType(myChannels(i), addChannel).info = "" And _options.loadNowNext Then _customNext.Add(labeltxt2)
                            Me.mypanel.Controls.Add(labeltxt2)

                            episodeCount += 1
                            ' Every channel row and episode row advances 54 units (times scaleY).
                            ' The cell is 48 units tall, so rows have a 6-unit gap.
                            yoff += (54 * scaleY)
                        Next
                    End If
                    ' If the category grid ended on its left-hand column, the cursor has moved
                    ' right but not down. This returns to the margin and adds a row gap before the
                    ' search box and footer.
                    If xoff > getScaledWidth(4) Then xoff = getScaledWidth(4) : yoff += (20 * scaleY)
                    If (_hasNext Or _hasPrev) And Not _searchValue = "" Then yoff += (10 * scaleY)

                    ' The search box is added at most once per page, and only for the listed site
                    ' prefixes. displaySearchBox returns the height it used, and that height is
                    ' added to yoff.
                    If searched = False And (_baseURL.StartsWith("http://www.bbc.co.uk") Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1 Or _baseURL.StartsWith(urlSpotify)) Then
                        yoff += displaySearchBox(xoff, yoff)
                        searched = True
                    End If
                    'If have no footer, show one
                    If _footerLabel Is Nothing Then yoff += displayFooter(xoff, yoff)

                ElseIf (_baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1) And programme_details = False Then
                    p = New Label
                    If _baseURL.IndexOf(urlLiveTV) > -1 Then p.Text = "Live TV" Else p.Text = "Live Radio"
                    p.Size = New Size(getScaledWidth(100), 16 * scaleY)
                    p.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                    p.ForeColor = Color.White
                    p.Location = New Point(xoff, yoff)
                    Me.mypanel.Controls.Add(p)
                    yoff += 20 * scaleY
                    programme_details = True

                ElseIf (lines(j).IndexOf("</h2>") > -1 And lines(j).IndexOf("Last Played") = -1 And _baseURL.IndexOf(urlLiveTV) = -1 And _baseURL.IndexOf(urlLiveRadio) = -1) Or lines(j).IndexOf("<ITVCatchUps>") > -1 Then

                    p = New Label
                    Dim MyStringD As String = ""
                    If lines(j).IndexOf("<ITVCatchUps>") > -1 Then
                        ' The opening catch-up tag gives a heading only within the first 20 lines.
                        ' Later, MyStringD stays empty and no heading is drawn.
                        If j < 20 Then MyStringD = "ITV Catch Up"
                    Else
                        ' Takes the text of the innermost element. For "<h2><span>Most
                        ' Popular</span></h2>", cutting before "</h2>" gives "<h2><span>Most
                        ' Popular</span>". Cutting at the last "</" then gives "<h2><span>Most
                        ' Popular", and the text after the last ">" is "Most Popular".
                        MyStringD = lines(j).Substring(0, lines(j).IndexOf("</h2>"))
                        If MyStringD.IndexOf("</") > -1 And MyStringD.IndexOf("</") > MyStringD.IndexOf("<h2>") Then MyStringD = MyStringD.Substring(0, MyStringD.LastIndexOf("</"))
                        MyStringD = MyStringD.Substring(MyStringD.LastIndexOf(">") + 1)
                    End If
                    ' A search page with an empty heading, or any heading that starts "Search
                    ' results", becomes "Search results". searchresult_count is also set, so the
                    ' search history can be updated after the loop.
                    If _baseURL.IndexOf("category=search") > -1 And MyStringD = "" Then MyStringD = "Search results"
                    If MyStringD.StartsWith("Search results") Then MyStringD = "Search results" : searchresult_count = True

                    If MyStringD <> "" Then
                        ' Keeps only the text after the first " - ". For example, "Channel - Most
                        ' Popular" becomes "Most Popular".
                        If MyStringD.IndexOf(" - ") > -1 Then MyStringD = MyStringD.Substring(MyStringD.IndexOf(" - ") + 3)
                        If _baseURL.StartsWith(urlPremLeague) Then MyStringD = "Premier League"
                        p.Text = MyStringD.Replace("Latest", "Recently Added").Replace("No programmes found", "No programmes")
                        ' selectedChannel is set before the TV and Radio prefixes are removed
                        ' below. It keeps its value for later lines until another heading changes
                        ' it.
                        If p.Text.IndexOf("TV") > -1 Then selectedChannel = "TV"
                        If p.Text.IndexOf("Radio") > -1 Then selectedChannel = "Radio"
                        p.Text = p.Text.Replace("TV Recently Added", "Recently Added").Replace("Popular TV", "Popular")
                        p.Text = p.Text.Replace("Radio Recently Added", "Recently Added").Replace("Popular Radio", "Popular")
                        p.Text = p.Text.Replace("More Recently Added", "Recently Added").Replace("More Most Popular", "Most Popular")
                        p.Text = p.Text.TrimStart(" "c).TrimEnd(" "c)

                        ' Adds a 6-unit gap (times scaleY) above the listed headings and above
                        ' headings on an offset-logo line.
                        If (p.Text = "Most Popular" And _baseURL.IndexOf(urlBBCiPlayer) > -1) Or p.Text = "Categories" Or p.Text = "Select a Country" Or lines(j).IndexOf("class=""offsetlogo""") > -1 Then yoff += (6 * scaleY)
                        If p.Text.ToLower.StartsWith("sorry") Then p.Text = "Service Unavailable"
                        ' The refresh icon's Tag holds a refresh URL with the user name and the
                        ' password run through encryptParam. No click handler is attached here.
                        If _applicationName = "mySpot" And p.Text.ToLower = "play lists" Then
                            Dim refresh As New PictureBox
                            refresh.Name = "navicon_refresh"
                            If scaleX = 2 Then
                                refresh.Image = New Bitmap(CType(rm.GetObject("refresh"), Image))
                                refresh.Size = New Size(46, 59)
                            Else
                                refresh.Image = New Bitmap(CType(rm.GetObject("refresh_small"), Image))
                                refresh.Size = New Size(23, 29)
                            End If
                            refresh.Location = New Point(getScaledWidth(199), 0)
                            refresh.Tag = urlSpotify & "&playlists=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd) & "&refresh_all=true"
                            Me.mypanel.Controls.Add(refresh)
                        End If

                        ' On iPlayer pages, radio section headings are not drawn. The -20 cancels
                        ' the +20 added after every heading, so the section takes no vertical
                        ' space. Its images are then skipped in the image branch below.
                        If _baseURL.IndexOf(urlBBCiPlayer) > -1 And selectedChannel = "Radio" Then
                            yoff += -(20 * scaleY)
                        Else

                            ' Sets the heading width from the site prefix, with wider labels for
                            ' some fixed messages. The login error message also moves down 14
                            ' pixels before it is drawn.
                            Dim lblwidth As Integer = 100
                            If _baseURL.StartsWith(urlHighlights) Or _baseURL.StartsWith(urlPremLeague) Or _baseURL.StartsWith(urlFourOnDemand) Or _baseURL.StartsWith(urlFiveOnDemand) Or _baseURL.StartsWith(urlHulu) Then lblwidth = 140
                            If _baseURL.StartsWith(urlMSNVideo) Or _baseURL.StartsWith(urlSBS) Or _baseURL.StartsWith(urlSpotify) Or _baseURL.StartsWith(urlLiveHDTV) Then lblwidth = 180
                            If p.Text = "Service Unavailable" Then lblwidth = 140
                            If p.Text = "No episodes available" Then lblwidth = 150
                            If p.Text = "Invalid username and / or password" Then lblwidth = 210 : yoff += 14
                            p.Size = New Size(getScaledWidth(lblwidth), 16 * scaleY)
                            p.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                            p.ForeColor = Color.White
                            p.Location = New Point(xoff, yoff)
                            Me.mypanel.Controls.Add(p)
                            If p.Text = "No episodes available" Or p.Text = "Invalid username and / or password" Then yoff += 20
                            ' Adds a link beside every heading except the listed ones. iPlayer
                            ' pages get "More ..." and all other sites get "< Back", which goes to
                            ' urlBBCiPlayer through navigateBack.
                            If p.Text <> "Categories" And p.Text <> "Select a Country" And p.Text <> "ITV Catch Up" And p.Text <> "Service Unavailable" And p.Text <> "Spotify" Then
                                'create link to move back
                                Dim l As New LinkLabel
                                If _baseURL.IndexOf(urlBBCiPlayer) > -1 Then l.Text = "More ..." Else l.Text = "< Back" 'must be itv player
                                ' Only one "< Back" link is drawn per page. For later headings the
                                ' -20 cancels the +20 below, so the net vertical step is zero.
                                If has_back = True And l.Text = "< Back" Then
                                    yoff += -(20 * scaleY)
                                Else
                                    l.Size = New Size(getScaledWidth(46), 16 * scaleY)
                                    l.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                                    l.TextAlign = ContentAlignment.TopCenter
                                    l.ForeColor = Color.White
                                    Dim xreduce As Integer = 0
                                    l.Location = New Point(screenWidth - getScaledWidth(70) + xreduce, yoff)
                                    If _baseURL.IndexOf(urlBBCiPlayer) > -1 Then
                                        Select Case p.Text
                                            Case "Recently Added"
                                                l.Tag = "http://www.bbc.co.uk/mobile/iplayer/tv/highlights"
                                            Case "Most Popular"
                                                ' _sectionSplit records how many programme
                                                ' thumbnails came before the Most Popular section.
                                                _sectionSplit = _programmeThumbs.Count
                                                l.Tag = "http://www.bbc.co.uk/mobile/iplayer/tv/mostpopular"
                                        End Select
                                        AddHandler l.Click, AddressOf navigateLink
                                    Else
                                        l.Tag = urlBBCiPlayer
                                        AddHandler l.Click, AddressOf navigateBack
                                    End If
                                    ' "More ..." links are never placed on the panel, but every
                                    ' link made here is still added to _moreLinks.
                                    If l.Text <> "More ..." Then Me.mypanel.Controls.Add(l)
                                    _moreLinks.Add(l)
                                    If l.Text = "< Back" Then has_back = True

                                    ' On the media guide site, an "Add to Favourites" link is
                                    ' placed at a fixed position near the top right, not at the
                                    ' cursor.
                                    If _baseURL.IndexOf("http://www.mediaguide.example/") > -1 Then
                                        Dim favourite As New LinkLabel
                                        favourite.Name = "add_favourite"
                                        favourite.Location = New Point(screenWidth - getScaledWidth(102), 13 * scaleY)
                                        favourite.Size = New Size(getScaledWidth(102), 14 * scaleY)
                                        favourite.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                                        favourite.TextAlign = ContentAlignment.TopCenter
                                        favourite.ForeColor = Color.Silver
                                        favourite.Text = "Add to Favourites"
                                        Me.mypanel.Controls.Add(favourite)
                                    End If
                                End If
                            End If
                        End If

                        yoff += 20 * scaleY

                        ' The Spotify home heading adds a row of three icons with captions beneath
                        ' them. The icons sit at y 66 and the captions at y 110, in scaled units.
                        ' Without "&view=" in the URL the row is playlists, top lists and
                        ' settings. With it, the row is tracks, artists and albums.
                        If MyStringD = "Spotify" Then
                            If _baseURL.IndexOf("&view=") = -1 Then
                                'create link to move playlists 
                                Dim l As New PictureBox
                                l.Name = "navicon_playlist"
                                If scaleX = 2 Then
                                    l.Image = New Bitmap(CType(rm.GetObject("playlist"), Image))
                                    l.Size = New Size(80, 80)
                                Else
                                    l.Image = New Bitmap(CType(rm.GetObject("playlist_small"), Image))
                                    l.Size = New Size(40, 40)
                                End If
                                l.Location = New Point(getScaledWidth(30), 66 * scaleY)
                                Dim rnd As New Random
                                ' The random number and cache=false make each playlists URL
                                ' different from the previous one.
                                l.Tag = urlSpotify & "&playlists=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd) & "&cache=false&rnd=" & rnd.Next
                                Me.mypanel.Controls.Add(l)
                                l.BringToFront()
                                p = New Label
                                p.Name = "navlabel_playist"
                                p.Text = "Play lists"
                                p.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                p.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                p.ForeColor = Color.Silver
                                p.Location = New Point(xoff + getScaledWidth(28), 110 * scaleY)
                                Me.mypanel.Controls.Add(p)

                                'create link to move toplists 
                                l = New PictureBox
                                l.Name = "navicon_toplist"
                                If scaleX = 2 Then
                                    l.Image = New Bitmap(CType(rm.GetObject("toplist"), Image))
                                    l.Size = New Size(80, 80)
                                Else
                                    l.Image = New Bitmap(CType(rm.GetObject("toplist_small"), Image))
                                    l.Size = New Size(40, 40)
                                End If
                                l.Location = New Point(getScaledWidth(96), 66 * scaleY)
                                l.Tag = urlSpotify & "&view=toplists"
                                Me.mypanel.Controls.Add(l)
                                l.BringToFront()
                                p = New Label
                                p.Name = "navlabel_toplist"
                                p.Text = "Top lists"
                                p.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                p.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                p.ForeColor = Color.Silver
                                p.Location = New Point(xoff + getScaledWidth(95), 110 * scaleY)
                                Me.mypanel.Controls.Add(p)

                                l = New PictureBox
                                l.Name = "navicon_settings"
                                If scaleX = 2 Then
                                    l.Image = New Bitmap(CType(rm.GetObject("repeat"), Image))
                                    l.Size = New Size(80, 80)
                                Else
                                    l.Image = New Bitmap(CType(rm.GetObject("repeat_small"), Image))
                                    l.Size = New Size(40, 40)
                                End If
                                l.Location = New Point(getScaledWidth(162), 66 * scaleY)
                                l.Tag = urlSpotify & "&view=settings"
                                Me.mypanel.Controls.Add(l)
                                l.BringToFront()
                                p = New Label
                                p.Name = "navlabel_settings"
                                p.Text = "Settings"
                                p.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                p.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                p.ForeColor = Color.Silver
                                p.Location = New Point(xoff + getScaledWidth(162), 110 * scaleY)
                                Me.mypanel.Controls.Add(p)
                                ' Moves the cursor past the icon row. The row starts at a fixed y
                                ' position, so this assumes the heading was near the top of the
                                ' page.
                                yoff += 66 * scaleY
                            Else
                                Dim l As New PictureBox
                                l.Name = "navicon_track"
                                If scaleX = 2 Then
                                    l.Image = New Bitmap(CType(rm.GetObject("track"), Image))
                                    l.Size = New Size(80, 80)
                                Else
                                    l.Image = New Bitmap(CType(rm.GetObject("track_small"), Image))
                                    l.Size = New Size(40, 40)
                                End If
                                l.Location = New Point(getScaledWidth(30), 66 * scaleY)
                                l.Tag = urlSpotify & "&toplist_track=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                                Me.mypanel.Controls.Add(l)
                                l.BringToFront()
                                p = New Label
                                p.Name = "navlabel_track"
                                p.Text = "  Tracks"
                                p.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                p.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                p.ForeColor = Color.Silver
                                p.Location = New Point(xoff + getScaledWidth(27), 110 * scaleY)
                                Me.mypanel.Controls.Add(p)

                                l = New PictureBox
                                l.Name = "navicon_artist"
                                If scaleX = 2 Then
                                    l.Image = New Bitmap(CType(rm.GetObject("artist"), Image))
                                    l.Size = New Size(80, 80)
                                Else
                                    l.Image = New Bitmap(CType(rm.GetObject("artist_small"), Image))
                                    l.Size = New Size(40, 40)
                                End If
                                l.Location = New Point(getScaledWidth(96), 66 * scaleY)
                                l.Tag = urlSpotify & "&toplist_artist=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                                Me.mypanel.Controls.Add(l)
                                l.BringToFront()
                                p = New Label
                                p.Name = "navlabel_artist"
                                p.Text = "Artists"
                                p.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                p.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                p.ForeColor = Color.Silver
                                p.Location = New Point(xoff + getScaledWidth(99), 110 * scaleY)
                                Me.mypanel.Controls.Add(p)

                                l = New PictureBox
                                l.Name = "navicon_album"
                                If scaleX = 2 Then
                                    l.Image = New Bitmap(CType(rm.GetObject("album"), Image))
                                    l.Size = New Size(80, 80)
                                Else
                                    l.Image = New Bitmap(CType(rm.GetObject("album_small"), Image))
                                    l.Size = New Size(40, 40)
                                End If
                                l.Location = New Point(getScaledWidth(162), 66 * scaleY)
                                l.Tag = urlSpotify & "&toplist_album=[list]&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                                Me.mypanel.Controls.Add(l)
                                l.BringToFront()
                                p = New Label
                                p.Name = "navlabel_album"
                                p.Text = "Albums"
                                p.Size = New Size(getScaledWidth(140), 16 * scaleY)
                                p.Font = New Font("Tahoma", 7, FontStyle.Regular)
                                p.ForeColor = Color.Silver
                                p.Location = New Point(xoff + getScaledWidth(163), 110 * scaleY)
                                Me.mypanel.Controls.Add(p)

                                yoff += 66 * scaleY
                            End If
                        ElseIf MyStringD = "Service Unavailable" Then
                            p = New Label
                            p.Text = "The BBC iPlayer is currently being updated."
                            p.Size = New Size(getScaledWidth(220), 16 * scaleY)
                            p.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                            p.ForeColor = Color.Silver
                            p.Location = New Point(xoff, yoff)
                            Me.mypanel.Controls.Add(p)
                            yoff += 20 * scaleY
                        End If
                    End If

                ElseIf (lines(j).IndexOf("Next</a>") > -1 Or lines(j).IndexOf("Previous</a>") > -1) And _baseURL.IndexOf("http://www.bbc.co.uk/") > -1 Then
                    'this is pagination links

                    If lines(j).IndexOf("Next</a>") > -1 And _hasNext = False Then
                        p = New LinkLabel
                        ' For '<a href="/list?page=2">Next</a>', the text up to and including
                        ' "Next" is taken first. The text after the last '<a href="' is then
                        ' '/list?page=2">Next'. The Tag becomes the site root plus '/list?page=2',
                        ' and the link text is "Next".
                        Dim MyStringA As String = lines(j).Substring(0, lines(j).IndexOf("Next</a>") + 4)
                        MyStringA = MyStringA.Substring(MyStringA.LastIndexOf("<a href=""") + 9)
                        p.Tag = "http://www.bbc.co.uk" & MyStringA.Substring(0, MyStringA.IndexOf(""""))
                        AddHandler p.Click, AddressOf navigateLink
                        MyStringA = MyStringA.Substring(MyStringA.LastIndexOf(">") + 1)
                        p.Text = MyStringA
                        p.Size = New Size(getScaledWidth(32), 16 * scaleY)
                        p.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                        p.ForeColor = Color.White
                        ' With no episode rows yet, the link goes up 20 units onto the heading
                        ' row. Otherwise it is placed at the current cursor.
                        If episodeCount = 0 Then
                            p.Location = New Point(xoff + getScaledWidth(94), yoff - (20 * scaleY))
                        Else
                            p.Location = New Point(xoff + getScaledWidth(114), yoff)
                        End If
                        Me.mypanel.Controls.Add(p)
                        p.BringToFront()
                        _hasNext = True
                    End If

                    If lines(j).IndexOf("Previous</a>") > -1 And _hasPrev = False Then
                        p = New LinkLabel
                        Dim MyStringA As String = lines(j).Substring(0, lines(j).IndexOf("Previous</a>") + 8)
                        MyStringA = MyStringA.Substring(MyStringA.LastIndexOf("<a href=""") + 9)
                        p.Tag = "http://www.bbc.co.uk" & MyStringA.Substring(0, MyStringA.IndexOf(""""))
                        AddHandler p.Click, AddressOf navigateLink
                        MyStringA = MyStringA.Substring(MyStringA.LastIndexOf(">") + 1)
                        ' Only the first four characters of the Previous link text are shown, so
                        ' the link fits its 32-unit width.
                        p.Text = MyStringA.Substring(0, 4)
                        p.Size = New Size(getScaledWidth(32), 16 * scaleY)
                        p.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                        p.ForeColor = Color.White
                        If episodeCount = 0 Then
                            p.Location = New Point(xoff + getScaledWidth(126), yoff - (20 * scaleY))
                        Else
                            p.Location = New Point(xoff + getScaledWidth(146), yoff)
                        End If
                        Me.mypanel.Controls.Add(p)
                        p.BringToFront()
                        _hasPrev = True
                    End If

                ElseIf lines(j).IndexOf("href=""/mobile/iplayer/categories/") > -1 Or _
                        lines(j).IndexOf("href=""/mobile/iplayer/list/") > -1 Or _
                       ((lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlHighlights) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlPremLeague) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlITV) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlFourOnDemand) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlFiveOnDemand) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlMSNVideo) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlSBS) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlHulu) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.IndexOf(urlLiveHDTV) > -1) Or _
                        (lines(j).IndexOf("href=""categories/") > -1 And _baseURL.StartsWith("http://www.mediaguide.example/"))) Then

                    ' The category row height follows the labelSpacing option: 14, 28 or 42 units
                    ' before scaling.
                    Dim lblHeight As Integer = 14
                    If _options.labelSpacing = "large" Then lblHeight = 28
                    If _options.labelSpacing = "largest" Then lblHeight = 42

                    ' At scaleX 2 the categories are Buttons, and otherwise they are LinkLabels.
                    ' Text, name, Tag and grid placement follow the same rules in both cases.
                    If scaleX = 2 Then
                        Dim b As New Button
                        Dim txt As String = lines(j).Substring(0, lines(j).IndexOf("</a>"))
                        txt = txt.Substring(txt.LastIndexOf(">") + 1)
                        ' Long category names are shortened to fit: any name starting "Northern"
                        ' becomes "N Ireland" and any name starting "Religion" becomes "Religion".
                        If txt.StartsWith("Northern") Then txt = "N Ireland"
                        If txt.StartsWith("Religion") Then txt = "Religion"
                        b.Text = txt.Replace("& ", "")
                        b.Text = b.Text.Replace("[amp]", "&")
                        b.Name = "category_" & removeNonAlphaStrict(b.Text)
                        b.Size = New Size(getScaledWidth(90), lblHeight * scaleY)
                        b.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                        b.ForeColor = Color.White
                        b.Location = New Point(xoff, yoff)
                        If lines(j).IndexOf("/mobile/iplayer") > -1 Then
                            b.Tag = "http://www.bbc.co.uk/mobile/iplayer/" & lines(j).Substring(lines(j).IndexOf("/iplayer/") + 9)
                        Else
                            If _baseURL.StartsWith("http://www.mediaguide.example/") Then
                                Dim tmpurl As String = _baseURL
                                tmpurl = tmpurl.Substring(0, tmpurl.LastIndexOf("/"))
                                b.Tag = tmpurl & "/" & lines(j).Substring(lines(j).IndexOf("categories/") + 11)
                            Else
                                b.Tag = _baseURL & "&category=" & lines(j).Substring(lines(j).IndexOf("categories/") + 11)
                            End If
                        End If
                        ' Every category Tag must contain a double quote from the href, because
                        ' the cut at that quote ends the URL.
                        b.Tag = b.Tag.ToString.Substring(0, b.Tag.ToString.IndexOf(""""))
                        AddHandler b.Click, AddressOf navigateLink
                        Me.mypanel.Controls.Add(b)
                        _programmeCategories.Add(b)
                    Else
                        'create down links to directories
                        p = New LinkLabel
                        Dim txt As String = lines(j).Substring(0, lines(j).IndexOf("</a>"))
                        txt = txt.Substring(txt.LastIndexOf(">") + 1)
                        If txt.StartsWith("Northern") Then txt = "N Ireland"
                        If txt.StartsWith("Religion") Then txt = "Religion"
                        p.Text = txt.Replace("& ", "")
                        p.Text = p.Text.Replace("[amp]", "&")
                        p.Name = "category_" & removeNonAlphaStrict(p.Text)
                        p.Size = New Size(getScaledWidth(90), lblHeight * scaleY)
                        p.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                        p.ForeColor = Color.White
                        p.Location = New Point(xoff, yoff)
                        If lines(j).IndexOf("/mobile/iplayer") > -1 Then
                            p.Tag = "http://www.bbc.co.uk/mobile/iplayer/" & lines(j).Substring(lines(j).IndexOf("/iplayer/") + 9)
                        Else
                            If _baseURL.StartsWith("http://www.mediaguide.example/") Then
                                Dim tmpurl As String = _baseURL
                                tmpurl = tmpurl.Substring(0, tmpurl.LastIndexOf("/"))
                                p.Tag = tmpurl & "/" & lines(j).Substring(lines(j).IndexOf("categories/") + 11)
                            Else
                                p.Tag = _baseURL & "&category=" & lines(j).Substring(lines(j).IndexOf("categories/") + 11)
                            End If
                        End If
                        p.Tag = p.Tag.ToString.Substring(0, p.Tag.ToString.IndexOf(""""))
                        AddHandler p.Click, AddressOf navigateLink
                        Me.mypanel.Controls.Add(p)
                        _programmeCategories.Add(p)
                    End If

                    ' Lays out two columns. An odd count moves right by 100 scaled units. An even
                    ' count returns to the margin and moves down one row, for example (14 + 2) × 2
                    ' = 32 pixels at scaleY 2 with normal spacing.
                    index += 1
                    If index Mod 2 = 0 Then
                        xoff = getScaledWidth(4)
                        yoff += (lblHeight + 2) * scaleY
                    Else
                        xoff += getScaledWidth(100)
                    End If

                    'program_thumb, logo_img, or program_image linked 
                ElseIf (lines(j).IndexOf("<img src=") > -1 And lines(j).IndexOf("images/episode/") > -1) Or _
                       (lines(j).IndexOf("<img src=") > -1 And lines(j).IndexOf(".png") > -1 And lines(j).IndexOf("bbc_iplayer.png") = -1 And _
                       (_baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1)) Or _
                      (lines(j).IndexOf("<img src=") > -1 And (_baseURL.StartsWith(urlHighlights) Or _
                       _baseURL.StartsWith(urlPremLeague) Or _
                       _baseURL.StartsWith(urlFourOnDemand) Or _
                       _baseURL.StartsWith(urlFiveOnDemand) Or _
                       _baseURL.StartsWith(urlMSNVideo) Or _
                       _baseURL.StartsWith(urlHulu) Or _
                       _baseURL.StartsWith(urlSpotify) Or _
                       _baseURL.StartsWith(urlLiveHDTV) Or _
                       _baseURL.StartsWith(urlSBS))) Then
                    Dim unfound As Boolean = True

                    ' The description character limit is passed to displayLabel for the advert
                    ' caption.
                    Const maxDescriptionChars As Integer = 99

                    ' On iPlayer highlights, most popular and search pages, an image followed by a
                    ' line containing "audio_rollover" is skipped. The first element of this
                    ' ElseIf chain that matches decides the skip rule.
                    If _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/tv/highlights") > -1 Or _
                    _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/tv/mostpopular") > -1 Or _
                    _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/search") > -1 Or _
                    _baseURL.IndexOf("category=search") > -1 Then
                        If j < lines.Length - 1 Then
                            If lines(j + 1).IndexOf("audio_rollover") > -1 Then unfound = False
                        End If
                    ElseIf _baseURL.IndexOf(urlBBCiPlayer) > -1 And selectedChannel = "Radio" Then
                        unfound = False
                        imageCount += 1
                        episodeCount += 1
                    ElseIf _baseURL.IndexOf(urlLiveTV) > -1 And _options.showBBCLiveTV = False Then
                        If lines(j).IndexOf("http://static.bbc.co.uk/mobile") > -1 Then
                            'remove beeb channels but keep graphical vars the same
                            unfound = False
                        End If
                    End If

                    If unfound Then

                        ' The advert is drawn once, before the first episode row, because adsense3
                        ' is cleared after use. The image is the embedded playlist icon.
                        If adsense3 <> "" Then
                            'show first sd playlist advertisement
                            Dim pg3 As New PictureBox
                            Dim img As Bitmap = Nothing
                            If scaleX = 2 Then
                                img = New Bitmap(CType(rm.GetObject("playlist"), Image))
                            Else
                                img = New Bitmap(CType(rm.GetObject("playlist_small"), Image))
                            End If
                            pg3.Location = New Point(xoff, yoff)
                            pg3.Size = New Size(86 * scaleX, 48 * scaleY)
                            If Not img Is Nothing Then
                                Dim pic As New Bitmap(86 * scaleX, 48 * scaleY)
                                ' Copies the icon pixel by pixel into a blank 86x48 canvas
                                ' (scaled), moved by 22 and 3 scaled units. At scale 1, icon pixel
                                ' (0,0) lands at (22,3) and pixel (39,39) lands at (61,42).
                                For n As Integer = 0 To 39 * scaleX
                                    For o As Integer = 0 To 39 * scaleY
                                        pic.SetPixel(n + (22 * scaleX), o + (3 * scaleY), img.GetPixel(n, o))
                                    Next
                                Next
                                pg3.Image = pic
                            End If
                            Me.mypanel.Controls.Add(pg3)
                            ' The "[advert]-" prefix in the Tag tells this thumbnail apart from
                            ' episode thumbnails in _programmeThumbs.
                            pg3.Tag = "[advert]-" & adsense4
                            _programmeThumbs.Add(pg3)

                            displayLabel(adsense3 & "|" & adsense4, "", maxDescriptionChars, xoff, yoff, CInt(12 * scaleX))
                            yoff += (54 * scaleY)
                            adsense3 = ""
                        End If

                        Dim pg2 As String = ""
                        ' A URL containing "_greyed" always uses up its imagelist entry. Any other
                        ' entry is used up only when the thumbnail comes back with a non-empty
                        ' Tag. imageCount must be advanced here because displayProgrammeThumbnail
                        ' is given its value.
                        Dim pg As PictureBox = displayProgrammeThumbnail(lines(j), episodelist, imagelist, imageCount, xoff, yoff)
                        If imagelist(imageCount).ToString.IndexOf("_greyed") > -1 Then
                            imageCount += 1
                        Else
                            If Not pg.Tag Is Nothing Then
                                pg2 = pg.Tag.ToString
                                If pg2 <> "" Then imageCount += 1
                            End If
                        End If
                        ' Episode text is drawn only while proginfo still has entries, so any
                        ' extra thumbnails appear with no description.
                        If episodeCount < proginfo.Count Then
                            displayProgrammeInfo(proginfo(episodeCount), pg, xoff, yoff, addSpace)
                            episodeCount += 1
                        End If
                        yoff += (54 * scaleY)
                    End If

                ElseIf lines(j).IndexOf("<ItemMediaUrl>") > -1 Then
                    ' Item media lines are capped at _options.itvPlayerMax rows per page. The
                    ' counter was reset at the start of the method.
                    If _itvPlayerEpisodeCount < _options.itvPlayerMax Then
                        Dim pg2 As String = ""
                        Dim pg As PictureBox = displayProgrammeThumbnail(lines(j), episodelist, imagelist, imageCount, xoff, yoff)
                        If Not pg.Tag Is Nothing Then
                            pg2 = pg.Tag.ToString
                            If pg2 <> "" Then imageCount += 1
                        End If
                        If episodeCount < proginfo.Count Then
                            displayProgrammeInfo(proginfo(episodeCount), pg, xoff, yoff, addSpace)
                            episodeCount += 1
                        End If
                        yoff += (54 * scaleY)
                        _itvPlayerEpisodeCount += 1
                    End If
                End If

            Next

            ' The search history is updated only when a search heading was seen and at least one
            ' episode row was drawn.
            If searchresult_count = True And episodeCount > 0 Then updateSearchHistory()

        Catch ex As Exception
            ' Users always see the generic message. Debug mode adds the markup line being
            ' processed, if the loop had started, and the full exception text.
            Dim msg As String = _applicationName & " was unable to access the content requested." & vbCrLf & vbCrLf
            If _options.debugmode Then
                If j > -1 And j < lines.Length Then
                    msg &= "mystr(" & j & "): " & lines(j) & vbCrLf & vbCrLf
                End If
                msg &= ex.ToString
            End If
            showError(msg)
        End Try
    End Sub

End Class
