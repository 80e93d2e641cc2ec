Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Environment
Imports System.Reflection

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the bold title box for one programme from the text between &lt;h3&gt; and
    ''' &lt;/h3&gt;, and returns its height so the caller can stack the description beneath it. The
    ''' box is added to the panel only when &lt;h3&gt; is present, but its height is returned either
    ''' way. If anything throws, 0 is returned.
    ''' </summary>
    Private Function displayLabel(ByVal proginfo As String, ByVal episodetag As String, ByVal defaultxoffset As Integer, ByVal xoffset As Integer, ByVal yoffset As Integer, ByVal proglabelext As Integer) As Integer

        Dim proglabelHeight As Integer = 0

        Try

            Dim li As New TextBox
            li.Tag = episodetag

            ' 99 is a marker value. The box is then laid out as if the offset were 90, moved
            ' 4*scaleY lower, made multiline and 40*scaleY tall, and its tag becomes "[advert]-"
            ' plus the text after the first "|". For example, "x|abc" gives "[advert]-abc", and
            ' text with no "|" gives an empty tag.
            If defaultxoffset = 99 Then
                Dim advert As String = ""
                If proginfo.IndexOf("|") > -1 Then
                    advert = "[advert]" & "-" & proginfo.Substring(proginfo.IndexOf("|") + 1)
                End If
                defaultxoffset = 90
                yoffset = yoffset + 4 * scaleY
                li.Multiline = True
                ' Width is the space right of the thumbnail column: with an offset of 90, that is
                ' 210-90 = 120 design units, scaled, plus proglabelext.
                li.Size = New Size(getScaledWidth(210 - defaultxoffset) + proglabelext, 40 * scaleY)
                li.Tag = advert
            Else
                li.Size = New Size(getScaledWidth(210 - defaultxoffset) + proglabelext, 18 * scaleY)
                ' Only ordinary titles get the hideFocus handler. Advert boxes do not.
                AddHandler li.GotFocus, AddressOf hideFocus
            End If
            li.BorderStyle = BorderStyle.None
            li.HideSelection = True
            li.BackColor = Color.Black
            li.ForeColor = Color.Silver

            Dim proginfoTemp As String = proginfo
            If proginfoTemp.IndexOf("<h3>") > -1 Then
                ' Takes the text after the first <h3> up to the next </h3>. If </h3> is absent,
                ' IndexOf returns -1, Substring throws, and the catch returns 0.
                proginfoTemp = proginfoTemp.Substring(proginfoTemp.IndexOf("<h3>") + 4)
                proginfoTemp = proginfoTemp.Substring(0, proginfoTemp.IndexOf("</h3>"))

                ' For the hulu channel query, only the part after the first " - " is kept: "Show -
                ' Episode 3" becomes "Episode 3".
                If _baseURL.IndexOf("channel=hulu") > -1 Then
                    If proginfoTemp.IndexOf(" - ") > -1 Then
                        proginfoTemp = proginfoTemp.Substring(proginfoTemp.IndexOf(" - ") + 3)
                    End If
                End If

                li.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                ' " amp " in the source text is shown as " & ".
                li.Text = proginfoTemp.Replace("Programme unavailable", "Programme N/A").Replace(" amp ", " & ")
                ' Starts 4 design units right of the thumbnail column. At an offset of 90 and
                ' scaleX 2, that is xoffset + 188.
                li.Location = New Point(xoffset + (defaultxoffset + 4) * scaleX, yoffset + 6 * scaleY)
                mypanel.Controls.Add(li)
            End If

            proglabelHeight = li.Height

        Catch ex As Exception
        End Try

        Return proglabelHeight

    End Function

    ''' <summary>
    ''' Builds one programme row at (xoffset, yoffset): the title through displayLabel, then a
    ''' description from &lt;p&gt;…&lt;/p&gt;. Non-live services also get an info icon, an optional
    ''' download progress bar read from a sidecar .xml, and, for one site, part buttons. Every
    ''' control carries the episode tag taken from the thumbnail's Tag. Errors go to showError.
    ''' </summary>
    Private Sub displayProgrammeInfo(ByVal proginfo As String, ByVal thumbnail As PictureBox, ByVal xoffset As Integer, ByVal yoffset As Integer, ByVal proglabelext As Integer)
        Try

            Dim cleanTitle As String
            Dim proglabelHeight As Integer

            Dim episodeTag As String = ""

            ' The thumbnail column is 90 design units wide. It narrows to 54 when _baseURL starts
            ' with urlSpotify.
            Dim defaultxoffset As Integer = 90

            If _baseURL.StartsWith(urlSpotify) Then
                defaultxoffset = 54
            End If

            If thumbnail.Tag IsNot Nothing Then
                episodeTag = thumbnail.Tag.ToString
            End If

            proglabelHeight = displayLabel(proginfo, episodeTag, defaultxoffset, xoffset, yoffset, proglabelext)

            Dim description As New TextBox
            description.Tag = episodeTag

            ' Live HDTV and live radio rows get a wider description (218 instead of 196 units) and
            ' sit at +4 rather than +20. Those rows get no info icon.
            If (_baseURL.IndexOf(urlLiveHDTV) > -1) Or _baseURL.IndexOf(urlLiveRadio) > -1 Then
                description.Size = New Size(getScaledWidth(218 - defaultxoffset) + proglabelext, 18 * scaleY)
            Else
                description.Size = New Size(getScaledWidth(196 - defaultxoffset) + proglabelext, 18 * scaleY)
            End If
            description.BorderStyle = BorderStyle.None
            AddHandler description.GotFocus, AddressOf hideFocus
            description.HideSelection = True
            description.BackColor = Color.Black
            description.ForeColor = Color.Silver

            cleanTitle = proginfo

            ' Everything after the title, including the description, icon, progress bar and parts,
            ' is built only when proginfo contains <p>.
            If cleanTitle.IndexOf("<p>") > -1 Then
                cleanTitle = cleanTitle.Substring(cleanTitle.IndexOf("<p>") + 3)
                cleanTitle = cleanTitle.Substring(0, cleanTitle.IndexOf("</p>"))

                ' A leading bracketed tag is dropped: "[New] Pilot" becomes " Pilot".
                If cleanTitle.StartsWith("[") And cleanTitle.IndexOf("]") > -1 Then
                    cleanTitle = cleanTitle.Substring(cleanTitle.IndexOf("]") + 1)
                End If

                description.Text = cleanTitle

                If (_baseURL.IndexOf(urlLiveHDTV) > -1) Or _baseURL.IndexOf(urlLiveRadio) > -1 Then
                    description.Font = New Font("Tahoma", fontSize, FontStyle.Regular)

                    ' Placed directly below the title: yoffset + 10*scaleY + the height returned
                    ' by displayLabel.
                    description.Location = New Point(xoffset + (defaultxoffset + 4) * scaleX, yoffset + 10 * scaleY + proglabelHeight)

                Else

                    ' At size 14 the description uses 12 pt and is 20 pixels wider.
                    If fontSize = 14 Then
                        description.Font = New Font("Tahoma", 12, FontStyle.Regular)
                        description.Width += 20
                    Else
                        description.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                    End If

                    description.Location = New Point(xoffset + (defaultxoffset + 20) * scaleX, yoffset + 10 * scaleY + proglabelHeight)

                    ' Images are looked up by name in the "<form name>.Images" resources of the
                    ' assembly named in _assemblyName.
                    Dim resourceManager As System.Resources.ResourceManager = New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

                    ' A progress bar is attempted only for the two iplayer-style URLs, and only
                    ' when downloadPath holds "<id>.xml", where id is the episode tag with
                    ' "episode/" removed.
                    If ((_baseURL.StartsWith("http://www.bbc.co.uk") Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1) And File.Exists(_options.downloadPath & "\" & episodeTag.Replace("episode/", "") & ".xml")) Then
                        Dim reader As New IO.StreamReader(_options.downloadPath & "\" & episodeTag.Replace("episode/", "") & ".xml")
                        Dim content As String = reader.ReadToEnd
                        reader.Close()
                        If content.IndexOf("<title>") > -1 Then
                            Dim titleValue As String = content.Substring(content.IndexOf("<title>") + 7)
                            ' Each value runs to the next "</", whatever element that closes.
                            titleValue = titleValue.Substring(0, titleValue.IndexOf("</"))

                            If (content.IndexOf("<subtitle>") > -1) Then
                                Dim subTitleValue As String = content.Substring(content.IndexOf("<subtitle>") + 10)
                                subTitleValue = subTitleValue.Substring(0, subTitleValue.IndexOf("</"))
                                ' The media file name is the title, or "title - subtitle" when a
                                ' subtitle is present. It is checked as .mov, then .mp4, then
                                ' .mp3, and the first one found is used.
                                Dim progKey As String = titleValue
                                If subTitleValue <> "" Then
                                    progKey &= " - " & subTitleValue
                                End If
                                Dim fi As System.IO.FileInfo = Nothing

                                If (System.IO.File.Exists(_options.downloadPath & "\" & progKey & ".mov")) Then
                                    fi = New IO.FileInfo(_options.downloadPath & "\" & progKey & ".mov")
                                ElseIf System.IO.File.Exists(_options.downloadPath & "\" & progKey & ".mp4") Then
                                    fi = New IO.FileInfo(_options.downloadPath & "\" & progKey & ".mp4")
                                ElseIf System.IO.File.Exists(_options.downloadPath & "\" & progKey & ".mp3") Then
                                    fi = New IO.FileInfo(_options.downloadPath & "\" & progKey & ".mp3")
                                End If

                                If fi IsNot Nothing Then
                                    ' content is cut to the text after <filesize>, so the size is
                                    ' read from that point.
                                    If content.IndexOf("<filesize>") > -1 Then
                                        content = content.Substring(content.IndexOf("<filesize>") + 10)
                                        Dim filesize As Long = Long.Parse(content.Substring(0, content.IndexOf("</")))
                                        ' A zero-length media file produces no progress frame.
                                        If fi.Length > 0 Then
                                            Dim progressContainer As New PictureBox
                                            progressContainer.Tag = episodeTag.Replace("episode/", "")
                                            ' The frame uses fixed pixel sizes rather than scale
                                            ' multipliers: 212x16 when scaleX is 2, otherwise
                                            ' 106x8.
                                            If scaleX = 2 Then
                                                progressContainer.Size = New Size(212, 16)
                                                progressContainer.Image = New Bitmap(CType(resourceManager.GetObject("progressbar"), Image))
                                            Else
                                                progressContainer.Size = New Size(106, 8)
                                                progressContainer.Image = New Bitmap(CType(resourceManager.GetObject("progressbar_small"), Image))
                                            End If

                                            progressContainer.Location = New Point(xoffset + (defaultxoffset + 20) * scaleX, yoffset + 26 * scaleY + proglabelHeight - 1)
                                            ' The name includes the episode id and the frame's Y,
                                            ' so the same episode shown on two rows gets distinct
                                            ' names.
                                            progressContainer.Name = "progressbar_" & episodeTag.Replace("episode/", "") & "_" & progressContainer.Location.Y
                                            mypanel.Controls.Add(progressContainer)

                                            ' Percentage downloaded, rounded up. For example,
                                            ' 3,000,000 of 12,000,000 bytes gives 25, and any
                                            ' non-empty file gives at least 1.
                                            Dim val As Integer = Math.Ceiling((fi.Length / filesize) * 100)
                                            If val > 0 Then
                                                Dim progressBar As New PictureBox
                                                progressBar.Name = "downloading_" & episodeTag.Replace("episode/", "")
                                                progressBar.Tag = episodeTag.Replace("episode/", "")
                                                ' Width is val*scaleX - 2*(scaleX-1). At scale 2 and
                                                ' 25 percent that is 48 pixels, at scale 1 it is 25.
                                                ' Height is 3*scaleY-(scaleY-1): 5 at scale 2, 3 at
                                                ' scale 1.
                                                progressBar.Size = New Size((val * scaleX - (2 * (scaleX - 1))), (3 * scaleY - ((scaleY - 1) * 1)))
                                                progressBar.Image = New Bitmap(CType(resourceManager.GetObject("progress"), Image))
                                                ' Inset inside the frame by 3*scaleX+(scaleX-1)
                                                ' across (7 pixels at scale 2, 3 at scale 1) and by
                                                ' 3*scaleY down.
                                                progressBar.Location = New Point(progressContainer.Location.X + (3 * scaleX) + (1 * (scaleX - 1)), progressContainer.Location.Y + (3 * scaleY))
                                                mypanel.Controls.Add(progressBar)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    Dim info As New PictureBox
                    info.Tag = episodeTag
                    AddHandler info.Click, AddressOf clickInfo
                    ' High-resolution screens get a 32-pixel info icon, placed 1 pixel higher than
                    ' the 16-pixel one.
                    If scaleX > 1 Then
                        info.Size = New Size(32, 32)
                        info.Image = New Bitmap(CType(resourceManager.GetObject("info32"), Image))
                        info.Location = New Point(xoffset + (defaultxoffset + 1) * scaleX, yoffset + 9 * scaleY + proglabelHeight - 1)
                    Else
                        info.Size = New Size(16, 16)
                        info.Image = New Bitmap(CType(resourceManager.GetObject("info"), Image))
                        info.Location = New Point(xoffset + (defaultxoffset + 1) * scaleX, yoffset + 10 * scaleY + proglabelHeight - 1)
                    End If

                    mypanel.Controls.Add(info)

                    ' For this site prefix, the description text is cleared and replaced by
                    ' numbered part buttons, one per 15 minutes, capped at 6. For example, 50
                    ' minutes gives Ceiling(3.33) = 4 parts. A single part shows no buttons.
                    If _baseURL.StartsWith("http://www.itv.com") Then
                        description.Text = ""
                        Dim parts = Math.Ceiling(getDurationInMinutes(episodeTag) / 15)

                        If parts > 1 Then
                            If parts > 6 Then
                                parts = 6
                            End If
                            For i As Integer = 1 To parts
                                Dim part As New PictureBox
                                part.Name = "part" & i
                                ' Each part's Tag holds the thumbnail control itself, not the
                                ' episode tag, for clickEpisodePart.
                                part.Tag = thumbnail
                                part.Size = New Size(15, 15)
                                ' Part images are named "_1" through "_6", matching i.
                                part.Image = New Bitmap(CType(resourceManager.GetObject("_" & i), Image))
                                Dim extraspacey As Integer = 0
                                Dim extraspacex As Integer = 0
                                Dim extraspacexy As Integer = 0
                                If scaleY > 1 Then
                                    extraspacey = 10
                                    extraspacex = 4
                                    extraspacexy = 5
                                End If
                                ' Buttons step 18 pixels apart, or 22 with an extra 10 left and 5
                                ' down at high resolution. At scale 2, offset 90 and i=1, x is
                                ' xoffset + 186 + 2 + 22 + 10 = xoffset + 220.
                                part.Location = New Point(xoffset + (defaultxoffset + 3) * scaleX + 2 + ((18 + extraspacex) * i) + extraspacey, yoffset + 10 * scaleY + proglabelHeight + extraspacexy)
                                AddHandler part.Click, AddressOf clickEpisodePart
                                mypanel.Controls.Add(part)
                            Next
                        End If
                    End If
                End If

                ' The description is added after the icon, bar and part controls.
                mypanel.Controls.Add(description)

            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the "Find:" label, text box and Search button 20*scaleY below yoffset. It returns the
    ''' vertical space used, 40*scaleY, so the caller can place the next element. If an error occurs
    ''' after the first step, 20*scaleY is returned.
    ''' </summary>
    Private Function displaySearchBox(ByVal xoffset As Integer, ByVal yoffset As Integer) As Integer
        Dim extYOffset As Integer = 0

        Try
            extYOffset = (20 * scaleY)
            yoffset += extYOffset

            Dim searchLabel As New Label
            searchLabel.Size = New Size(getScaledWidth(34), 16 * scaleY)
            searchLabel.Text = "Find:"
            searchLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            searchLabel.ForeColor = Color.White
            searchLabel.Location = New Point(xoffset + 2, yoffset)
            mypanel.Controls.Add(searchLabel)

            Dim searchText As New TextBox
            searchText.Name = "text_search"
            searchText.Size = New Size(getScaledWidth(106), 16 * scaleY)
            searchText.Text = _searchValue
            searchText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            searchText.Location = New Point(xoffset + getScaledWidth(36), yoffset - 3)
            ' Both the panel box and the form-level copy send GotFocus to searchEntered.
            AddHandler searchText.GotFocus, AddressOf searchEntered
            mypanel.Controls.Add(searchText)

            ' With touchFlo, an identical hidden box is placed on the form itself and becomes
            ' _searchBox. The panel copy is still the one the Search button refers to.
            If _options.touchFlo Then
                Dim searchTextFlo As New TextBox
                searchTextFlo.Name = "text_search_flo"
                searchTextFlo.Size = New Size(getScaledWidth(106), 16 * scaleY)
                searchTextFlo.Text = _searchValue
                searchTextFlo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                searchTextFlo.Location = New Point(xoffset + getScaledWidth(36), yoffset - 3)
                AddHandler searchTextFlo.GotFocus, AddressOf searchEntered
                Me.Controls.Add(searchTextFlo)
                searchTextFlo.Visible = False

                ' The previous box is disposed before being replaced, so repeated renders leave
                ' only one box referenced by _searchBox.
                If _searchBox IsNot Nothing Then
                    _searchBox.Dispose()
                End If

                _searchBox = searchTextFlo
            Else
                If _searchBox IsNot Nothing Then
                    _searchBox.Dispose()
                End If

                _searchBox = searchText
            End If

            Dim searchButton As New Button
            searchButton.Size = New Size(getScaledWidth(50), 22 * scaleY)
            searchButton.BackColor = Color.Transparent
            searchButton.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            Dim buttonYOffset As Integer = yoffset - 4
            ' On screens with an 800-pixel side, the button moves 1 pixel up. xoffset also moves
            ' 12 right, which shifts the touchFlo image button as well.
            If screenWidth = 800 Or screenHeight = 800 Then
                buttonYOffset -= 1
                xoffset += 12
            End If
            searchButton.Location = New Point(xoffset + getScaledWidth(148), buttonYOffset)

            searchButton.Text = "Search"
            ' The button's Tag is the panel text box, not _searchBox. doSearch receives it through
            ' the sender.
            searchButton.Tag = searchText
            AddHandler searchButton.Click, AddressOf doSearch
            mypanel.Controls.Add(searchButton)

            If _options.touchFlo Then
                Dim resourceManager As System.Resources.ResourceManager = New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))
                Dim searchDeviceButton As New PictureBox
                searchDeviceButton.Name = "SearchButton"
                ' The touchFlo image button is 78x38 at scaleY 2 and 55x27 otherwise. It is placed
                ' at 152 scaled units, just right of the Search button's 148.
                If scaleY = 2 Then
                    searchDeviceButton.Size = New Size(78, 38)
                    searchDeviceButton.Image = New Bitmap(CType(resourceManager.GetObject("search"), Image))
                    searchDeviceButton.Location = New Point(xoffset + getScaledWidth(152), buttonYOffset - 1)
                Else
                    searchDeviceButton.Size = New Size(55, 27)
                    searchDeviceButton.Image = New Bitmap(CType(resourceManager.GetObject("small_search"), Image))
                    searchDeviceButton.Location = New Point(xoffset + getScaledWidth(152), buttonYOffset - 3)
                End If
                mypanel.Controls.Add(searchDeviceButton)
            End If

            ' The second 20*scaleY accounts for the row's own height.
            extYOffset += (20 * scaleY)

        Catch ex As Exception
            showError(ex.ToString)
        End Try

        Return extYOffset

    End Function

    ''' <summary>
    ''' Writes the provider credit chosen by _baseURL prefix, then a tall black "." label kept in
    ''' _footerLabel that extends the scrollable area. It returns 10*scaleY, plus 10*scaleY for the
    ''' credit line, plus 40*scaleY for the default credit under touchFlo. The urlSpotify path moves
    ''' yoffset but returns only 10*scaleY.
    ''' </summary>
    Private Function displayFooter(ByVal xoffset As Integer, ByVal yoffset As Integer) As Integer
        Dim extYOffset As Integer = 0

        Try
            extYOffset = (10 * scaleY)
            yoffset += extYOffset

            ' On high-resolution pages containing "Categories", other than the two excluded
            ' services, the footer moves 16 pixels lower.
            If _currentHTML.IndexOf("Categories") > -1 And scaleY = 2 And _baseURL.IndexOf("bbc.co.uk") = -1 And _baseURL.IndexOf(urlSpotify) = -1 Then
                yoffset += 16
            End If

            Dim footerLabel As New Label
            footerLabel.Size = New Size(getScaledWidth(200), 16 * scaleY)
            ' The first matching prefix wins. A URL matching none of them gets the default credit.
            If _baseURL.StartsWith(urlITV) Then
                footerLabel.Text = "ITV Player - ITV © 2010"
            ElseIf _baseURL.StartsWith(urlHighlights) Then
                footerLabel.Text = "Sport Highlights - hosted by YouTube"
            ElseIf _baseURL.StartsWith(urlPremLeague) Then
                footerLabel.Text = "EPL Highlights - Virgin Media"
            ElseIf _baseURL.StartsWith(urlFourOnDemand) Then
                footerLabel.Text = "Four On Demand - Channel 4 © 2010"
            ElseIf _baseURL.StartsWith(urlFiveOnDemand) Then
                footerLabel.Text = "Five On Demand - Five © 2010"
            ElseIf _baseURL.StartsWith(urlMSNVideo) Then
                footerLabel.Text = "MSN Video - MSN © 2010"
            ElseIf _baseURL.StartsWith(urlSBS) Then
                footerLabel.Text = "SBS Australia © 2010"
            ElseIf _baseURL.StartsWith("http://www.todaypda.com/") Then
                footerLabel.Text = "Global Live TV Feeds"
            ElseIf (_baseURL.StartsWith(urlLiveHDTV) And (_baseURL.IndexOf(urlLiveTV) = -1)) Then
                footerLabel.Text = "Live Digital TV Feeds (UK only)"
            ElseIf _baseURL.StartsWith(urlSpotify) Then
                ' urlSpotify shows a multiline grey disclaimer instead. footerLabel gets no text
                ' and is not added.
                Dim copyright As New TextBox
                copyright.Text = "This application implements Spotify® Core but is not endorsed, certified or otherwise approved by Spotify. The term Spotify is a registered trade mark of the Spotify Group."
                copyright.Size = New Size(getScaledWidth(220), 60 * scaleY)
                copyright.AcceptsReturn = True
                copyright.Multiline = True
                copyright.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                copyright.ForeColor = Color.DimGray
                copyright.Location = New Point(xoffset + getScaledWidth(2), yoffset + 12)
                mypanel.Controls.Add(copyright)
                ' The spacer below is pushed 44*scaleY past the disclaimer.
                yoffset += (44 * scaleY)
            Else
                footerLabel.Text = "iPlayer Mobile - BBC © 2010"
            End If

            If _baseURL.StartsWith(urlSpotify) = False Then
                footerLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                footerLabel.ForeColor = Color.White
                footerLabel.Location = New Point(xoffset + getScaledWidth(2), yoffset)
                mypanel.Controls.Add(footerLabel)

                extYOffset += (10 * scaleY)
                yoffset += (10 * scaleY)
                If footerLabel.Text = "iPlayer Mobile - BBC © 2010" And _options.touchFlo Then
                    extYOffset += (40 * scaleY)
                    yoffset += (40 * scaleY)
                End If
            End If

            'scroll bottom
            footerLabel = New Label
            Dim yoffset2 As Integer = 0
            ' The spacer is 100*scaleY tall, or 180*scaleY on screens taller than 640. At scaleY 2
            ' that is 360 pixels.
            If screenHeight > 640 Then
                yoffset2 = 80
            End If

            footerLabel.Size = New Size(getScaledWidth(10), (100 + yoffset2) * scaleY)
            footerLabel.Text = "."
            footerLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            footerLabel.ForeColor = Color.Black
            footerLabel.Location = New Point(xoffset + getScaledWidth(2), yoffset)
            mypanel.Controls.Add(footerLabel)

            ' scrollToElement scrolls to this label when the last thumbnail is selected.
            _footerLabel = footerLabel

        Catch ex As Exception
            showError(ex.ToString)
        End Try

        Return extYOffset

    End Function

    ''' <summary>
    ''' Gathers the panel's content controls into a single KItem whose height is the bottom edge of
    ''' the lowest control. It sets klist's total height to at least screenHeight, pre-renders,
    ''' starts the timer, hides the panel, marks content loaded and invalidates the form.
    ''' </summary>
    Private Sub renderPanel()

        Try

            ' The stored previous highlights are cleared before the items are replaced.
            klist.prevhighlight = Nothing
            klist.previnfohighlight = Nothing

            klist.clearItems()

            Dim lastItemY As Integer = 0
            Dim lastItem As Control = Nothing
            Dim controlArray As New ArrayList

            For Each proginfo As Control In mypanel.Controls
                ' Nested panels, the background and the three selection or "more" frames are left
                ' out of the scroll item.
                If Not TypeOf proginfo Is Panel And Not proginfo.Name = "panelBgd" And Not proginfo.Name = "selectionFrame" And Not proginfo.Name = "selectionFrameSmall" And Not proginfo.Name = "moreFrame" Then
                    controlArray.Add(proginfo)

                    ' Keeps the maximum bottom edge: controls ending at 300 and 520 give 520.
                    If proginfo.Location.Y + (proginfo.Height) > lastItemY Then
                        lastItemY = proginfo.Location.Y + (proginfo.Height)
                    End If
                End If
            Next

            klist.addItem(New Scroller.KItem(lastItemY, controlArray))

            ' A list shorter than the screen is padded to screenHeight.
            If lastItemY < screenHeight Then
                lastItemY = screenHeight
            End If

            klist.totalHeight = lastItemY
            klist.PreRender()

            ' The timer starts on the first render and keeps running afterwards.
            If Timer1.Enabled = False Then
                Timer1.Enabled = True
            End If

            mypanel.Visible = False
            contentLoaded = True
            Invalidate()

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the selected control to klist with RGB 184,214,224 for "mySpot" or 237,28,145
    ''' otherwise, then redraws the form.
    ''' </summary>
    Private Sub updateHighlight()
        klist.highlight = _highlight
        If _applicationName = "mySpot" Then
            klist.highlightColor = System.Drawing.Color.FromArgb(184, 214, 224)
        Else
            klist.highlightColor = System.Drawing.Color.FromArgb(237, 28, 145)
        End If
        klist.updateHighlight()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' ScreenUpdateTick runs every tick and reports whether a redraw is needed. VelocUpdateTick
    ''' runs every tenth tick. The form is refreshed only when a redraw is needed and the timer is
    ''' still enabled.
    ''' </summary>
    Private Sub timer1_Tick(ByVal sender As System.Object, _
           ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim redraw As Boolean = False

        redraw = klist.ScreenUpdateTick()

        timerCount += 1
        If timerCount Mod 10 = 0 Then
            timerCount = 0
            klist.VelocUpdateTick()
        End If

        If redraw = True And Timer1.Enabled = True Then
            Me.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Moves the view so the selection is visible. With touchFlo it sets klist.slidingY; otherwise
    ''' it sets the panel's AutoScrollPosition. ypos is the element's on-screen Y and is negative
    ''' above the view.
    ''' </summary>
    Private Sub scrollToElement(ByVal element As Object, ByVal ypos As Integer)
        Try

            If _options.touchFlo Then
                If Not _highlight Is Nothing Then
                    Dim newY As Integer = -1
                    ' Selecting the first thumbnail always returns to the top.
                    If _programmeThumbs.Count > 0 AndAlso _highlight Is _programmeThumbs.Item(0) Then
                        newY = 0
                    End If
                    If TypeOf element Is TextBox AndAlso CType(element, TextBox).Name = "text_search" Then
                        ' The search box is centred: its Y minus half of visibleHeight plus the
                        ' current slidingY, clamped at 0.
                        newY = CType(element, TextBox).Location.Y - (visibleHeight / 2) + klist.slidingY
                        If newY < 0 Then newY = 0
                    End If

                    If newY = -1 Then
                        ' A highlight ending below the window, or starting above it, is placed 2
                        ' pixels above screenHeight/2.5 from the top. For example, Y 1000 with a
                        ' 640 screen gives 1000 - 2 - 256 = 742.
                        If _highlight.Location.Y + _highlight.Height > _slidingY + visibleHeight Then
                            newY = _highlight.Location.Y - 2 - Math.Round(screenHeight / 2.5)
                            If newY < 0 Then newY = 0

                        ElseIf _highlight.Location.Y < _slidingY Then
                            newY = _highlight.Location.Y - 2 - Math.Round(screenHeight / 2.5)
                            If newY < 0 Then newY = 0
                        ElseIf ypos < 0 Then
                            newY = 0
                        End If
                    End If

                    ' -1 means no case applied, and the position is left unchanged.
                    If newY > -1 Then
                        klist.slidingY = newY
                        Me.Invalidate()

                    End If
                End If
            Else

                ' Only PictureBox and LinkLabel supply a height and location. Other elements use 0
                ' and (0,0).
                Dim extnHeight As Integer = 0
                Dim ptn As New Point(0, 0)
                If TypeOf element Is PictureBox Then
                    extnHeight = CType(element, PictureBox).Height
                    ptn = CType(element, PictureBox).Location
                ElseIf TypeOf element Is LinkLabel Then
                    extnHeight = CType(element, LinkLabel).Height
                    ptn = CType(element, LinkLabel).Location
                End If

                ' Scrolls when the element's bottom plus a 20-pixel margin passes the panel
                ' height. For the last thumbnail (index > Count-2, e.g. index 9 of 10), it scrolls
                ' to the footer spacer instead.
                If ypos + extnHeight + 20 > mypanel.Height Then
                    If _selectionIndex > _programmeThumbs.Count - 2 And _selectionIndex > 0 And _footerLabel IsNot Nothing Then
                        mypanel.AutoScrollPosition = _footerLabel.Location
                        _scrollOffset = Math.Abs(mypanel.AutoScrollPosition.Y)
                    Else
                        mypanel.AutoScrollPosition = ptn
                        _scrollOffset = Math.Abs(mypanel.AutoScrollPosition.Y)
                    End If
                ElseIf ypos < 0 Then
                    ' At index 0, when a header logo exists, it scrolls to the origin so the
                    ' header is shown.
                    If _selectionIndex = 0 And _headerLogo IsNot Nothing Then
                        mypanel.AutoScrollPosition = New Point(0, 0)
                        _scrollOffset = 0
                    Else
                        ' AutoScrollPosition reads back as negative, so its absolute value is
                        ' stored.
                        mypanel.AutoScrollPosition = ptn
                        mypanel.AutoScrollPosition = ptn
                        _scrollOffset = Math.Abs(mypanel.AutoScrollPosition.Y)
                    End If
                End If

            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

End Class
