' Builds a framed pop-up for a media item or a message, and picks its layout by looking at the
' text it is given. loadInfoPanel puts a new panel in _infoPanel and returns the black frame
' inside it. Title, subtitle and two info lines sit at the top. The description then becomes one
' of three things: a multiline text box, a set of track, artist and album links parsed from an
' "<album>" marker, or a report link for "<unknown_album>". Some titles and phrases add action
' buttons. For some video items, a download area compares a local file with a size stored in an
' XML file, then offers view and delete or starts or resumes the download through
' initDownloadEpisode.
Imports System.IO

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region " Windows PPC Functions "


    ''' <summary>
    ''' All seven arguments are used as non-null strings, so a Nothing value throws inside the Try.
    ''' episode ends up in several Tag properties so that click handlers can tell which item was
    ''' chosen. The return value is the inner frame, and the outer panel is kept in _infoPanel.
    ''' </summary>
    Private Function loadInfoPanel(ByVal title As String, ByVal subtitle As String, ByVal info1 As String, ByVal info2 As String, ByVal description As String, ByVal episode As String, ByVal episodesize As String) As Panel

        ' Created before the Try so that the Return at the end still has a panel when a step
        ' fails; controls already added stay on it.
        Dim framePanel As New Panel

        Try

            ' Each call replaces _infoPanel with a new dark-gray panel. The black frame is inset 2
            ' pixels on every side, so only a 2-pixel gray border shows.
            _infoPanel = New Panel

            _infoPanel.BackColor = Color.DarkGray

            Dim shiftUp As Integer = 0
            ' shiftUp lowers the panel by 20 pixels on an 800-pixel screen in portrait, and the
            ' height calculation below takes that 20 off twice. It is reused later as a vertical
            ' offset for the description box.
            If (screenWidth = 800 Or screenHeight = 800) And Not landscape Then 'iPAQ and Compaq hide toolbar
                shiftUp = 20
            End If

            ' Example: screenHeight 640 with scaleY 2 and no shift gives 640 - 160 = 480. An
            ' 800-pixel portrait screen gives 800 - 160 - 40 = 600, which the next line caps at
            ' 480.
            Dim heightOfPhoneForm As Integer = screenHeight - 80 * scaleY - (shiftUp * 2)
            If heightOfPhoneForm > 480 Then heightOfPhoneForm = 480 'cope with extra length on 320/240 touchscreens
            _infoPanel.Size = New Size(screenWidth - 40 * scaleX, heightOfPhoneForm)
            _infoPanel.Location = New Point(16 * scaleX, 20 * scaleY + shiftUp)
            ' The episode identifier rides on the outer panel so that code holding only the panel
            ' can still reach the item.
            _infoPanel.Tag = episode

            framePanel.BackColor = Color.Black
            framePanel.Size = New Size(_infoPanel.Width - 4, _infoPanel.Height - 4)
            framePanel.Location = New Point(2, 2)
            _infoPanel.Controls.Add(framePanel)

            Dim pb As New PictureBox
            ' Clicking the close image runs closeInfo.
            AddHandler pb.Click, AddressOf closeInfo

            ' Images come from the "<form name>.Images" resource set of the assembly named in
            ' _assemblyName. The same manager supplies every image used later in this method.
            Dim rm As New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

            ' With scaleX 2 the larger image is used at a fixed 40x44 pixel size, not multiplied
            ' by the scale. Either way the image sits flush with the frame's top-right corner.
            If scaleX = 2 Then
                pb.Image = New Bitmap(CType(rm.GetObject("close"), Image))
                pb.Size = New Size(40, 44)
                pb.Location = New Point(framePanel.Width - 40, 0)
            Else
                pb.Image = New Bitmap(CType(rm.GetObject("close_small"), Image))
                pb.Size = New Size(22, 22)
                pb.Location = New Point(framePanel.Width - 22, 0)
            End If
            pb.SizeMode = PictureBoxSizeMode.CenterImage
            pb.BackColor = Color.Black
            framePanel.Controls.Add(pb)

            Dim lbl As Label = New Label
            lbl.Name = "title_label"
            lbl.BackColor = Color.Black
            lbl.ForeColor = Color.Silver
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
            ' Every "amp;" becomes "&", so an escaped "&amp;" shows as "&&".
            lbl.Text = title.Replace("amp;", "&")
            ' The title is narrower than the lines below it, leaving room for the close image at
            ' the right.
            lbl.Location = New Point(getScaledWidth(4), 4 * scaleY)
            lbl.Size = New Size(framePanel.Width - getScaledWidth(12) - 14, 14 * scaleY)
            framePanel.Controls.Add(lbl)

            lbl = New Label
            lbl.Name = "subtitle_label"
            lbl.BackColor = Color.Black
            lbl.ForeColor = Color.Silver
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = subtitle
            lbl.Location = New Point(getScaledWidth(4), 24 * scaleY)
            lbl.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
            framePanel.Controls.Add(lbl)

            lbl = New Label
            lbl.BackColor = Color.Black
            lbl.ForeColor = Color.DimGray
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' An info1 that starts with a digit is taken as a duration and prefixed. The
            ' "Duration: " prefix later switches on the download area. Any other non-empty text
            ' sets shiftUp to -18, which moves the description box up by 18 * scaleY and drops the
            ' earlier toolbar offset.
            If info1 <> "" Then
                If Char.IsNumber(info1.Chars(0)) Then
                    info1 = "Duration: " & info1
                Else
                    shiftUp = -18
                End If
            End If
            lbl.Text = info1
            lbl.Location = New Point(getScaledWidth(4), 44 * scaleY)
            lbl.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
            framePanel.Controls.Add(lbl)

            lbl = New Label
            lbl.BackColor = Color.Black
            lbl.ForeColor = Color.DimGray
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' There are three cases. The exact "latest version" text with a Device Key line gives
            ' a short caption, because a text box holding the key sits to its right. A Device Key
            ' line with any other info1 gives an empty label. Otherwise info2 goes through
            ' parseAvailability.
            If info1 = "You are running the latest version" And info2.StartsWith("Device Key") Then
                lbl.Text = "Device Key:"
                lbl.Size = New Size(getScaledWidth(68), 14 * scaleY)
            ElseIf info1 <> "You are running the latest version" And info2.StartsWith("Device Key") Then
                lbl.Text = ""
            Else
                lbl.Text = parseAvailability(info2)
                lbl.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
            End If
            lbl.Location = New Point(getScaledWidth(4), 60 * scaleY)
            framePanel.Controls.Add(lbl)

            'if device key message then show device key
            Dim tb As New TextBox
            ' The key goes in a borderless text box rather than a label, so it can be selected,
            ' with the "Device Key: " prefix removed.
            If info1 = "You are running the latest version" And info2.StartsWith("Device Key") Then
                tb.BorderStyle = BorderStyle.None
                tb.HideSelection = True
                tb.BackColor = Color.Black
                tb.ForeColor = Color.Silver
                tb.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                tb.Text = info2.Replace("Device Key: ", "")
                tb.Location = New Point(getScaledWidth(72), 60 * scaleY)
                tb.Size = New Size(framePanel.Width - getScaledWidth(108), 16 * scaleY)
                framePanel.Controls.Add(tb)
                tb.BringToFront()

                ' tb is replaced once the key box is on the frame. Without this, the description
                ' step below would take over the key box, restyle it and move it.
                tb = New TextBox

            End If

            ' shiftDescriptionDown is subtracted from the description box's Y and added back to
            ' its height, so a positive value moves the box up and makes it taller. Example with
            ' scaleY 1, shiftUp 0 and both info lines empty: the value is 20, the box starts at Y
            ' 64 and is 68 pixels shorter than the frame.
            Dim shiftDescriptionDown As Integer = 0
            If info1 = "" And info2 = "" Then
                If title = _applicationName & " Exception" Then
                    shiftDescriptionDown = 26 * scaleY
                Else
                    shiftDescriptionDown = 20 * scaleY
                End If
            ElseIf info1 = "You are running the latest version" And info2.StartsWith("Device Key") Then
                ' A negative value pushes the description below the Device Key row: 84 - (-22) =
                ' 106.
                shiftDescriptionDown = -22
            End If

            ' These phrase checks run in order, and each one that matches overwrites the value
            ' above. If several phrases are present, the last match wins.
            If description.StartsWith("Your device seems") Then
                shiftDescriptionDown = 32
            End If

            If description.StartsWith("You do not have sufficient streaming") Then
                If scaleY = 2 Then
                    shiftDescriptionDown = 48
                Else
                    shiftDescriptionDown = 26
                End If
            End If

            If description.IndexOf("Please select 'Stream via myPlayer media server'") > -1 Then
                shiftDescriptionDown = 28
            End If

            ' The link address is stored in the Tag of the description text box. A form whose Name
            ' contains "PPC" reacts to GotFocus; any other form reacts to Click. Both call
            ' clickAboutLink.
            If description.IndexOf("www.mediavendor.example/" & _applicationName) > -1 Then
                If description.IndexOf("To upgrade") > -1 Then
                    tb.Tag = "http://www.mediavendor.example/" & _applicationName & "/upgrade.aspx"
                Else
                    tb.Tag = "http://www.mediavendor.example/" & _applicationName
                End If
                If Me.Name.IndexOf("PPC") = -1 Then
                    AddHandler tb.Click, AddressOf clickAboutLink
                Else
                    AddHandler tb.GotFocus, AddressOf clickAboutLink
                End If
            End If

            ' extraYSpace pushes the lower links down when a large picture is shown. It stays 0
            ' for layouts with no large picture.
            Dim extraYSpace As Integer = 0
            If description.IndexOf("<album>") > -1 Then

                Dim bmp As Bitmap = Nothing
                ' The marker is read as "<album>" text|id|, then optionally "<artist>" text|id|.
                ' Example: "<album>Blue|a1|<artist>Joe|b2|" gives tracksearch "Blue", artsearch
                ' "a1", trackname "Joe", artname "b2". Each part must end in "|": a missing pipe
                ' makes Substring throw, and the outer Catch handles it.
                Dim isearch As String = description.Substring(description.IndexOf("<album>") + 7)
                Dim tracksearch As String = isearch.Substring(0, isearch.IndexOf("|"))
                isearch = isearch.Substring(isearch.IndexOf("|") + 1)
                Dim artsearch As String = isearch.Substring(0, isearch.IndexOf("|"))
                If isearch.IndexOf("<artist>") > -1 Then
                    isearch = isearch.Substring(isearch.IndexOf("<artist>") + 8)
                    Dim trackname As String = isearch.Substring(0, isearch.IndexOf("|"))
                    isearch = isearch.Substring(isearch.IndexOf("|") + 1)
                    Dim artname As String = isearch.Substring(0, isearch.IndexOf("|"))
                    ' Clearing description also stops the action-button checks further down from
                    ' matching text inside the marker.
                    description = "" 'replace spotify meta info with artist/track info
                    'if we have already fetched album art for this track, then display it
                    If artsearch <> "" Then
                        Dim i As Integer
                        For i = 0 To imageURLs.Count - 1
                            If imageURLs(i).ToString.IndexOf(artsearch & ".jpg") > -1 Then
                                bmp = imageCache(i)
                                Exit For
                            End If
                        Next
                    End If
                    If bmp Is Nothing And artname <> "" Then
                        Dim j As Integer
                        For j = 0 To imageURLs.Count - 1
                            If imageURLs(j).ToString.IndexOf(artname & ".jpg") > -1 Then
                                bmp = imageCache(j)
                                Exit For
                            End If
                        Next

                    End If
                    Dim track_lnk As LinkLabel = Nothing
                    ' The album link is made only when an album id exists. Its Tag is the
                    ' urlSpotify query for that album's tracks, with the result limit, user name
                    ' and the password passed through encryptParam.
                    If artsearch <> "" Then
                        track_lnk = New LinkLabel
                        track_lnk.ForeColor = Color.Silver
                        track_lnk.Text = tracksearch
                        track_lnk.Location = New Point(getScaledWidth(4), 60 * scaleY)
                        track_lnk.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
                        track_lnk.Font = New Font("Tahoma", fontSize, FontStyle.Underline)
                        track_lnk.Tag = urlSpotify & "&album_tracks=" & artsearch & "&max=" & CStr(_options.maxSpotifyResults) & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                        AddHandler track_lnk.Click, AddressOf navigateFromInfoPanel
                        framePanel.Controls.Add(track_lnk)
                        track_lnk.BringToFront()
                    End If

                    ' An artname of "[list]" gets a 90x90 picture with the album link moved down
                    ' 86 * scaleY, from 60 to 146. The artist search then uses the escaped
                    ' trackname text in place of an artist id.
                    If artname = "[list]" Then
                        Dim artistLogoPB As New PictureBox
                        If bmp IsNot Nothing Then
                            artistLogoPB.Image = bmp
                        Else
                            artistLogoPB.Image = New Bitmap(CType(rm.GetObject("album"), Image))
                        End If
                        artistLogoPB.Location = New Point(getScaledWidth(12), 46 * scaleY)
                        artistLogoPB.Size = New Size(90 * scaleX, 90 * scaleY)
                        extraYSpace = 46
                        artistLogoPB.SizeMode = PictureBoxSizeMode.StretchImage
                        framePanel.Controls.Add(artistLogoPB)
                        artistLogoPB.BringToFront()

                        If track_lnk IsNot Nothing Then track_lnk.Location = New Point(track_lnk.Location.X, track_lnk.Location.Y + 86 * scaleY)

                        Dim track_artist As New LinkLabel
                        track_artist.ForeColor = Color.Silver
                        track_artist.Text = "Search for more songs by this Artist"
                        track_artist.Location = New Point(getScaledWidth(4), 172 * scaleY)
                        track_artist.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
                        track_artist.Font = New Font("Tahoma", fontSize, FontStyle.Underline)
                        track_artist.Tag = urlSpotify & "&search=" & Uri.EscapeDataString(trackname) & "&max=" & CStr(_options.maxSpotifyResults) & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                        AddHandler track_artist.Click, AddressOf navigateFromInfoPanel
                        framePanel.Controls.Add(track_artist)
                        track_artist.BringToFront()
                    Else
                        ' When no cached bitmap matched, the album placeholder image is chosen by
                        ' scale.
                        Dim artistLogoPB As New PictureBox
                        If bmp IsNot Nothing Then
                            artistLogoPB.Image = bmp
                        Else
                            If scaleX = 2 Then
                                artistLogoPB.Image = New Bitmap(CType(rm.GetObject("album"), Image))
                            Else
                                artistLogoPB.Image = New Bitmap(CType(rm.GetObject("album_small"), Image))
                            End If
                        End If
                        ' With no album text, the item is treated as an artist alone. The
                        ' placeholder becomes the artist image, shown large near the top, and
                        ' extraYSpace 44 pushes the two artist links down. With album text, a
                        ' 45x45 thumbnail sits to the right of those links.
                        If tracksearch = "" Then
                            If bmp Is Nothing Then artistLogoPB.Image = New Bitmap(CType(rm.GetObject("artist"), Image))
                            artistLogoPB.Location = New Point(getScaledWidth(12), 30 * scaleY)
                            artistLogoPB.Size = New Size(90 * scaleX, 90 * scaleY)
                            extraYSpace = 44
                        Else
                            artistLogoPB.Location = New Point(getScaledWidth(136), 88 * scaleY)
                            artistLogoPB.Size = New Size(45 * scaleX, 45 * scaleY)
                        End If

                        artistLogoPB.SizeMode = PictureBoxSizeMode.StretchImage
                        framePanel.Controls.Add(artistLogoPB)
                        artistLogoPB.BringToFront()

                        Dim track_artist As New LinkLabel
                        track_artist.ForeColor = Color.Silver
                        track_artist.Text = "All songs by this Artist"
                        ' Example: the artist-only layout at scaleY 1 puts this link at Y 134 and
                        ' the next at 160. With album text they sit at 90 and 116.
                        track_artist.Location = New Point(getScaledWidth(4), (90 + extraYSpace) * scaleY)
                        track_artist.Size = New Size(getScaledWidth(128), 14 * scaleY)
                        track_artist.Font = New Font("Tahoma", fontSize, FontStyle.Underline)
                        ' The first link queries by artist id; the second queries albums by the
                        ' escaped artist text.
                        track_artist.Tag = urlSpotify & "&artist_tracks=" & artname & "&max=" & CStr(_options.maxSpotifyResults) & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                        AddHandler track_artist.Click, AddressOf navigateFromInfoPanel
                        framePanel.Controls.Add(track_artist)
                        track_artist.BringToFront()

                        track_artist = New LinkLabel
                        track_artist.ForeColor = Color.Silver
                        track_artist.Text = "All albums by this Artist"
                        track_artist.Location = New Point(getScaledWidth(4), (116 + extraYSpace) * scaleY)
                        track_artist.Size = New Size(getScaledWidth(128), 14 * scaleY)
                        track_artist.Font = New Font("Tahoma", fontSize, FontStyle.Underline)
                        track_artist.Tag = urlSpotify & "&artist_albums_named=" & Uri.EscapeDataString(trackname) & "&max=" & CStr(_options.maxSpotifyResults) & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                        AddHandler track_artist.Click, AddressOf navigateFromInfoPanel
                        framePanel.Controls.Add(track_artist)
                        track_artist.BringToFront()

                    End If

                End If

                Dim play_album As New LinkLabel
                play_album.ForeColor = Color.Silver
                ' A base URL that lists albums gets "Play Entire Album" with the episode tag.
                ' Otherwise an album id gets "Report Un-Playable Track" under the name
                ' refresh_track. Both buttons go to clickEpisodeFromInfoPanel.
                If _baseURL.IndexOf("artist_albums") > -1 Or _baseURL.IndexOf("toplist_album") > -1 Then
                    play_album.Name = "play_album"
                    play_album.Text = "Play Entire Album"
                ElseIf artsearch <> "" Then
                    play_album.Name = "refresh_track"
                    play_album.Text = "Report Un-Playable Track"
                End If
                play_album.Location = New Point(getScaledWidth(4), (152 + extraYSpace) * scaleY)
                play_album.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
                play_album.Font = New Font("Tahoma", fontSize, FontStyle.Underline)
                play_album.Tag = episode
                AddHandler play_album.Click, AddressOf clickEpisodeFromInfoPanel
                framePanel.Controls.Add(play_album)
                play_album.BringToFront()

                ' Outside album listings, an item with an album id also gets a second play link 34
                ' * scaleY lower. Its Tag is built from "[ogg]-album_" and the id, not the
                ' episode.
                If _baseURL.IndexOf("artist_albums") = -1 And _baseURL.IndexOf("toplist_album") = -1 Then
                    If artsearch <> "" Then
                        play_album = New LinkLabel
                        play_album.ForeColor = Color.Silver
                        play_album.Name = "play_album"
                        play_album.Text = "Play Entire Album"
                        play_album.Location = New Point(getScaledWidth(4), (186 + extraYSpace) * scaleY)
                        play_album.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
                        play_album.Font = New Font("Tahoma", fontSize, FontStyle.Underline)
                        play_album.Tag = "[ogg]-album_" & artsearch
                        AddHandler play_album.Click, AddressOf clickEpisodeFromInfoPanel
                        framePanel.Controls.Add(play_album)
                        play_album.BringToFront()
                    End If
                End If


            ElseIf description.IndexOf("<unknown_album>") > -1 Then

                ' This is the report link on its own for a track whose album is unknown, tagged
                ' with the episode.
                Dim play_album As New LinkLabel
                play_album.Name = "refresh_track"
                play_album.ForeColor = Color.Silver
                play_album.Text = "Report Un-Playable Track"
                play_album.Location = New Point(getScaledWidth(4), (92 + extraYSpace) * scaleY)
                play_album.Size = New Size(framePanel.Width - getScaledWidth(8), 14 * scaleY)
                play_album.Font = New Font("Tahoma", fontSize, FontStyle.Underline)
                play_album.Tag = episode
                AddHandler play_album.Click, AddressOf clickEpisodeFromInfoPanel
                framePanel.Controls.Add(play_album)
                play_album.BringToFront()

            Else

                ' This is the plain-text case. "[cr]" markers in the description become line
                ' breaks, and the box is sized to fill the frame below the info lines.
                tb.BorderStyle = BorderStyle.None
                tb.HideSelection = True
                tb.BackColor = Color.Black
                tb.ForeColor = Color.Silver
                tb.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                ' Example: shiftUp -18, shiftDescriptionDown 0 and scaleY 1 give Y 66, with the
                ' height set to the frame height minus 88.
                tb.Location = New Point(getScaledWidth(4), (84 + shiftUp - shiftDescriptionDown) * scaleY)
                tb.Size = New Size(framePanel.Width - getScaledWidth(8), framePanel.Height - (88 - shiftDescriptionDown) * scaleY)
                tb.AcceptsReturn = True
                tb.Multiline = True
                tb.Text = description.Replace("[cr]", vbCrLf)
                framePanel.Controls.Add(tb)
                tb.BringToFront()

            End If

            'add action buttons [if there is a call for some]
            If title = "Insufficient Credit" Then
                Dim spotifycredit As Button = New Button
                spotifycredit.BackColor = Color.LightGray
                spotifycredit.Location = New Point(getScaledWidth(10), 156 * scaleY)
                ' At scale 2 the button is raised 10 pixels from 312 to 302, so it sits 10 pixels
                ' higher.
                If scaleX = 2 Then spotifycredit.Location = New Point(spotifycredit.Location.X, spotifycredit.Location.Y - 10)
                spotifycredit.Size = New Size(getScaledWidth(180), 24 * scaleY)
                spotifycredit.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                spotifycredit.Text = "myPlayer Streaming Credit"
                AddHandler spotifycredit.Click, AddressOf showAccountPanel
                framePanel.Controls.Add(spotifycredit)
                spotifycredit.BringToFront()
            ElseIf description.IndexOf("Please select 'Stream via myPlayer media server'") > -1 Then
                Dim moreoptions As Button = New Button
                moreoptions.Name = "button_streamsettings"
                moreoptions.BackColor = Color.LightGray
                moreoptions.Location = New Point(getScaledWidth(30), 192 * scaleY)
                moreoptions.Size = New Size(getScaledWidth(140), 24 * scaleY)
                moreoptions.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                moreoptions.Text = "Options Menu"
                AddHandler moreoptions.Click, AddressOf showOptionsFromInfoPanel
                framePanel.Controls.Add(moreoptions)
                moreoptions.BringToFront()
            ElseIf description.IndexOf("Please note: a premium account") > -1 Or description.IndexOf("Spotify Settings") > -1 Then
                Dim spotifysettings As Button = New Button
                spotifysettings.Name = "button_spotifysettings"
                spotifysettings.BackColor = Color.LightGray
                spotifysettings.Location = New Point(getScaledWidth(30), 192 * scaleY)
                spotifysettings.Size = New Size(getScaledWidth(140), 24 * scaleY)
                spotifysettings.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                spotifysettings.Text = "Spotify Settings"
                AddHandler spotifysettings.Click, AddressOf showSpotifySettingsFromInfoPanel
                framePanel.Controls.Add(spotifysettings)
                spotifysettings.BringToFront()
            ElseIf description.StartsWith("Your device seems") Then
                lbl = New Label
                lbl.Text = "Do not show this message again"
                lbl.Location = New Point(getScaledWidth(6), 206 * scaleY)
                lbl.Size = New Size(getScaledWidth(180), 24 * scaleY)
                lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                lbl.ForeColor = Color.DimGray
                framePanel.Controls.Add(lbl)
                lbl.BringToFront()
                ' Clicking the check box calls dismissMessage. The label beside it is a separate
                ' control, so clicking the text does nothing.
                Dim cbx As New CheckBox
                cbx.Location = New Point(getScaledWidth(170), 202 * scaleY)
                cbx.Size = New Size(getScaledWidth(24), 24 * scaleY)
                AddHandler cbx.Click, AddressOf dismissMessage
                framePanel.Controls.Add(cbx)
                cbx.BringToFront()
            End If

            'If video block then show download control
            If info1.StartsWith("Duration: ") And (_baseURL.StartsWith("http://www.bbc.co.uk/") Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1) Then

                ' All controls in this area are placed from this one Y value. Changing it moves
                ' the whole group.
                Dim downloadYPos As Integer = 174

                ' The download and pause images share one position, and both call downloadEpisode.
                ' Whichever was brought to front last is the one that shows.
                Dim downloadButton As New PictureBox
                downloadButton.Name = "download_button"
                downloadButton.Tag = episode
                If scaleX = 2 Then
                    downloadButton.Size = New Size(56, 64)
                    downloadButton.Image = New Bitmap(CType(rm.GetObject("download"), Image))
                Else
                    downloadButton.Size = New Size(28, 32)
                    downloadButton.Image = New Bitmap(CType(rm.GetObject("download_small"), Image))
                End If
                downloadButton.Location = New Point(getScaledWidth(6), downloadYPos * scaleY)
                AddHandler downloadButton.Click, AddressOf downloadEpisode
                framePanel.Controls.Add(downloadButton)

                Dim pauseButton As New PictureBox
                pauseButton.Name = "pause_button"
                pauseButton.Tag = episode
                If scaleX = 2 Then
                    pauseButton.Size = New Size(56, 64)
                    pauseButton.Image = New Bitmap(CType(rm.GetObject("pause"), Image))
                Else
                    pauseButton.Size = New Size(28, 32)
                    pauseButton.Image = New Bitmap(CType(rm.GetObject("pause_small"), Image))
                End If
                pauseButton.Location = New Point(getScaledWidth(6), downloadYPos * scaleY)
                AddHandler pauseButton.Click, AddressOf downloadEpisode
                framePanel.Controls.Add(pauseButton)

                ' The retrieving and unavailable labels also overlap. The code below brings the
                ' retrieving label to the front when a download is started.
                Dim retrieveLabel As New Label
                retrieveLabel.Name = "retrieving_label"
                retrieveLabel.Text = "Retrieving programme data ..."
                retrieveLabel.Location = New Point(getScaledWidth(4), (downloadYPos + 6) * scaleY)
                retrieveLabel.Size = New Size(getScaledWidth(200), 16 * scaleY)
                retrieveLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                retrieveLabel.ForeColor = Color.DimGray
                framePanel.Controls.Add(retrieveLabel)

                Dim unavailableLabel As New Label
                unavailableLabel.Name = "unavailable_label"
                unavailableLabel.Text = "Episode unavailable for download"
                unavailableLabel.Location = New Point(getScaledWidth(4), (downloadYPos + 6) * scaleY)
                unavailableLabel.Size = New Size(getScaledWidth(200), 16 * scaleY)
                unavailableLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                unavailableLabel.ForeColor = Color.DimGray
                framePanel.Controls.Add(unavailableLabel)

                Dim downloadLabel As New Label
                downloadLabel.Name = "download_label"
                downloadLabel.Location = New Point(getScaledWidth(33), (downloadYPos - 2) * scaleY)
                downloadLabel.Size = New Size(getScaledWidth(168), 16 * scaleY)
                downloadLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                downloadLabel.ForeColor = Color.DimGray
                framePanel.Controls.Add(downloadLabel)

                Dim downloadStatus As New Label
                downloadStatus.Name = "download_status"
                downloadStatus.Location = New Point(getScaledWidth(33), (downloadYPos + 14) * scaleY)
                downloadStatus.Size = New Size(getScaledWidth(168), 16 * scaleY)
                downloadStatus.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                downloadStatus.ForeColor = Color.DimGray
                framePanel.Controls.Add(downloadStatus)

                'for convenience of checking existence of download of this file on device, we remove all non-file compliant symbols from filename
                Dim featureFilename As String = removeNonFileCompliant(title).Replace(" - ", "")
                If title <> subtitle And subtitle <> "" Then
                    featureFilename = featureFilename & " - " & removeNonFileCompliant(subtitle).Replace(" - ", "")
                End If

                Dim downloadBytes As Long = 0
                Dim downloadTotalBytes As Long = 0
                Dim resumeBytes As Long = 0

                'check if we have already downloaded filesize differs from size on ftp
                If File.Exists(_options.downloadPath & "\" & featureFilename & ".mov") Then
                    Dim f As New FileInfo(_options.downloadPath & "\" & featureFilename & ".mov")
                    downloadBytes = f.Length
                ElseIf File.Exists(_options.downloadPath & "\" & featureFilename & ".mp4") Then
                    Dim f As New FileInfo(_options.downloadPath & "\" & featureFilename & ".mp4")
                    downloadBytes = f.Length
                ElseIf File.Exists(_options.downloadPath & "\" & featureFilename & ".mp3") Then
                    Dim f As New FileInfo(_options.downloadPath & "\" & featureFilename & ".mp3")
                    downloadBytes = f.Length
                End If

                ' The expected size comes from the "<episode id>.xml" file next to the downloads.
                ' The digits between "<filesize>" and the next "</" are parsed. Example:
                ' "<filesize>2048000</filesize>" gives 2048000. Text that is not a number throws
                ' into the outer Catch.
                If File.Exists(_options.downloadPath & "\" & episode.Replace("episode/", "") & ".xml") Then
                    Dim sr As New StreamReader(_options.downloadPath & "\" & episode.Replace("episode/", "") & ".xml")
                    Dim xmlString As String = sr.ReadToEnd
                    sr.Close()
                    If xmlString.IndexOf("<filesize>") > -1 Then
                        xmlString = xmlString.Substring(xmlString.IndexOf("<filesize>") + 10)
                        downloadTotalBytes = Long.Parse(xmlString.Substring(0, xmlString.IndexOf("</")))
                    End If
                End If

                Dim viewLabel As New LinkLabel
                Dim deleteLabel As New LinkLabel
                ' View and delete links are added only while _optionsPanel has no controls.
                ' Otherwise they exist but are never placed on the frame. They start hidden and
                ' are shown only for a complete file.
                If _optionsPanel.Controls.Count = 0 Then
                    viewLabel.Tag = featureFilename
                    viewLabel.Visible = False
                    viewLabel.Name = "view_label"
                    viewLabel.Text = "View Now"
                    viewLabel.TextAlign = ContentAlignment.TopCenter
                    viewLabel.Location = New Point(getScaledWidth(0), 210 * scaleY)
                    viewLabel.Size = New Size(getScaledWidth(97), 28 * scaleY)
                    viewLabel.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                    viewLabel.ForeColor = Color.Silver
                    AddHandler viewLabel.Click, AddressOf viewEpisodeFromDevice
                    framePanel.Controls.Add(viewLabel)
                    ' The delete handler gets the file name, the episode id and the expected size
                    ' joined with "|", ending in a trailing "|".
                    deleteLabel.Tag = featureFilename & "|" & episode.Replace("episode/", "") & "|" & CStr(downloadTotalBytes) & "|"
                    deleteLabel.Visible = False
                    deleteLabel.Name = "delete_label"
                    deleteLabel.Text = "Delete"
                    deleteLabel.TextAlign = ContentAlignment.TopCenter
                    deleteLabel.Location = New Point(getScaledWidth(97), 210 * scaleY)
                    deleteLabel.Size = New Size(getScaledWidth(97), 28 * scaleY)
                    deleteLabel.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
                    deleteLabel.ForeColor = Color.Silver
                    AddHandler deleteLabel.Click, AddressOf deleteEpisodeFromDevice
                    framePanel.Controls.Add(deleteLabel)
                End If

                ' A file counts as complete only when its length equals the recorded size and that
                ' size is above zero. A local file with no XML size never counts as complete.
                If downloadBytes = downloadTotalBytes And downloadTotalBytes > 0 Then
                    downloadLabel.Text = "This episode is on your device"
                    downloadStatus.Text = "File size: " & formatKiloBytes(CStr(downloadTotalBytes)) & " KB"
                    downloadLabel.BringToFront()
                    downloadStatus.BringToFront()
                    If _optionsPanel.Controls.Count = 0 Then
                        viewLabel.Visible = True
                        viewLabel.BringToFront()
                        deleteLabel.Visible = True
                        deleteLabel.BringToFront()
                    End If
                    downloadButton.BringToFront()
                Else
                    ' For a partial file, the resume point is 1 MB (1,048,576 bytes) before its
                    ' end, so the last part is downloaded again. Example: 5,000,000 local bytes
                    ' resume at 3,951,424. Anything under 1 MB resumes at 0.
                    If downloadBytes > 0 And downloadTotalBytes > 0 Then
                        downloadStatus.Text = formatKiloBytes(CStr(downloadBytes)) & " of " & formatKiloBytes(CStr(downloadTotalBytes)) & " KB"
                        resumeBytes = downloadBytes - (1024 * 1024) 'resume 1 Mb before end of file
                        If resumeBytes < 0 Then resumeBytes = 0
                    End If
                    ' This runs whenever the file is not complete, including when nothing is on
                    ' the device, in which case it starts from 0.
                    initDownloadEpisode(episode.Replace("episode/", ""), featureFilename, resumeBytes, False)
                    retrieveLabel.BringToFront()
                End If

            End If

        Catch ex As Exception

            ' Any failure while building the panel is shown through showError. The frame is still
            ' returned, holding whatever controls were added before the failure.
            showError(ex.ToString)

        End Try

        Return framePanel
    End Function

#End Region

End Class
