' Builds the scrolling content of the form: per-programme title and description boxes, download
' progress bars, info icons and part buttons, plus the search row and the footer. Every control is
' placed with offsets multiplied by scaleX/scaleY and added to mypanel. The layout helpers return
' the height they used, so the caller can advance its yoffset. displayProgrammeInfo calls
' displayLabel first and stacks the description below the height it returns. renderPanel then
' hands all collected controls to klist, starts Timer1 and hides mypanel, so klist does the
' drawing. Timer1 ticks drive klist's updates, and scrollToElement moves the view through
' klist.slidingY in touchFlo mode or mypanel.AutoScrollPosition otherwise.
Imports System.IO

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes the text between &lt;h3&gt; and &lt;/h3&gt; in proginfo and shows it in a bold,
    ''' borderless, silver-on-black text box on mypanel. It returns the box height so the
    ''' description can go underneath. For example,
    ''' "&lt;h3&gt;News&lt;/h3&gt;&lt;p&gt;...&lt;/p&gt;" gives "News". The Catch is empty, so any
    ''' exception makes the function return 0. An &lt;h3&gt; without a closing &lt;/h3&gt; is one
    ''' such case, because Substring is then given a length of -1.
    ''' </summary>
    Private Function displayLabel(ByVal proginfo As String, ByVal episodetag As String, ByVal defaultxoffset As Integer, ByVal xoffset As Integer, ByVal yoffset As Integer, ByVal proglabelext As Integer) As Integer
        Dim labelheight As Integer = 0
        Try

            Dim lblProgrammeInfo As New TextBox
            lblProgrammeInfo.Tag = episodetag

            ' A defaultxoffset of 99 selects a multiline box 40 * scaleY high, moved down by 4 *
            ' scaleY. The offset is then replaced by 90 for all later size and position maths.
            ' Only the single-line branch attaches hideFocus.
            If defaultxoffset = 99 Then
                Dim adTag As String = ""
                ' The tag comes from the text after the first "|". If proginfo contains
                ' "Favourites" it becomes "[custom]". Otherwise it is "[advert]-" plus everything
                ' after the pipe, so "x|abc" gives "[advert]-abc". With no pipe the tag stays
                ' empty and still replaces episodetag.
                If proginfo.IndexOf("|") > -1 Then
                    If proginfo.IndexOf("Favourites") > -1 Then
                        adTag = "[custom]"
                    Else
                        adTag = "[advert]-" + proginfo.Substring(proginfo.IndexOf("|") + 1)
                    End If
                End If
                defaultxoffset = 90
                yoffset += 4 * scaleY
                lblProgrammeInfo.Multiline = True
                lblProgrammeInfo.Size = New Size(getScaledWidth(210 - defaultxoffset) + proglabelext, 40 * scaleY)
                lblProgrammeInfo.Tag = adTag
            Else
                ' The width is the scaled width of 210 minus the offset, plus proglabelext. With
                ' offset 90 it is getScaledWidth(120) + proglabelext.
                lblProgrammeInfo.Size = New Size(getScaledWidth(210 - defaultxoffset) + proglabelext, 18 * scaleY)
                AddHandler lblProgrammeInfo.GotFocus, AddressOf Me.hideFocus
            End If
            lblProgrammeInfo.BorderStyle = BorderStyle.None
            lblProgrammeInfo.HideSelection = True
            lblProgrammeInfo.BackColor = Color.Black
            lblProgrammeInfo.ForeColor = Color.Silver

            Dim lblText As String = proginfo

            ' The box is filled and added to mypanel only when an <h3> element is present.
            If lblText.IndexOf("<h3>") > -1 Then

                lblText = lblText.Substring(lblText.IndexOf("<h3>") + 4)
                lblText = lblText.Substring(0, lblText.IndexOf("</h3>"))

                ' For base URLs containing "channel=hulu", everything up to and including the
                ' first " - " is dropped, so "Show - Episode 3" becomes "Episode 3".
                If _baseURL.IndexOf("channel=hulu") > -1 Then
                    If lblText.IndexOf(" - ") > -1 Then
                        lblText = lblText.Substring(lblText.IndexOf(" - ") + 3)
                    End If
                End If
                lblProgrammeInfo.Font = New Font("Tahoma", Me.fontSize, FontStyle.Bold)
                lblProgrammeInfo.Text = lblText.Replace("Programme unavailable", "Programme N/A").Replace(" amp ", " & ")
                ' X is xoffset plus (defaultxoffset + 4) scaled by scaleX. Y is 6 * scaleY below
                ' yoffset, which the multiline branch has already pushed down by 4 * scaleY.
                lblProgrammeInfo.Location = New Point(xoffset + (defaultxoffset + 4) * Me.scaleX, yoffset + 6 * scaleY)
                mypanel.Controls.Add(lblProgrammeInfo)
            End If

            labelheight = lblProgrammeInfo.Height
        Catch ex As Exception
        End Try
        Return labelheight
    End Function

    ''' <summary>
    ''' Lays out one programme entry to the right of its thumbnail. The title comes from
    ''' displayLabel and the description from the &lt;p&gt; element. Entries that are not live also
    ''' get an info icon, a download progress bar when matching files exist in
    ''' _options.downloadPath, and for the itv.com prefix, numbered part buttons. The thumbnail's
    ''' Tag string is copied to the created controls. Any exception is passed to showError.
    ''' </summary>
    Private Sub displayProgrammeInfo(ByVal proginfo As String, ByVal thumbnail As PictureBox, ByVal xoffset As Integer, ByVal yoffset As Integer, ByVal proglabelext As Integer)
        Try
            Dim lblText As String
            Dim tag As String = ""
            Dim defaultxoffset As Integer = 90
            ' Base URLs starting with urlSpotify pull the text column in to 54 scaled units
            ' instead of 90.
            If Me._baseURL.StartsWith(Me.urlSpotify) Then
                defaultxoffset = 54
            End If
            If Not thumbnail.Tag Is Nothing Then
                tag = thumbnail.Tag.ToString
            End If

            Dim labelheight As Integer = Me.displayLabel(proginfo, tag, defaultxoffset, xoffset, yoffset, proglabelext)


            Dim lblProgrammeDesc As New TextBox
            lblProgrammeDesc.Tag = tag
            ' Live TV and radio descriptions get a wider box (218 rather than 196, minus the
            ' offset), because the icon and progress controls are only added in the other branch.
            If _baseURL.IndexOf(urlLiveHDTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1 Then
                lblProgrammeDesc.Size = New Size(getScaledWidth(218 - defaultxoffset) + proglabelext, 18 * scaleY)
            Else
                lblProgrammeDesc.Size = New Size(getScaledWidth(196 - defaultxoffset) + proglabelext, 18 * scaleY)
            End If
            lblProgrammeDesc.BorderStyle = BorderStyle.None
            AddHandler lblProgrammeDesc.GotFocus, AddressOf Me.hideFocus
            lblProgrammeDesc.HideSelection = True
            lblProgrammeDesc.BackColor = Color.Black
            lblProgrammeDesc.ForeColor = Color.Silver

            lblText = proginfo

            If lblText.IndexOf("<p>") > -1 Then

                ' Keeps the text between <p> and </p>. A leading "[...]" prefix is cut at the
                ' first "]", so "[3]Drama" becomes "Drama". "[nostream]" markers are then removed.
                lblText = lblText.Substring(lblText.IndexOf("<p>") + 3)
                lblText = lblText.Substring(0, lblText.IndexOf("</p>"))
                If lblText.StartsWith("[") And lblText.IndexOf("]") > -1 Then
                    lblText = lblText.Substring(lblText.IndexOf("]") + 1)
                End If
                lblProgrammeDesc.Text = lblText.Replace("[nostream]", "")


                If _baseURL.IndexOf(urlLiveHDTV) > -1 Or _baseURL.IndexOf(urlLiveRadio) > -1 Then
                    lblProgrammeDesc.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
                    lblProgrammeDesc.Location = New Point(xoffset + (defaultxoffset + 4) * Me.scaleX, yoffset + 10 * scaleY + labelheight)
                Else
                    ' At fontSize 14, the description drops to 12 pt and its box is widened by 20
                    ' px.
                    If Me.fontSize = 14 Then
                        lblProgrammeDesc.Font = New Font("Tahoma", 12, FontStyle.Regular)
                        lblProgrammeDesc.Width = lblProgrammeDesc.Width + 20
                    Else
                        lblProgrammeDesc.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
                    End If

                    ' Descriptions that are not live start at defaultxoffset + 20, which leaves
                    ' room for the info icon placed at defaultxoffset + 1.
                    lblProgrammeDesc.Location = New Point(xoffset + (defaultxoffset + 20) * Me.scaleX, yoffset + 10 * scaleY + labelheight)

                    ' Images are read from the resource set named after the form plus ".Images",
                    ' in the assembly named by _assemblyName.
                    Dim resources As New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(Me._assemblyName))

                    ' A progress bar is considered only for the two URL checks here, and only when
                    ' a metadata file named after the tag exists in the download path. "episode/"
                    ' is removed from the tag to build that name.
                    If (_baseURL.StartsWith("http://www.bbc.co.uk") Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1) And File.Exists(_options.downloadPath + "\" + tag.Replace("episode/", "") + ".xml") Then

                        Dim reader As System.IO.StreamReader
                        reader = New System.IO.StreamReader(_options.downloadPath + "\" + tag.Replace("episode/", "") + ".xml")

                        Dim contents As String = reader.ReadToEnd()
                        reader.Close()

                        ' The media file name is the <title> text, plus " - " and the <subtitle>
                        ' text when the subtitle is not empty after removing "[nostream]". Both
                        ' elements must be present.
                        If contents.IndexOf("<title>") > -1 Then
                            Dim title As String = contents.Substring(contents.IndexOf("<title>") + 7)
                            title = title.Substring(0, title.IndexOf("</"))
                            If contents.IndexOf("<subtitle>") > -1 Then
                                Dim subtitle As String = contents.Substring(contents.IndexOf("<subtitle>") + 10)

                                subtitle = subtitle.Substring(0, subtitle.IndexOf("</")).Replace("[nostream]", "")

                                Dim filename As String = title
                                If subtitle <> "" Then
                                    filename = filename & " - " & subtitle
                                End If
                                Dim fInfo As FileInfo = Nothing

                                ' Extensions are tried in the order .mov, .mp4, .mp3, and the
                                ' first existing file wins.
                                If File.Exists(_options.downloadPath + "\" + filename + ".mov") Then
                                    fInfo = New FileInfo(_options.downloadPath + "\" + filename + ".mov")
                                ElseIf File.Exists(_options.downloadPath + "\" + filename + ".mp4") Then
                                    fInfo = New FileInfo(_options.downloadPath + "\" + filename + ".mp4")
                                ElseIf File.Exists(_options.downloadPath + "\" + filename + ".mp3") Then
                                    fInfo = New FileInfo(_options.downloadPath + "\" + filename + ".mp3")
                                End If

                                If fInfo IsNot Nothing AndAlso contents.IndexOf("<filesize>") > -1 Then
                                    contents = contents.Substring(contents.IndexOf("<filesize>") + 10)

                                    ' The expected size is read from <filesize>. If that text is
                                    ' not numeric, Long.Parse throws and the outer Catch reports
                                    ' it through showError.
                                    Dim fileSize As Long = Long.Parse(contents.Substring(0, contents.IndexOf("</")))

                                    ' An empty local file gets no frame and no bar.
                                    If fInfo.Length > 0 Then

                                        Dim pbProgress As New PictureBox
                                        pbProgress.Tag = tag.Replace("episode/", "")
                                        ' At scaleX 2 the frame is the 212x16 "progressbar" image.
                                        ' Otherwise it is the 106x8 "progressbar_small" image.
                                        If scaleX = 2 Then
                                            pbProgress.Size = New Size(212, 16)
                                            pbProgress.Image = New Bitmap(CType(resources.GetObject("progressbar"), Image))
                                        Else
                                            pbProgress.Size = New Size(106, 8)
                                            pbProgress.Image = New Bitmap(CType(resources.GetObject("progressbar_small"), Image))
                                        End If

                                        pbProgress.Location = New Point(xoffset + (defaultxoffset + 20) * Me.scaleX, yoffset + 26 * scaleY + labelheight - 1)

                                        ' The name includes the episode id and the frame's Y
                                        ' position, so frames for the same episode at different
                                        ' rows get different names.
                                        pbProgress.Name = "progressbar_" & tag.Replace("episode/", "") & "_" & pbProgress.Location.Y

                                        mypanel.Controls.Add(pbProgress)

                                        ' The percentage downloaded is rounded up. 512 of 2048
                                        ' bytes gives Ceiling(25.0) = 25, and 1 byte of 2048 gives
                                        ' 1, so any partly present file shows at least one step.
                                        Dim progressWidth As Integer = Math.Ceiling(fInfo.Length / fileSize * 100)
                                        If progressWidth > 0 Then
                                            Dim progressBar As New PictureBox
                                            progressBar.Name = "downloading_" + tag.Replace("episode/", "")
                                            progressBar.Tag = tag.Replace("episode/", "")
                                            ' Width is progressWidth * scaleX - 2 * (scaleX - 1).
                                            ' At 25 percent that is 25 px at scale 1 and 48 px at
                                            ' scale 2. Height is 3 * scaleY - (scaleY - 1), which
                                            ' gives 3 px or 5 px.
                                            progressBar.Size = New Size(progressWidth * scaleX - 2 * (scaleX - 1), 3 * scaleY - 1 * (scaleY - 1))
                                            progressBar.Image = New Bitmap(CType(resources.GetObject("progress"), Image))
                                            ' The fill is inset inside the frame by 3 * scaleX +
                                            ' (scaleX - 1) horizontally and 3 * scaleY vertically.
                                            ' That is 3/3 px at scale 1 and 7/6 px at scale 2.
                                            progressBar.Location = New Point(pbProgress.Location.X + 3 * Me.scaleX + 1 * (scaleX - 1), pbProgress.Location.Y + 3 * Me.scaleY)
                                            mypanel.Controls.Add(progressBar)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    Dim pbProgrammeInfo As New PictureBox
                    pbProgrammeInfo.Tag = tag
                    ' The icon carries the episode tag and routes clicks to clickInfo.
                    AddHandler pbProgrammeInfo.Click, AddressOf Me.clickInfo

                    ' When scaleX is above 1, the 32x32 "info32" image is used and placed one
                    ' scaled unit higher than the 16x16 "info" image.
                    If Me.scaleX > 1 Then
                        pbProgrammeInfo.Size = New Size(32, 32)
                        pbProgrammeInfo.Image = New Bitmap(CType(resources.GetObject("info32"), Image))
                        pbProgrammeInfo.Location = New Point(xoffset + (defaultxoffset + 1) * Me.scaleX, yoffset + 9 * scaleY + labelheight - 1)
                    Else
                        pbProgrammeInfo.Size = New Size(16, 16)
                        pbProgrammeInfo.Image = New Bitmap(CType(resources.GetObject("info"), Image))
                        pbProgrammeInfo.Location = New Point(xoffset + (defaultxoffset + 1) * Me.scaleX, yoffset + 10 * scaleY + labelheight - 1)
                    End If

                    mypanel.Controls.Add(pbProgrammeInfo)

                    ' For the itv.com prefix, the description text is cleared. Part buttons are
                    ' shown instead, one for each started 15 minutes of duration. For example, 50
                    ' minutes gives Ceiling(3.33) = 4 buttons, 100 minutes gives 7 capped to 6,
                    ' and 15 minutes or less gives 1, which shows no buttons.
                    If _baseURL.StartsWith("http://www.itv.com") Then
                        lblProgrammeDesc.Text = ""
                        ' episodeParts is declared As Object. The comparisons and the loop bound
                        ' below therefore depend on late-bound conversion of the Double that
                        ' Math.Ceiling returns.
                        Dim episodeParts As Object = Math.Ceiling(Me.getDurationInMinutes(tag) / 15)
                        If episodeParts > 1 Then
                            If episodeParts > 6 Then
                                episodeParts = 6
                            End If

                            For i As Integer = 1 To episodeParts
                                Dim pbEpisodePart As New PictureBox

                                pbEpisodePart.Name = "part" & i
                                ' The Tag holds the thumbnail PictureBox itself, not the tag
                                ' string. The name "partN" carries the part number.
                                pbEpisodePart.Tag = thumbnail

                                pbEpisodePart.Size = New Size(15, 15)

                                pbEpisodePart.Image = New Bitmap(CType(resources.GetObject("_" & i), Image))
                                Dim imgOffset As Integer = 0
                                Dim boxOffset As Integer = 0
                                Dim labelOffset As Integer = 0
                                If scaleY > 1 Then
                                    imgOffset = 10
                                    boxOffset = 4
                                    labelOffset = 5
                                End If
                                ' The buttons step 18 px apart, or 22 px plus a 10 px shift when
                                ' scaleY is above 1. For example, at scale 1 with offset 90, part
                                ' 1 sits at xoffset + 93 + 2 + 18 = xoffset + 113.
                                pbEpisodePart.Location = New Point(xoffset + (defaultxoffset + 3) * Me.scaleX + 2 + (18 + boxOffset) * i + imgOffset, yoffset + 10 * scaleY + labelheight + labelOffset)

                                AddHandler pbEpisodePart.Click, AddressOf Me.clickEpisodePart

                                mypanel.Controls.Add(pbEpisodePart)
                            Next

                        End If
                    End If
                End If
                ' The description box is added after the icons, and only when a <p> element was
                ' found.
                mypanel.Controls.Add(lblProgrammeDesc)

            End If

        Catch ex As Exception
            Me.showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Places a "Find:" label, a text box filled with _searchValue, and a Search button on one row,
    ''' 20 * scaleY below yoffset. It returns the height used, which is 40 * scaleY when nothing
    ''' throws.
    ''' </summary>
    Private Function displaySearchBox(ByVal xoffset As Integer, ByVal yoffset As Integer) As Integer
        Dim labelheight As Integer = 0
        Try
            labelheight = 20 * scaleY
            yoffset += labelheight

            Dim lblsearch As New Label()
            lblsearch.Size = New Size(getScaledWidth(34), 16 * scaleY)
            lblsearch.Text = "Find:"
            lblsearch.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            lblsearch.ForeColor = Color.White
            lblsearch.Location = New Point(xoffset + 2, yoffset)
            mypanel.Controls.Add(lblsearch)

            Dim txtsearch As New TextBox()
            txtsearch.Name = "text_search"
            txtsearch.Size = New Size(getScaledWidth(106), 16 * scaleY)
            txtsearch.Text = _searchValue
            txtsearch.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            txtsearch.Location = New Point(xoffset + getScaledWidth(36), yoffset - 3)
            AddHandler txtsearch.GotFocus, New EventHandler(AddressOf searchEntered)
            mypanel.Controls.Add(txtsearch)
            ' In touchFlo mode, a second, hidden text box is added to the form itself rather than
            ' to mypanel, and it becomes _searchBox. In the other mode the panel box does. The
            ' previous _searchBox is disposed first, so only the newest one is kept.
            If _options.touchFlo Then
                Dim txtsearchFlo As New TextBox()
                txtsearchFlo.Name = "text_search_flo"
                txtsearchFlo.Size = New Size(getScaledWidth(106), 16 * scaleY)
                txtsearchFlo.Text = _searchValue
                txtsearchFlo.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
                txtsearchFlo.Location = New Point(xoffset + getScaledWidth(36), yoffset - 3)
                AddHandler txtsearchFlo.GotFocus, New EventHandler(AddressOf searchEntered)
                Me.Controls.Add(txtsearchFlo)
                txtsearchFlo.Visible = False
                If _searchBox IsNot Nothing Then
                    _searchBox.Dispose()
                End If
                _searchBox = txtsearchFlo
            Else
                If _searchBox IsNot Nothing Then
                    _searchBox.Dispose()
                End If
                _searchBox = txtsearch
            End If

            Dim btnSearch As New Button
            btnSearch.Size = New Size(getScaledWidth(50), 22 * scaleY)
            btnSearch.BackColor = Color.Transparent
            btnSearch.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            Dim searchY As Integer = yoffset - 4
            ' If either screen dimension is 800, the button moves up 1 px and right 12 px. The
            ' shifted xoffset also moves the touchFlo image button.
            If screenWidth = 800 Or screenHeight = 800 Then
                searchY -= 1
                xoffset += 12
            End If
            btnSearch.Location = New Point(xoffset + getScaledWidth(148), searchY)
            btnSearch.Text = "Search"
            ' The button's Tag refers to the panel text box txtsearch, even in touchFlo mode.
            btnSearch.Tag = txtsearch
            AddHandler btnSearch.Click, AddressOf doSearch
            mypanel.Controls.Add(btnSearch)

            If _options.touchFlo Then
                Dim resources As New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(Me._assemblyName))

                Dim btnSearchFlo As New PictureBox
                btnSearchFlo.Name = "SearchButton"
                ' At scaleY 2 the image button is the 78x38 "search" image. Otherwise it is the
                ' 55x27 "small_search" image. Both sit in the Search button's column.
                If scaleY = 2 Then
                    btnSearchFlo.Size = New Size(78, 38)
                    btnSearchFlo.Image = New Bitmap(CType(resources.GetObject("search"), Image))
                    btnSearchFlo.Location = New Point(xoffset + getScaledWidth(152), searchY - 1)
                Else
                    btnSearchFlo.Size = New Size(55, 27)
                    btnSearchFlo.Image = New Bitmap(CType(resources.GetObject("small_search"), Image))
                    btnSearchFlo.Location = New Point(xoffset + getScaledWidth(152), searchY - 3)
                End If
                mypanel.Controls.Add(btnSearchFlo)

            End If

            labelheight += 20 * scaleY

        Catch ex As Exception
            Me.showError(ex.ToString)
        End Try
        Return labelheight
    End Function

    ''' <summary>
    ''' Adds a footer caption chosen by the base-URL prefix, then a tall spacer label below it. The
    ''' spacer is a black "." label, stored in _footerLabel, and lets the content scroll past the
    ''' last item. The spacer height is not included in the returned height.
    ''' </summary>
    Private Function displayFooter(ByVal xoffset As Integer, ByVal yoffset As Integer) As Integer
        Dim labelheight As Integer = 0
        Try
            labelheight = 10 * scaleY
            yoffset += labelheight
            ' Adds 16 px of extra space when the current HTML contains "Categories", scaleY is 2,
            ' and the URL is neither bbc.co.uk nor urlSpotify.
            If _currentHTML.IndexOf("Categories") > -1 And scaleY = 2 And _baseURL.IndexOf("bbc.co.uk") = -1 And _baseURL.IndexOf(urlSpotify) = -1 Then
                yoffset += 16
            End If

            Dim lblFooter As New Label
            lblFooter.Size = New Size(getScaledWidth(200), 16 * scaleY)
            ' The prefixes are tested in order and the first match wins. Most branches set a
            ' single-space caption.
            If _baseURL.StartsWith(urlITV) Then
                lblFooter.Text = " "
            ElseIf _baseURL.StartsWith(urlHighlights) Then
                lblFooter.Text = "Sport Highlights - hosted by YouTube"
            ElseIf _baseURL.StartsWith(urlPremLeague) Then
                lblFooter.Text = " "
            ElseIf _baseURL.StartsWith(urlFourOnDemand) Then
                lblFooter.Text = " "
            ElseIf _baseURL.StartsWith(urlFiveOnDemand) Then
                lblFooter.Text = " "
            ElseIf _baseURL.StartsWith(urlMSNVideo) Then
                lblFooter.Text = " "
            ElseIf _baseURL.StartsWith(urlSBS) Then
                lblFooter.Text = " "
            ElseIf _baseURL.StartsWith("http://www.todaypda.com/") Then
                lblFooter.Text = "Global TV Feeds"
            ElseIf _baseURL.StartsWith(urlLiveHDTV) And _baseURL.IndexOf(urlLiveTV) = -1 Then
                lblFooter.Text = "Live Digital TV Feeds (UK only)"
            ElseIf _baseURL.StartsWith(urlSpotify) Then
                ' For urlSpotify, a multiline dim-gray notice box 60 * scaleY high is added
                ' instead, and yoffset moves down 44 * scaleY. lblFooter is not added, and the
                ' returned height is not increased.
                Dim lblFooter2 As New TextBox
                lblFooter2.Text = "This application implements Spotify® Core but is not endorsed, certified or otherwise approved by Spotify. The term Spotify is a registered trade mark of the Spotify Group."
                lblFooter2.Size = New Size(getScaledWidth(220), 60 * scaleY)
                lblFooter2.AcceptsReturn = True
                lblFooter2.Multiline = True
                lblFooter2.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
                lblFooter2.ForeColor = Color.DimGray
                lblFooter2.Location = New Point(xoffset + getScaledWidth(2), yoffset + 12)
                mypanel.Controls.Add(lblFooter2)
                yoffset += 44 * scaleY
            Else
                lblFooter.Text = " "
            End If
            If Not _baseURL.StartsWith(urlSpotify) Then
                lblFooter.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
                lblFooter.ForeColor = Color.White
                lblFooter.Location = New Point(xoffset + getScaledWidth(2), yoffset)
                mypanel.Controls.Add(lblFooter)
                labelheight += 10 * scaleY
                yoffset += 10 * scaleY

                If lblFooter.Text = "iPlayer Mobile - BBC © 2010" And _options.touchFlo Then
                    labelheight += 40 * scaleY
                    yoffset += 40 * scaleY
                End If
            End If

            lblFooter = New Label

            Dim add As Integer = 0
            ' The spacer is 100 * scaleY high, or 180 * scaleY when screenHeight is above 640. At
            ' scaleY 2 on a tall screen that is 360 px.
            If screenHeight > 640 Then add = 80
            lblFooter.Size = New Size(getScaledWidth(10), (100 + add) * scaleY)
            lblFooter.Text = "."
            lblFooter.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            lblFooter.ForeColor = Color.Black

            lblFooter.Location = New Point(xoffset + getScaledWidth(2), yoffset)
            mypanel.Controls.Add(lblFooter)
            Me._footerLabel = lblFooter
        Catch ex As Exception
            Me.showError(ex.ToString)
        End Try
        Return labelheight
    End Function


    ''' <summary>
    ''' Rebuilds klist from mypanel. It clears the old highlights and items, then wraps every
    ''' control except Panels and the named background and frame controls in one Scroller.KItem. The
    ''' KItem's height is the lowest bottom edge among them. PreRender must follow the totalHeight
    ''' assignment. Afterwards Timer1 runs, mypanel is hidden, contentLoaded is set and the form is
    ''' invalidated, so klist does the drawing.
    ''' </summary>
    Private Sub renderPanel()
        Try
            Me.klist.prevhighlight = Nothing
            Me.klist.previnfohighlight = Nothing
            Me.klist.clearItems()

            Dim maxHeight As Integer = 0

            Dim tempHighlight As Control = Nothing

            Dim items As New ArrayList

            For Each c As Control In mypanel.Controls
                If Not TypeOf c Is Panel And Not c.Name = "panelBgd" And Not c.Name = "selectionFrame" And Not c.Name = "selectionFrameSmall" And Not c.Name = "moreFrame" Then
                    items.Add(c)
                    ' maxHeight tracks the largest bottom edge. A control at Y 400 with height 30
                    ' gives 430.
                    If c.Location.Y + c.Height > maxHeight Then
                        maxHeight = c.Location.Y + c.Height
                    End If
                End If
            Next

            klist.addItem(New Scroller.KItem(maxHeight, items))

            ' totalHeight is never less than screenHeight, so a short page still fills the screen.
            If maxHeight < Me.screenHeight Then
                maxHeight = Me.screenHeight
            End If
            klist.totalHeight = maxHeight

            klist.PreRender()

            If Not Me.Timer1.Enabled Then
                Me.Timer1.Enabled = True
            End If

            mypanel.Visible = False

            Me.contentLoaded = True

            Me.Invalidate()

        Catch ex As Exception
            Me.showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Passes _highlight to klist with a colour chosen by _applicationName: light blue for "mySpot"
    ''' and magenta otherwise. It then has klist refresh the highlight and invalidates the form.
    ''' </summary>
    Private Sub updateHighlight()
        Me.klist.highlight = _highlight
        If Me._applicationName = "mySpot" Then
            Me.klist.highlightColor = Color.FromArgb(184, 214, 224)
        Else
            Me.klist.highlightColor = Color.FromArgb(237, 28, 145)
        End If
        Me.klist.updateHighlight()
        Me.Invalidate()
    End Sub

    Private Sub timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim needsRefresh As Boolean = False
        ' ScreenUpdateTick runs on every tick. Its result decides whether Refresh repaints at once
        ' below.
        needsRefresh = Me.klist.ScreenUpdateTick()

        timerCount += 1
        ' VelocUpdateTick runs on every tenth tick. The counter is reset to 0 each time, so it
        ' never grows past 10.
        If timerCount Mod 10 = 0 Then
            timerCount = 0
            Me.klist.VelocUpdateTick()
        End If

        If needsRefresh And Timer1.Enabled Then
            Me.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Scrolls so the element is visible. In touchFlo mode it computes a new klist.slidingY, where
    ''' -1 means no change. Otherwise it sets mypanel.AutoScrollPosition and records the distance
    ''' scrolled in _scrollOffset.
    ''' </summary>
    Private Sub scrollToElement(ByVal element As Object, ByVal ypos As Integer)
        Try

            If _options.touchFlo Then

                If Not _highlight Is Nothing Then

                    Dim newYPos As Integer = -1

                    ' The first thumbnail always scrolls to the very top.
                    If _programmeThumbs.Count > 0 AndAlso _highlight Is _programmeThumbs(0) Then
                        newYPos = 0
                    End If

                    If TypeOf element Is TextBox AndAlso CType(element, TextBox).Name = "text_search" Then
                        ' The search box is centred in the visible area. For example, Y 900 with
                        ' visibleHeight 400 and slidingY 100 gives 900 - 200 + 100 = 800.
                        newYPos = CType(element, TextBox).Location.Y - (Me.visibleHeight / 2) + klist.slidingY
                        If newYPos < 0 Then newYPos = 0
                    End If

                    If newYPos = -1 Then

                        ' When the highlight lies outside _slidingY to _slidingY + visibleHeight,
                        ' it is brought to about screenHeight / 2.5 from the top, with a minimum
                        ' of 0. Y 1000 with screenHeight 640 gives 1000 - 2 - 256 = 742.
                        If _highlight.Location.Y + _highlight.Height > _slidingY + visibleHeight Then
                            newYPos = _highlight.Location.Y - 2 - Math.Round(screenHeight / 2.5)
                            If newYPos < 0 Then newYPos = 0
                        ElseIf _highlight.Location.Y < _slidingY Then
                            newYPos = _highlight.Location.Y - 2 - Math.Round(screenHeight / 2.5)
                            If newYPos < 0 Then newYPos = 0
                        ElseIf ypos < 0 Then
                            newYPos = 0
                        End If

                    End If

                    If newYPos > -1 Then
                        klist.slidingY = newYPos
                        Me.Invalidate()
                    End If
                End If

            Else

                ' Only PictureBox and LinkLabel supply a height and location. Any other element
                ' scrolls toward (0,0) with height 0.
                Dim elementHeight As Integer = 0
                Dim elementLocation As New Point(0, 0)

                If TypeOf element Is PictureBox Then

                    elementHeight = CType(element, PictureBox).Height
                    elementLocation = CType(element, PictureBox).Location

                ElseIf TypeOf element Is LinkLabel Then

                    elementHeight = CType(element, LinkLabel).Height
                    elementLocation = CType(element, LinkLabel).Location

                End If

                ' Scrolling happens when the element's bottom plus a 20 px margin passes the panel
                ' height. Near the last thumbnail, with a footer present, it scrolls to the footer
                ' spacer. AutoScrollPosition reads back negative, which is why Math.Abs is
                ' applied.
                If ypos + elementHeight + 20 > mypanel.Height Then

                    If _selectionIndex > _programmeThumbs.Count - 2 And _selectionIndex > 0 And Not _footerLabel Is Nothing Then
                        mypanel.AutoScrollPosition = Me._footerLabel.Location
                        _scrollOffset = Math.Abs(mypanel.AutoScrollPosition.Y)
                    Else
                        mypanel.AutoScrollPosition = elementLocation
                        _scrollOffset = Math.Abs(mypanel.AutoScrollPosition.Y)
                    End If

                ElseIf ypos < 0 Then

                    ' Scrolling above the view on the first item, when a header logo exists,
                    ' resets to the top so the logo shows.
                    If _selectionIndex = 0 And Not _headerLogo Is Nothing Then
                        mypanel.AutoScrollPosition = New Point(0, 0)
                        _scrollOffset = 0
                    Else
                        mypanel.AutoScrollPosition = elementLocation
                        mypanel.AutoScrollPosition = elementLocation
                        _scrollOffset = Math.Abs(mypanel.AutoScrollPosition.Y)
                    End If

                End If
            End If
        Catch ex As Exception
            Me.showError(ex.ToString)
        End Try
    End Sub

End Class
