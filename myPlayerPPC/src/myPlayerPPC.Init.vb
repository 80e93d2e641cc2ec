Partial Public Class myPlayerPPC
    Inherits Form


    'Resolution

    ''' <summary>
    ''' Loads the options from the options.ini file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub loadOptions(ByVal customstreamonly As Boolean)
        ' The reader is declared outside the Try so the Finally block can still close it if
        ' ReadToEnd throws before the explicit Close runs.
        Dim reader As IO.StreamReader = Nothing

        Try
            ' This flag is set to 1 only when a playerpref line with the value "specify" is
            ' converted to "custom". Later tv_player and radio_player lines then copy the general
            ' player command line instead of their own value. This only works when the playerpref
            ' line, and the player line, come earlier in the file than the tv_ and radio_ lines.
            Dim legacy As Integer = 0

            ' If the file is missing, the method does nothing, so every option and every menu
            ' check keeps the value it had before.
            If IO.File.Exists(programPath & "options.ini") = True Then
                reader = New IO.StreamReader(programPath & "options.ini")
                Dim content As String = reader.ReadToEnd
                reader.Close()

                ' Splitting on line feed alone leaves a trailing carriage return on each line of a
                ' CRLF file, which is why every value below has vbCr stripped.
                Dim contents() As String = content.Split(vbLf)
                Dim cnt As Integer
                For cnt = 0 To contents.Length - 1
                    ' When customstreamonly is True, this whole block of general settings is
                    ' skipped. Only the rtmp_, tv_, radio_, download, note and spotify keys below
                    ' are read, and the menu check marks are left alone.
                    If customstreamonly = False Then
                        If contents(cnt).StartsWith("debugmode=") Then
                            ' Boolean.Parse accepts only "True" or "False" (any case). Any other
                            ' text throws, and the outer Catch then ends the whole loop, so
                            ' settings on later lines are not loaded and the menu checks are not
                            ' synced.
                            _options.debugmode = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf contents(cnt).StartsWith("regkey=") Then
                            _options.registrationKey = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf contents(cnt).StartsWith("playerpref=") Then
                            _options.playerPref = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                            ' In mySpot, "custom" is turned into "specify". In any other
                            ' application, "specify" becomes "custom". Any value also becomes
                            ' "custom" when scaleX is 2. scaleX is set by initResolution, so it
                            ' must run before this method for the VGA override to apply.
                            If _applicationName = "mySpot" Then
                                'mySpot only uses a specified player
                                If _options.playerPref = "custom" Then
                                    _options.playerPref = "specify"
                                End If
                            Else
                                'Change player specify to custom
                                If _options.playerPref = "specify" Or scaleX = 2 Then
                                    If _options.playerPref = "specify" Then legacy = 1
                                    _options.playerPref = "custom"
                                End If
                            End If
                        ElseIf contents(cnt).StartsWith("player=") Then
                            ' Double quotes are removed from the stored command line, so a quoted
                            ' path such as "\Program Files\x.exe" is kept without its quotes.
                            _options.cmdline = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "").Replace("""", "")
                        ElseIf contents(cnt).StartsWith("arguments=") Then
                            _options.cmdlineArgs = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf contents(cnt).StartsWith("stream=") Then
                            _options.defaultStream = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf contents(cnt).StartsWith("streamserver=") Then
                            _options.defaultStreamServer = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf contents(cnt).StartsWith("streamdtv=") Then
                            ' The value goes through a local string first and is then stored
                            ' unchanged. The result is the same as the other plain string keys.
                            Dim tmpStreamDTV As String = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                            _options.defaultStreamDTV = tmpStreamDTV
                        ElseIf contents(cnt).StartsWith("thumbquality=") Then
                            ' The value is lowercased, so "High" and "HIGH" both match. Any word
                            ' not in the four listed leaves thumbQuality unchanged. For example,
                            ' "medium" stores "120_68".
                            Dim tmp As String = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "").ToLower
                            If tmp = "low" Then
                                _options.thumbQuality = "86_48"
                            ElseIf tmp = "medium" Then
                                _options.thumbQuality = "120_68"
                            ElseIf tmp = "high" Then
                                _options.thumbQuality = "178_100"
                            ElseIf tmp = "veryhigh" Then
                                _options.thumbQuality = "512_288"
                            End If
                        ElseIf contents(cnt).StartsWith("defaultview=") Then
                            _options.defaultView = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                            ' The old iplayer_tv and iplayer_radio view names are mapped to their
                            ' live_ equivalents, so an older options file still opens a view that
                            ' setDefaultView can write back.
                            If _options.defaultView = "iplayer_tv" Then _options.defaultView = "live_tv"
                            If _options.defaultView = "iplayer_radio" Then _options.defaultView = "live_radio"
                        ElseIf contents(cnt).StartsWith("nownext=") Then
                            _options.loadNowNext = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf contents(cnt).StartsWith("fontsize=") Then
                            _options.fontSize = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        ElseIf contents(cnt).StartsWith("labelspacing=") Then
                            ' This is read from the file and then replaced with "large" when
                            ' scaleX is 2, so on the resolutions initResolution scales by 2 the
                            ' stored value has no effect.
                            _options.labelSpacing = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                            'Override for VGA resolution
                            If scaleX = 2 Then _options.labelSpacing = "large"
                        ElseIf contents(cnt).StartsWith("autoupdate=") Then
                            _options.autoUpdate = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf contents(cnt).StartsWith("touchflo=") Then
                            ' Only the key's presence is checked. "touchflo=False" still sets
                            ' touchFlo to True.
                            _options.touchFlo = True
                        ElseIf contents(cnt).StartsWith("itvmax=") Then
                            ' Integer.Parse throws on an empty or non-numeric value, which aborts
                            ' the rest of the load in the same way as a bad boolean.
                            _options.itvPlayerMax = Integer.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        ElseIf contents(cnt).StartsWith("showbbctv=") Then
                            ' Like touchflo, only the key's presence is checked. Any value,
                            ' including "True", sets showBBCLiveTV to False.
                            _options.showBBCLiveTV = False
                        ElseIf contents(cnt).StartsWith("limitfeeds=") Then
                            _options.limitTVFeeds = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                        End If
                    End If

                    ' The keys from here down are read whatever customstreamonly is, so a
                    ' stream-only reload still refreshes the per-stream player settings.
                    If contents(cnt).StartsWith("rtmp_player=") Then
                        _options.rtmp_cmdline = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("rtmp_arguments=") Then
                        _options.rtmp_cmdlineArgs = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("rtmp_streamsetting=") Then
                        ' Whatever the file holds, the rtmp stream setting ends as "direct",
                        ' because the assignment after the "private" check overwrites it.
                        _options.rtmp_streamSetting = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.rtmp_streamSetting = "private" Then _options.rtmp_streamSetting = "direct"
                        _options.rtmp_streamSetting = "direct"

                    ElseIf contents(cnt).StartsWith("tv_player=") Then
                        ' The legacy case only triggers if the playerpref line was parsed earlier
                        ' in this same pass. The copied cmdline is whatever the player line has
                        ' set so far.
                        If legacy = 1 Then
                            'Use legacy player option 
                            _options.tv_cmdline = _options.cmdline
                        Else
                            _options.tv_cmdline = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        End If
                    ElseIf contents(cnt).StartsWith("tv_arguments=") Then
                        _options.tv_cmdlineArgs = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("tv_streamsetting=") Then
                        ' As with the rtmp setting, the final stored value is always "direct".
                        _options.tv_streamSetting = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.tv_streamSetting = "private" Then _options.tv_streamSetting = "direct"
                        _options.tv_streamSetting = "direct"

                    ElseIf contents(cnt).StartsWith("radio_player=") Then
                        ' This uses the same legacy rule as tv_player: the general player command
                        ' line is copied when playerpref was "specify".
                        If legacy = 1 Then
                            'Use legacy player option 
                            _options.radio_cmdline = _options.cmdline
                        Else
                            _options.radio_cmdline = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        End If
                    ElseIf contents(cnt).StartsWith("radio_arguments=") Then
                        _options.radio_cmdlineArgs = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("radio_streamsetting=") Then
                        ' As with the rtmp setting, the final stored value is always "direct".
                        _options.radio_streamSetting = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                        If _options.radio_streamSetting = "private" Then _options.radio_streamSetting = "direct"
                        _options.radio_streamSetting = "direct"

                    ElseIf contents(cnt).StartsWith("download_path=") Then
                        ' The path is stored as written, with no check that the folder exists.
                        _options.downloadPath = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("download_onstart=") Then
                        _options.resumeDownloadOnStart = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("download_resumenext=") Then
                        _options.resumeNextOnCompletion = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                    ElseIf contents(cnt).StartsWith("auto_reconnect=") Then
                        _options.autoReconnect = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("keep_alive=") Then
                        _options.keepAlive = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                    ElseIf contents(cnt).StartsWith("library_sortorder=") Then
                        _options.librarySortOrder = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")

                    ElseIf contents(cnt).StartsWith("note_globaltv=") Then
                        _options.note_globalTV = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("note_commerror=") Then
                        _options.note_commError = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("note_dwnlocal=") Then
                        _options.note_iPlayerDownloadLocal = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("note_dwnserver=") Then
                        _options.note_iPlayerDownloadServer = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("note_eplhighlights=") Then
                        _options.note_EPLHighlights = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("note_gprsusage=") Then
                        _options.note_GPRSUsage = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("note_digitaltv=") Then
                        _options.note_digitalTV = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("note_wifidtv=") Then
                        _options.note_wifiDTV = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))

                    ElseIf contents(cnt).StartsWith("spotify_user=") Then
                        _options.spotifyUser = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("spotify_pwd=") Then
                        _options.spotifyPwd = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("album_artwork=") Then
                        ' CBool accepts more forms than Boolean.Parse, such as numeric strings
                        ' ("0" gives False, "1" gives True). Unparseable text still throws into
                        ' the outer Catch.
                        _options.showAlbumCovers = CBool(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("max_results=") Then
                        ' The value must be a whole number, or the exception ends the load here.
                        _options.maxSpotifyResults = Integer.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    End If
                Next

                ' Auto-update and the menu sync only run on a full load, not on a stream-only
                ' reload.
                If customstreamonly = False Then
                    'If a new version exists then auto-update myPlayer
                    If _latestVersion <> "" And _latestVersion > _version And _options.autoUpdate = True Then
                        _autoUpdate = True
                    End If
                    ' The value is lowercased, so "WiFi" and "3G" match. Any other value leaves
                    ' both stream menu items as they were.
                    Select Case (_options.defaultStream.ToLower)
                        Case "wifi"
                            _menuStream3G.Checked = False
                            _menuStreamWifi.Checked = True
                        Case "3g"
                            _menuStreamWifi.Checked = False
                            _menuStream3G.Checked = True
                    End Select

                    ' Each case unchecks the other three size items before checking its own, so
                    ' exactly one font item ends checked. An unrecognised size leaves the menu
                    ' untouched.
                    Select Case _options.fontSize.ToLower
                        Case "smallest"
                            _menuFontSmall.Checked = False
                            _menuFontNormal.Checked = False
                            _menuFontLarge.Checked = False
                            _menuFontSmallest.Checked = True
                        Case "small"
                            _menuFontSmallest.Checked = False
                            _menuFontNormal.Checked = False
                            _menuFontLarge.Checked = False
                            _menuFontSmall.Checked = True
                        Case "normal"
                            _menuFontSmallest.Checked = False
                            _menuFontSmall.Checked = False
                            _menuFontLarge.Checked = False
                            _menuFontNormal.Checked = True
                        Case "large"
                            _menuFontSmallest.Checked = False
                            _menuFontSmall.Checked = False
                            _menuFontNormal.Checked = False
                            _menuFontLarge.Checked = True
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Any failure, whether from file access or parsing, is reported through showError.
            ' Options assigned before the failing line keep their new values.
            showError(ex.ToString)
        Finally
            ' The reader may already have been closed above. Closing a StreamReader a second time
            ' is harmless, so this only matters when an exception hit before the explicit Close.
            If reader Is Nothing = False Then reader.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Loads iPlayer captured stream settings from stream.ini file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub loadStreamSettings()
        ' The reader is declared outside the Try so the Finally can close it after a read error.
        Dim reader As IO.StreamReader = Nothing

        Try
            ' With no stream.ini present, every streaming option keeps its previous value.
            If IO.File.Exists(programPath & "stream.ini") = True Then
                reader = New IO.StreamReader(programPath & "stream.ini")
                Dim content As String = reader.ReadToEnd
                reader.Close()

                Dim contents() As String = content.Split(vbLf)
                Dim cnt As Integer
                For cnt = 0 To contents.Length - 1
                    ' Only the key's presence matters. streamSetting is set to "myplayer" whatever
                    ' follows the equals sign.
                    If contents(cnt).StartsWith("streamsetting=") Then
                        _options.streamSetting = "myplayer"
                    ElseIf contents(cnt).StartsWith("vlcstream=") Then
                        ' Boolean.Parse throws on anything other than True or False (any case).
                        ' The Catch then stops the loop, so later keys are not read.
                        _options.streamVLC = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("vlcmandatory=") Then
                        _options.mandatoryOnly = Boolean.Parse(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("vlcserverIP=") Then
                        ' The public and private server addresses are stored as raw text, with no
                        ' format check.
                        _options.serverpublicIP = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("vlcprivateIP=") Then
                        _options.serverprivateIP = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("vlcvideocodec=") Then
                        _options.streamingCodec = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    ElseIf contents(cnt).StartsWith("vlcserverport=") Then
                        ' CInt throws on an empty or non-numeric value. A value like "8080.6" is
                        ' rounded rather than rejected.
                        _options.streamingPort = CInt(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("vlctelnetport=") Then
                        _options.telnetPort = CInt(contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, ""))
                    ElseIf contents(cnt).StartsWith("vlctelnetpwd=") Then
                        _options.telnetPwd = contents(cnt).Substring(contents(cnt).IndexOf("=") + 1).Replace(vbCr, "").Replace(vbLf, "")
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors are shown to the user. Settings read before the failing line stay applied.
            showError(ex.ToString)
        Finally
            ' This closes the reader only if it was opened. A second Close after the one above
            ' does no harm.
            If reader Is Nothing = False Then reader.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Set the resolution to be used by myPlayer based on the device resolution
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub initResolution()
        ' Forms whose Name contains "PPC" take the full primary screen size. Other forms use their
        ' own client size, with 20 added to the height.
        If Me.Name.IndexOf("PPC") > -1 Then
            screenWidth = Screen.PrimaryScreen.Bounds.Width
            screenHeight = Screen.PrimaryScreen.Bounds.Height

            ' The starting size is also recorded in _prevWidth and _prevHeight, matching whichever
            ' source was used above.
            _prevWidth = Screen.PrimaryScreen.Bounds.Width
            _prevHeight = Screen.PrimaryScreen.Bounds.Height
        Else
            screenWidth = Me.Size.Width
            screenHeight = Me.Size.Height + 20

            _prevWidth = Me.Size.Width
            _prevHeight = Me.Size.Height + 20
        End If

        ' The width selects orientation and scale. Widths 480 and up use a scale of 2, and 400 and
        ' below use 1. A width not listed, such as 272, leaves landscape, widescreen and the scale
        ' factors at their earlier values.
        Select Case screenWidth
            Case 800
                'Wide screen (qHD)
                landscape = True : widescreen = True : scaleX = 2 : scaleY = 2
            Case 640
                'Landscape screen (VGA)
                landscape = True : widescreen = False : scaleX = 2 : scaleY = 2
            Case 480
                'PPC portrait screen (VGA)
                landscape = False : widescreen = False : scaleX = 2 : scaleY = 2
            Case 400
                'Wide screen (WQVGA)
                landscape = True : widescreen = True : scaleX = 1 : scaleY = 1
            Case 320
                'Landscape screen (QVGA)
                landscape = True : widescreen = False : scaleX = 1 : scaleY = 1
            Case 240
                'PPC portrait screen (QVGA)
                landscape = False : widescreen = False : scaleX = 1 : scaleY = 1
        End Select
        ' The height alone picks the usable drawing height. For example, a 480x640 portrait device
        ' gets scale 2 from its width and visibleHeight 528 from its height. A height not listed,
        ' such as 400, leaves visibleHeight unchanged.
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
    ''' Initialize the renderer object that will be used to draw the main menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub initRenderer()
        ' The buffer is a square whose side is the larger screen dimension, so it covers the
        ' screen in either orientation. For example, 240x320 gives a 320x320 bitmap.
        Dim bufferSize As Int32 = screenWidth
        If screenHeight > screenWidth Then bufferSize = screenHeight
        bufferBitmap = New Bitmap(bufferSize, bufferSize)
        ' All main-menu drawing goes through this Graphics object onto bufferBitmap. screenWidth
        ' and screenHeight must already be set by initResolution.
        bufferGraphics = Graphics.FromImage(bufferBitmap)

        ' The list is given the full screen area and the same scale factors initResolution chose,
        ' so its layout matches the rest of the UI.
        klist = New Scroller.KList(0, 0, screenWidth, screenHeight, Me.scaleX, Me.scaleY)
    End Sub
#Region "Menu"
    ''' <summary>
    ''' This handler saves whichever live view menu item is checked as the startup view. It takes
    ''' the first checked item in this order: live TV, HD TV, TV index, radio. If none is checked,
    ''' it falls back to digital_tv.
    ''' </summary>
    Private Sub setDefaultView(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If _menuLiveTV.Checked Then
                _options.defaultView = "live_tv"
            ElseIf _menuLiveHDTV.Checked Then
                _options.defaultView = "digital_tv"
            ElseIf _menuLiveTVIndex.Checked Then
                _options.defaultView = "global_feeds"
            ElseIf _menuLiveRadio.Checked Then
                _options.defaultView = "live_radio"
            Else
                'Default to digital TV
                _options.defaultView = "digital_tv"
            End If
            ' The new default is written out straight away through saveOptionsToFile, so it
            ' applies on the next start even if the application is not closed normally.
            saveOptionsToFile()

            Dim dlgConfirm As New ConfirmDialog
            dlgConfirm.Text = _applicationName
            ' The dialog is given the same font size, screen size and scale as the main form so it
            ' lays out at the current resolution.
            dlgConfirm.fontSize = fontSize : dlgConfirm.screenHeight = screenHeight : dlgConfirm.screenWidth = screenWidth : dlgConfirm.scaleX = scaleX : dlgConfirm.scaleY = scaleY
            dlgConfirm.QueryTitle.Text = "Default View Updated" : dlgConfirm.QueryText.Text = "The current view is now set to load by default each time you start myPlayer"
            ' The Yes button becomes a single OK button. It is moved 38 pixels right, and the No
            ' button is hidden.
            dlgConfirm.YesButton.Text = "OK" : dlgConfirm.YesButton.Location = New Point(dlgConfirm.YesButton.Location.X + 38, dlgConfirm.YesButton.Location.Y)
            dlgConfirm.NoButton.Visible = False
            dlgConfirm.ShowDialog()
            ' The dialog is disposed only after ShowDialog returns. An exception anywhere in this
            ' handler is swallowed without any message.
            dlgConfirm.Dispose()

        Catch ex As Exception
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Initialize application such as load options.ini file and any other configuration/data files used by myPlayer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub initApp()
        ' One reader variable is reused for the update check, the menu request and the search
        ' history. The Finally only closes the last one assigned.
        Dim reader As IO.StreamReader = Nothing

        Try
            Me.Text = _applicationName

            ' The install folder is taken from the assembly name with "PPC" removed, trying three
            ' roots in order. The first folder that exists wins. If none exists, programPath keeps
            ' its earlier value.
            If IO.Directory.Exists("\Program Files\" & _assemblyName.Replace("PPC", "") & "\") = True Then
                programPath = "\Program Files\" & _assemblyName.Replace("PPC", "") & "\"
            ElseIf IO.Directory.Exists("\Storage\Program Files\" & _assemblyName.Replace("PPC", "") & "\") Then
                programPath = "\Storage\Program Files\" & _assemblyName.Replace("PPC", "") & "\"
            ElseIf IO.Directory.Exists("\Storage Card\Program Files\" & _assemblyName.Replace("PPC", "") & "\") Then
                programPath = "\Storage Card\Program Files\" & _assemblyName.Replace("PPC", "") & "\"
            End If

            ' The version XML and the icon are copied into the AppToDate folder only if that
            ' folder exists and the source file is present.
            If IO.Directory.Exists("\Application Data\AppToDate\") Then
                If IO.File.Exists(programPath & _applicationName & "2.xml") = True Then
                    If IO.File.Exists("\Application Data\AppToDate\" & _applicationName & "2.xml") Then
                        Dim fi As New IO.FileInfo("\Application Data\AppToDate\" & _applicationName & "2.xml")
                        ' The destination's attributes are reset to Normal first, because
                        ' File.Copy with overwrite fails on a read-only target.
                        fi.Attributes = IO.FileAttributes.Normal
                    End If
                    IO.File.Copy(programPath & _applicationName & "2.xml", "\Application Data\AppToDate\" & _applicationName & "2.xml", True)
                End If
                If IO.File.Exists(programPath & _applicationName & ".ico") = True Then
                    If IO.File.Exists("\Application Data\AppToDate\" & _applicationName & ".ico") Then
                        Dim fi As New IO.FileInfo("\Application Data\AppToDate\" & _applicationName & ".ico")
                        fi.Attributes = IO.FileAttributes.Normal
                    End If
                    IO.File.Copy(programPath & _applicationName & ".ico", "\Application Data\AppToDate\" & _applicationName & ".ico", True)
                End If
            End If

            'Get latest version of myPlayer
            Try
                ' The version check runs in its own Try, so having no network or a failed request
                ' leaves _latestVersion unchanged and start-up continues.
                Dim req As Net.HttpWebRequest = Net.WebRequest.Create("http://www.updates.example/myPlayer/" & _applicationName & "2.xml")

                Dim resp As Net.HttpWebResponse = req.GetResponse

                reader = New IO.StreamReader(resp.GetResponseStream)
                Dim content As String = reader.ReadToEnd
                reader.Close() : resp.Close()

                If content.IndexOf("<version>") > -1 Then
                    ' The version is the text after the first "<version>" tag, up to the next "<".
                    ' For example, "<version>2.1</version>" gives "2.1".
                    _latestVersion = content.Substring(content.IndexOf("<version>") + 9)
                    _latestVersion = _latestVersion.Substring(0, _latestVersion.IndexOf("<"))
                End If
            Catch ex As Exception
            End Try

            'Load dynamic menu from server
            Try
                ' The list is reset before the request, so if the download fails the menu is empty
                ' rather than stale.
                _dynamicMenu = New ArrayList

                Dim req As Net.HttpWebRequest = Net.WebRequest.Create("http://203.0.113.10/content.aspx?viewmenu=" & _applicationName)
                Dim resp As Net.HttpWebResponse = req.GetResponse

                reader = New IO.StreamReader(resp.GetResponseStream)
                Dim content As String = reader.ReadToEnd
                reader.Close() : resp.Close()

                ' Each bracketed segment becomes one menu entry. For example, "[News][Sport]" adds
                ' "News" and then "Sport". A "[" with no later "]" makes Substring throw, which
                ' ends the loop but keeps the entries already added.
                Do While content.IndexOf("[") > -1
                    content = content.Substring(content.IndexOf("[") + 1)
                    Dim menuentry As String = content.Substring(0, content.IndexOf("]"))
                    _dynamicMenu.Add(menuentry)
                Loop
            Catch ex As Exception
            End Try

            ' Search history is only rebuilt when searches.txt exists. Otherwise _searchHistory
            ' stays as it was, possibly Nothing.
            If IO.File.Exists(programPath & "searches.txt") Then
                reader = New IO.StreamReader(programPath & "searches.txt")
                Dim allsearches As String() = reader.ReadToEnd.Split(vbLf)
                reader.Close()

                _searchHistory = New ArrayList
                Dim cnt As Integer
                For cnt = 0 To allsearches.Length - 1
                    ' Carriage returns and line feeds are stripped, and lines that end up empty
                    ' are skipped, so blank lines in the file do not become history entries.
                    If allsearches(cnt).Replace(vbCr, "").Replace(vbLf, "") <> "" Then
                        _searchHistory.Add(allsearches(cnt).Replace(vbCr, "").Replace(vbLf, ""))
                    End If
                Next
            End If

            'Clear myPlayer update file
            If IO.File.Exists(_applicationName & ".cab") Then
                ' The update package is looked for by a path relative to the working directory,
                ' not programPath. A failed delete is ignored so start-up is not interrupted.
                Try : IO.File.Delete(_applicationName & ".cab")
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Failures outside the inner Try blocks, such as copying files or reading the search
            ' history, are reported. The remaining steps after the failure are skipped.
            showError(ex.ToString)
        Finally
            ' This closes the most recently opened reader if one was created, covering reads that
            ' threw before their own Close.
            If reader Is Nothing = False Then reader.Close()
        End Try
    End Sub
End Class
