Imports System.IO

Partial Public Class myPlayerPPC
    Inherits Form

    ''' <summary>
    ''' Scrolling list covering the whole screen, created in initRenderer with the current size and
    ''' scale factors.
    ''' </summary>
    Private Property klist As Scroller.KList

    ''' <summary>
    ''' Reads options.ini line by line. Each value is the text after the first "=", with CR and LF
    ''' removed, so files with either CRLF or LF line endings parse the same way. Prefixes are
    ''' case-sensitive and must start at the first column, so an indented or capitalised key is
    ''' ignored. When a key appears twice, the later line wins. When customstreamonly is True, only
    ''' the second group of keys is read (per-player, download, note and Spotify), and the menus are
    ''' not touched.
    ''' </summary>
    Private Sub loadOptions(ByVal customstreamonly As Boolean)

        Dim optionsFile As StreamReader = Nothing

        Try

            Dim content As String
            Dim options() As String, [option] As String
            ' j becomes 1 when the file's playerpref is "specify". Later bbc_, tv_, radio_ and
            ' download_player lines then copy cmdline instead of their own value. It stays 0 when
            ' customstreamonly is True, because playerpref is not parsed in that case.
            Dim i As Integer, j As Integer = 0

            If File.Exists(programPath & "options.ini") Then

                optionsFile = New StreamReader(programPath & "options.ini")
                content = optionsFile.ReadToEnd()
                optionsFile.Close()

                ' Splitting on LF alone leaves a trailing CR on each line of a Windows file. That
                ' is why every value below strips vbCr.
                options = content.Split(vbLf)
                For i = 0 To options.Length - 1

                    ' The first group holds global settings that a custom-stream-only reload must
                    ' not overwrite. These keys never match the second group, so both If chains
                    ' run on each line independently.
                    If Not customstreamonly Then
                        If options(i).StartsWith("debugmode=") Then
                            ' Boolean.Parse accepts only true or false (any case). Any other text
                            ' throws, which ends the whole loop in the Catch. The remaining lines
                            ' are then unread and the menus stay unsynced.
                            _options.debugmode = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf options(i).StartsWith("regkey=") Then
                            _options.registrationKey = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf options(i).StartsWith("playerpref=") Then
                            _options.playerPref = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                            ' For mySpot, "custom" is stored as "specify". For other application
                            ' names the reverse happens: "specify" becomes "custom", and so does
                            ' any value when scaleX is 2. For example, on a 480-wide screen,
                            ' playerpref=internal is stored as "custom" and j stays 0.
                            If _applicationName = "mySpot" Then
                                If _options.playerPref = "custom" Then _options.playerPref = "specify"
                            Else
                                If _options.playerPref = "specify" Or scaleX = 2 Then
                                    If _options.playerPref = "specify" Then j = 1
                                    _options.playerPref = "custom"
                                End If
                            End If
                        ElseIf options(i).StartsWith("player=") Then
                            ' Double quotes are removed from the main player command, but not from
                            ' the per-player commands below.
                            _options.cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "").Replace(Chr(34), "")
                        ElseIf options(i).StartsWith("arguments=") Then
                            _options.cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf options(i).StartsWith("stream=") Then
                            _options.defaultStream = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf options(i).StartsWith("streamserver=") Then
                            _options.defaultStreamServer = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf options(i).StartsWith("streamdtv=") Then
                            _options.defaultStreamDTV = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf options(i).StartsWith("thumbquality=") Then
                            ' Lowercased so that Low, LOW and low all match. A value outside the
                            ' four known words leaves thumbQuality as it was.
                            [option] = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "").ToLower
                            If [option] = "low" Then
                                _options.thumbQuality = "86_48"
                            ElseIf [option] = "medium" Then
                                _options.thumbQuality = "120_68"
                            ElseIf [option] = "high" Then
                                _options.thumbQuality = "178_100"
                            ElseIf [option] = "veryhigh" Then
                                _options.thumbQuality = "512_288"
                            End If
                        ElseIf options(i).StartsWith("defaultview=") Then
                            _options.defaultView = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf options(i).StartsWith("nownext=") Then
                            _options.loadNowNext = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf options(i).StartsWith("fontsize=") Then
                            _options.fontSize = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf options(i).StartsWith("labelspacing=") Then
                            _options.labelSpacing = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                            ' On double-scale screens the file value is overridden, so
                            ' labelSpacing is always "large" there.
                            If scaleX = 2 Then _options.labelSpacing = "large"
                        ElseIf options(i).StartsWith("autoupdate=") Then
                            _options.autoUpdate = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf options(i).StartsWith("touchflo=") Then
                            _options.touchFlo = True
                        ElseIf options(i).StartsWith("itvmax=") Then
                            ' Integer.Parse throws on empty or non-numeric text, with the same
                            ' early stop as a bad Boolean.
                            _options.itvPlayerMax = Integer.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf options(i).StartsWith("showbbctv=") Then
                            _options.showBBCLiveTV = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                        End If
                    End If

                    ' Only when j is 1 is the file's value ignored for this player. It copies
                    ' whatever cmdline holds at that moment. So a player= line placed after
                    ' bbc_player= in the file gives the BBC player the earlier cmdline value, or
                    ' the default if no player= line came first.
                    If options(i).StartsWith("bbc_player=") Then
                        If j = 1 Then
                            _options.bbc_cmdline = _options.cmdline
                        Else
                            _options.bbc_cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        End If

                    ElseIf options(i).StartsWith("bbc_arguments=") Then
                        _options.bbc_cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("bbc_streamsetting=") Then
                        _options.bbc_streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.bbc_streamSetting = "private" Then _options.bbc_streamSetting = "direct"
                        _options.bbc_streamSetting = "direct"

                    ElseIf options(i).StartsWith("youtube_player=") Then
                        _options.youtube_cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("youtube_arguments=") Then
                        _options.youtube_cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("youtube_streamsetting=") Then
                        _options.youtube_streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.youtube_streamSetting = "private" Then _options.youtube_streamSetting = "direct"
                        _options.youtube_streamSetting = "direct"

                    ElseIf options(i).StartsWith("rtmp_player=") Then
                        _options.rtmp_cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("rtmp_arguments=") Then
                        _options.rtmp_cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("rtmp_streamsetting=") Then
                        _options.rtmp_streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.rtmp_streamSetting = "private" Then _options.rtmp_streamSetting = "direct"
                        _options.rtmp_streamSetting = "direct"

                    ElseIf options(i).StartsWith("tv_player=") Then
                        If j = 1 Then
                            _options.tv_cmdline = _options.cmdline
                        Else
                            _options.tv_cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        End If

                    ElseIf options(i).StartsWith("tv_arguments=") Then
                        _options.tv_cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("tv_streamsetting=") Then
                        _options.tv_streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.tv_streamSetting = "private" Then _options.tv_streamSetting = "direct"
                        _options.tv_streamSetting = "direct"

                    ElseIf options(i).StartsWith("radio_player=") Then
                        If j = 1 Then
                            _options.radio_cmdline = _options.cmdline
                        Else
                            _options.radio_cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        End If

                    ElseIf options(i).StartsWith("radio_arguments=") Then
                        _options.radio_cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("radio_streamsetting=") Then
                        _options.radio_streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.radio_streamSetting = "private" Then _options.radio_streamSetting = "direct"
                        _options.radio_streamSetting = "direct"


                    ElseIf options(i).StartsWith("download_player=") Then
                        If j = 1 Then
                            _options.download_cmdline = _options.cmdline
                        Else
                            _options.download_cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        End If

                    ElseIf options(i).StartsWith("download_arguments=") Then
                        _options.download_cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("download_streamsetting=") Then
                        _options.download_streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.download_streamSetting = "private" Then _options.download_streamSetting = "direct"
                        _options.download_streamSetting = "direct"

                    ElseIf options(i).StartsWith("flash_player=") Then
                        _options.flash_cmdline = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("flash_arguments=") Then
                        _options.flash_cmdlineArgs = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("flash_streamsetting=") Then
                        _options.flash_streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.flash_streamSetting = "private" Then _options.flash_streamSetting = "direct"
                        _options.flash_streamSetting = "direct"
                    ElseIf options(i).StartsWith("flash_swf=") Then
                        _options.flash_swf = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")

                    ElseIf options(i).StartsWith("download_path=") Then
                        ' Stored exactly as written. No check is made that the folder exists.
                        _options.downloadPath = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("download_onstart=") Then
                        _options.resumeDownloadOnStart = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("download_resumenext=") Then
                        _options.resumeNextOnCompletion = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                    ElseIf options(i).StartsWith("auto_reconnect=") Then
                        _options.autoReconnect = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                    ElseIf options(i).StartsWith("keep_alive=") Then
                        _options.keepAlive = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))


                    ElseIf options(i).StartsWith("library_sortorder=") Then
                        _options.librarySortOrder = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")

                    ElseIf options(i).StartsWith("note_globaltv=") Then
                        _options.note_globalTV = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("note_commerror=") Then
                        _options.note_commError = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("note_dwnlocal=") Then
                        _options.note_iPlayerDownloadLocal = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("note_dwnserver=") Then
                        _options.note_iPlayerDownloadServer = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("note_eplhighlights=") Then
                        _options.note_EPLHighlights = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("note_gprsusage=") Then
                        _options.note_GPRSUsage = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("note_digitaltv=") Then
                        _options.note_digitalTV = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                    ElseIf options(i).StartsWith("spotify_user=") Then
                        _options.spotifyUser = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("spotify_pwd=") Then
                        _options.spotifyPwd = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("album_artwork=") Then
                        ' CBool on a string accepts True/False text and numeric strings (zero is
                        ' False). It throws on anything else.
                        _options.showAlbumCovers = CBool(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("max_results=") Then
                        ' Parsed as an integer. A non-numeric value throws and stops the rest of
                        ' the file being read.
                        _options.maxSpotifyResults = Integer.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                    End If


                Next

                ' Version check and menu syncing only happen on a full load, after every line has
                ' been applied, so they see the final values.
                If Not customstreamonly Then

                    If _latestVersion <> "" And _latestVersion > _version And _options.autoUpdate Then
                        _autoUpdate = True
                    End If

                    ' Unknown values leave both stream menu items unchanged.
                    [option] = _options.defaultStream.ToLower
                    If [option] = "wifi" Then
                        _menuStream3G.Checked = False
                        _menuStreamWifi.Checked = True
                    ElseIf [option] = "3g" Then
                        _menuStreamWifi.Checked = False
                        _menuStream3G.Checked = True
                    End If

                    ' Each branch unchecks the other three items before checking its own, so the
                    ' menu never shows two sizes. For example, fontsize=Large checks only
                    ' _menuFontLarge.
                    [option] = _options.fontSize.ToLower
                    If [option] = "smallest" Then
                        _menuFontSmall.Checked = False
                        _menuFontNormal.Checked = False
                        _menuFontLarge.Checked = False
                        _menuFontSmallest.Checked = True
                    ElseIf [option] = "small" Then
                        _menuFontSmallest.Checked = False
                        _menuFontNormal.Checked = False
                        _menuFontLarge.Checked = False
                        _menuFontSmall.Checked = True
                    ElseIf [option] = "normal" Then
                        _menuFontSmallest.Checked = False
                        _menuFontSmall.Checked = False
                        _menuFontLarge.Checked = False
                        _menuFontNormal.Checked = True
                    ElseIf [option] = "large" Then
                        _menuFontSmallest.Checked = False
                        _menuFontSmall.Checked = False
                        _menuFontNormal.Checked = False
                        _menuFontLarge.Checked = True
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any parse or I/O failure is reported with the full exception text. Settings applied
            ' before the failing line are kept.
            showError(ex.ToString)
        Finally
            ' Closes the reader if an exception left it open between opening the file and the
            ' explicit Close.
            If Not optionsFile Is Nothing Then
                optionsFile.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads stream.ini using the same key=value, LF-split format as loadOptions. A missing file
    ''' leaves the streaming settings unchanged.
    ''' </summary>
    Private Sub loadStreamSettings()

        Dim vlcFile As StreamReader = Nothing

        Try

            Dim content As String, options() As String
            Dim i As Integer

            If File.Exists(programPath & "stream.ini") Then

                vlcFile = New StreamReader(programPath & "stream.ini")
                content = vlcFile.ReadToEnd()
                vlcFile.Close()

                options = content.Split(vbLf)
                For i = 0 To options.Length - 1

                    If options(i).StartsWith("streamsetting=") Then
                        ' Lowercased before comparing, so Private and PRIVATE are also turned into
                        ' "direct".
                        _options.streamSetting = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "").ToLower
                        If _options.streamSetting = "private" Then _options.streamSetting = "direct"
                    ElseIf options(i).StartsWith("vlcstream=") Then
                        _options.streamVLC = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("vlcmandatory=") Then
                        _options.mandatoryOnly = Boolean.Parse(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("vlcserverIP=") Then
                        _options.serverpublicIP = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("vlcprivateIP=") Then
                        _options.serverprivateIP = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("vlcvideocodec=") Then
                        _options.streamingCodec = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf options(i).StartsWith("vlcserverport=") Then
                        ' CInt throws on non-numeric text. That stops the loop, and later keys
                        ' such as the telnet settings are not read.
                        _options.streamingPort = CInt(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("vlctelnetport=") Then
                        _options.telnetPort = CInt(options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf options(i).StartsWith("vlctelnetpwd=") Then
                        _options.telnetPwd = options(i).Substring(options(i).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")

                    End If
                Next
            End If

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            If Not vlcFile Is Nothing Then
                vlcFile.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Sets screen size, orientation, scale and visible height from fixed tables. Widths or heights
    ''' outside the tables leave the matching fields unchanged. On the first call those fields still
    ''' hold zero or False.
    ''' </summary>
    Private Sub initResolution()

        ' A form whose Name contains PPC (case-sensitive) takes the full primary screen bounds.
        ' Any other form uses its own size.
        If Me.Name.IndexOf("PPC") > -1 Then
            screenWidth = Screen.PrimaryScreen.Bounds.Width
            screenHeight = Screen.PrimaryScreen.Bounds.Height
            _prevWidth = Screen.PrimaryScreen.Bounds.Width
            _prevHeight = Screen.PrimaryScreen.Bounds.Height
        Else
            screenWidth = Me.Size.Width
            ' 20 is added to the form's height in both screenHeight and _prevHeight, so the height
            ' tables below see the adjusted value. For example, a form 240 wide and 300 high gives
            ' screenHeight 320.
            screenHeight = Me.Size.Height + 20
            _prevWidth = Me.Size.Width
            _prevHeight = Me.Size.Height + 20
        End If

        ' Width alone decides orientation and scale. For example, 640 gives landscape, not
        ' widescreen, and scale 2, while 240 gives portrait and scale 1.
        Select Case screenWidth

            Case 800
                landscape = True
                widescreen = True
                scaleX = 2
                scaleY = 2

            Case 640
                landscape = True
                widescreen = False
                scaleX = 2
                scaleY = 2

            Case 480
                landscape = False
                widescreen = False
                scaleX = 2
                scaleY = 2

            Case 400
                landscape = True
                widescreen = True
                scaleX = 1
                scaleY = 1

            Case 320
                landscape = True
                widescreen = False
                scaleX = 1
                scaleY = 1

            Case 240
                landscape = False
                widescreen = False
                scaleX = 1
                scaleY = 1

        End Select

        ' Height has no 400 entry, so a 400x240 screen takes its visible height from the 240 case.
        Select Case screenHeight

            Case 800
                visibleHeight = 692

            Case 640
                visibleHeight = 528

            Case 480
                visibleHeight = 374

            Case 320
                visibleHeight = 268

            Case 240
                visibleHeight = 186

        End Select

    End Sub

    ''' <summary>
    ''' Must run after initResolution, since it reads the screen size and scale factors.
    ''' </summary>
    Private Sub initRenderer()

        Dim maxSize As Integer
        maxSize = screenWidth
        ' The larger dimension is used for both sides. For example, 240x320 gives a 320x320
        ' buffer, which covers the screen in either orientation.
        If screenHeight > screenWidth Then maxSize = screenHeight

        bufferBitmap = New Bitmap(maxSize, maxSize)
        bufferGraphics = Graphics.FromImage(bufferBitmap)

        klist = New Scroller.KList(0, 0, screenWidth, screenHeight, scaleX, scaleY)

    End Sub

    ''' <summary>
    ''' Menu event handler. Saves the section currently shown as the startup view, then shows a
    ''' single-button confirmation.
    ''' </summary>
    Private Sub setDefaultView(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim confirmbox As ConfirmDialog

        Try

            ' The first match in this order wins, so two checked items resolve to the earlier one.
            ' The channel markers in _baseURL are tested after ITV and before Spotify. When
            ' nothing matches, the default is iplayer_tv.
            If _menuBBCRadio.Checked Then
                _options.defaultView = "iplayer_radio"
            ElseIf _menuPremLeague.Checked Then
                _options.defaultView = "premier_league"
            ElseIf _menuEuropeanFootball.Checked Then
                _options.defaultView = "european_football"
            ElseIf _menuHighlights.Checked Then
                _options.defaultView = "sports_highlights"
            ElseIf _menuITVCatchUp.Checked Then
                _options.defaultView = "catchup_itv"
            ElseIf _baseURL.IndexOf("content.aspx?channel=four") > -1 Then
                _options.defaultView = "catchup_4od"
            ElseIf _baseURL.IndexOf("content.aspx?channel=five") > -1 Then
                _options.defaultView = "catchup_5od"
            ElseIf _baseURL.IndexOf("content.aspx?channel=msn") > -1 Then
                _options.defaultView = "catchup_msn"
            ElseIf _baseURL.IndexOf("content.aspx?channel=sbs") > -1 Then
                _options.defaultView = "sbs"
            ElseIf _menuSpotify.Checked Then
                _options.defaultView = "spotify"
            ElseIf _menuLiveTV.Checked Then
                _options.defaultView = "live_tv"
            ElseIf _menuLiveHDTV.Checked Then
                _options.defaultView = "digital_tv"
            ElseIf _menuLiveTVIndex.Checked Then
                _options.defaultView = "global_feeds"
            ElseIf _menuLiveRadio.Checked Then
                _options.defaultView = "live_radio"
            Else
                _options.defaultView = "iplayer_tv"
            End If

            ' Writes the whole settings object, not just defaultView.
            saveOptionsToFile()

            confirmbox = New ConfirmDialog
            confirmbox.Text = _applicationName
            ' Copies the screen metrics so the dialog lays itself out for the same resolution and
            ' scale as the main form.
            confirmbox.fontSize = fontSize
            confirmbox.screenHeight = screenHeight
            confirmbox.screenWidth = screenWidth
            confirmbox.scaleX = scaleX
            confirmbox.scaleY = scaleY

            confirmbox.QueryTitle.Text = "Default View Updated"
            confirmbox.QueryText.Text = "The current view is now set to load by default each time you start myPlayer"
            confirmbox.YesButton.Text = "OK"
            ' With the No button hidden, the Yes button is moved 38 pixels to the right.
            confirmbox.YesButton.Location = New Point(confirmbox.YesButton.Location.X + 38, confirmbox.YesButton.Location.Y)
            confirmbox.NoButton.Visible = False
            ' Modal. Any exception above, including one from the save, is silently swallowed by
            ' the empty Catch, so no message appears.
            confirmbox.ShowDialog()
            confirmbox.Dispose()

        Catch ex As Exception

        End Try

    End Sub

End Class
