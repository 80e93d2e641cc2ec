' Handles the OK and close clicks for the info panel and the settings screens on the main form.
' The save handlers read each control on _optionsPanel or _streamPanel by type and name, copy its
' value into _options, persist the result (saveOptionsToFile, or stream.ini written directly),
' then dispose the panel, replace it with an empty Panel and call showMenu. clickInfo and
' closeInfo share _infoPanel, and its Tag passes a deferred note from one to the other. The info
' fetch runs on a new Thread running InfoThread, which reports back through its ProcessInfo and
' ErrorMessage events. Values are always copied into _options before the panel that holds them is
' disposed, since the controls are the only source of the new settings.
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ' Class-scoped Variables

    Private Sub clickInfo(ByVal sender As Object, ByVal e As System.EventArgs)

        ' While _updateMandatory is set, clicks on items are ignored completely: no highlight, no
        ' notice and no info fetch.
        If _updateMandatory Then
            ' do nothing
        Else
            Try
                ' Terminate Active Download screen (if exists)
                If Not aThread Is Nothing Then
                    ' Only sets the terminate flag on the active download screen's thread; this
                    ' method does not wait for that thread to stop.
                    aThread.terminate = True
                End If

                ' Acts only when no info panel is open, so a second click while one is showing
                ' does nothing until closeInfo has cleared _infoPanel.
                If _infoPanel Is Nothing Then
                    ' update klist.infohighlight
                    If _optionsPanel.Controls.Count = 0 And Not e Is Nothing Then
                        klist.infohighlight = CType(sender, Control)
                        klist.updateInfoHighlight()
                        Me.Invalidate()
                    End If

                    ' Figure out which URL is associated
                    Dim note As String = ""

                    ' The note comes from the Tag of a PictureBox or TextBox sender. Any other
                    ' sender type, or a missing Tag, leaves the note empty.
                    If TypeOf sender Is PictureBox Then
                        Dim pb As PictureBox = CType(sender, PictureBox)
                        If Not pb.Tag Is Nothing Then
                            note = pb.Tag.ToString
                        End If
                    ElseIf TypeOf sender Is TextBox Then
                        Dim tb As TextBox = CType(sender, TextBox)
                        If Not tb.Tag Is Nothing Then
                            note = tb.Tag.ToString
                        End If
                    End If

                    ' strip [nostream]
                    note = note.Replace("[nostream]", "")

                    ' An empty note, including a Tag that held only "[nostream]", ends the click
                    ' here with no further action.
                    If note <> "" Then

                        ' The result is compared as text with "direct" and "myplayer" below, so
                        ' any other stream setting never shows the iPlayer notice.
                        Dim defaultStream As Object = getStreamSetting(True)

                        ' iPlayer Download information
                        If ((_baseURL.StartsWith(urlBBCiPlayer) Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1) And _
                            ((Not _options.note_iPlayerDownloadLocal And defaultStream = "direct") Or (Not _options.note_iPlayerDownloadServer And defaultStream = "myplayer")) And Not _applicationType = "Lite") Then

                            ' The download notice appears once for each stream mode. It needs an
                            ' iPlayer base URL, the note flag for the current mode still False,
                            ' and an application type other than "Lite". For example, with
                            ' defaultStream "direct" and note_iPlayerDownloadLocal False, the
                            ' notice shows, the flag is set True, and later clicks go straight to
                            ' the info fetch.
                            showInfo("High quality BBC iPlayer episodes can be downloaded to a storage location on your device." & vbNewLine & vbNewLine & _
                                     "To download the episode, click the download button displayed." & vbNewLine & vbNewLine & _
                                     "Please note: some of the newer episodes may not be immediately available for download.", "iPlayer Downloads")
                            ' The "_" prefix tells closeInfo to fetch this note once the notice is
                            ' dismissed, so the requested info still appears after the notice.
                            ' This line relies on showInfo having created _infoPanel.
                            _infoPanel.Tag = "_" & note
                            If defaultStream = "myplayer" Then
                                _options.note_iPlayerDownloadServer = True
                            Else
                                _options.note_iPlayerDownloadLocal = True
                            End If
                            ' Persists the flag just set, so this notice is not shown again for
                            ' this mode.
                            saveOptionsToFile()

                        Else
                            ' The info request runs on a separate thread. InfoThread gets the
                            ' form, base URL, current HTML and note, and returns its result
                            ' through the events wired up below.
                            Dim im As New InfoThread
                            Dim kThread As Thread
                            Dim depth As System.Threading.ThreadStart = New ThreadStart(AddressOf im.execThread)
                            kThread = New Thread(depth)

                            ' Handlers are attached before initThread and Start, so no event the
                            ' worker raises can arrive before it is subscribed.
                            AddHandler im.ProcessInfo, AddressOf processInfoEvent
                            AddHandler im.ErrorMessage, AddressOf errorMessageEvent

                            im.initThread(Me, _baseURL, _currentHTML, note)
                            kThread.Start()
                        End If

                    End If
                End If
            Catch ex As Exception
                ' Any failure in this handler, including a bad cast of sender, is shown as the
                ' full exception text.
                showError(ex.ToString)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Removes and disposes the info panel. If clickInfo tagged it with a "_"-prefixed note, this
    ''' method then starts the info fetch that was deferred for that note.
    ''' </summary>
    Private Sub closeInfo(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not _infoPanel Is Nothing Then
            ' reload the current screen if notification
            Dim note As String = ""
            If Not _infoPanel.Tag Is Nothing AndAlso TypeOf (_infoPanel.Tag) Is String Then
                note = _infoPanel.Tag

                ' A tag of "_abc" yields the note "abc", which is fetched. A tag without the
                ' prefix, or one that is not a String, yields "" and nothing more happens.
                If note.StartsWith("_") Then
                    note = note.Substring(1)
                Else
                    note = ""
                End If
            End If

            ' clean up
            mypanel.Controls.Remove(_infoPanel)
            ' Children are cleared before Dispose. The field is then set to Nothing so that
            ' clickInfo's Is Nothing check lets the next info panel open.
            _infoPanel.Controls.Clear()
            _infoPanel.Dispose()
            _infoPanel = Nothing
            _notificationURL = ""

            ' display new requested screen (if any)
            If note <> "" Then
                ' Same worker pattern as in clickInfo: handlers are attached and the thread is
                ' initialised before it starts.
                Dim im As New InfoThread
                Dim kThread As Thread
                Dim depth As System.Threading.ThreadStart = New ThreadStart(AddressOf im.execThread)
                kThread = New Thread(depth)

                AddHandler im.ProcessInfo, AddressOf processInfoEvent
                AddHandler im.ErrorMessage, AddressOf errorMessageEvent

                im.initThread(Me, _baseURL, _currentHTML, note)
                kThread.Start()
            End If

        End If
        ' Focus returns to the form whether or not an info panel was open.
        Me.Focus()
    End Sub


    ''' <summary>
    ''' Shared OK handler. When _streamPanel exists it handles either the icon selection screen or
    ''' another stream panel. Otherwise it reads the general options screen on _optionsPanel.
    ''' </summary>
    Private Sub saveOptions(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            If Not _streamPanel Is Nothing Then
                ' A stream panel with exactly 4 controls is treated as the icon selection screen.
                ' Any other count just saves _options as they stand and closes the panel, without
                ' reading any control.
                If _streamPanel.Controls.Count = 4 Then
                    For Each c As Control In _streamPanel.Controls

                        If TypeOf c Is TextBox Then
                            Try
                                ' New icon selection screen
                                Dim tb As TextBox = CType(c, TextBox)
                                ' The icon is accepted only if the file exists and its name ends
                                ' in ".png". The check is case-sensitive, so "ICON.PNG" falls
                                ' through to the Invalid Image message.
                                If File.Exists(tb.Text) And tb.Text.EndsWith(".png") Then
                                    Dim regKey As RegistryKey
                                    ' Opens the shortcut's StartInfo key for writing. The icon
                                    ' value is written only if the key exists and already holds at
                                    ' least one value; otherwise the panel still closes, with no
                                    ' message.
                                    regKey = Registry.LocalMachine.OpenSubKey("\Security\Shell\StartInfo\Start\" & _applicationName & ".lnk", True)
                                    If Not regKey Is Nothing AndAlso regKey.ValueCount > 0 Then

                                        regKey.SetValue("Icon", tb.Text, RegistryValueKind.String)
                                        showInfo("The " & _applicationName & " program icon has been updated. Please note: you may need to reset your device to refresh the Windows image cache.", "Icon Updated")

                                        ' Update the tag on the Button to be the same as the selected icon if required
                                        For Each op As Control In _optionsPanel.Controls
                                            ' Finds the options button by its exact caption and
                                            ' stores the new icon path in its Tag, so the button
                                            ' reflects the icon now in use.
                                            If TypeOf op Is Button AndAlso CType(op, Button).Text = "Update " & _applicationName & " Program Icon" Then
                                                CType(op, Button).Tag = tb.Text
                                                Exit For
                                            End If
                                        Next


                                    End If

                                    ' The panel closes only on the valid-png path. After a missing
                                    ' or wrong-format file it stays open, so the path can be
                                    ' corrected.
                                    _streamPanel.Dispose()
                                    _streamPanel = Nothing
                                ElseIf Not File.Exists(tb.Text) Then
                                    showInfo("Cannot find the image file:" & vbNewLine & vbNewLine & tb.Text, "Image Not Found")
                                Else
                                    showInfo("Please select an image in the png format (Portable Network Graphics). Ideally the image should also be 90 x 90 pixels." & vbNewLine & vbNewLine & tb.Text, "Invalid Image")
                                End If


                            Catch ex As Exception
                                ' icon not available
                                showError(ex.ToString)
                            End Try


                        End If
                    Next
                Else
                    ' Stream panels other than the icon screen write no control values here.
                    saveOptionsToFile()
                    _streamPanel.Dispose()
                    _streamPanel = Nothing
                End If

            Else

                ' quality records a change of thumbnail size and full records a change of font or
                ' label spacing. Together they decide below whether the page reloads.
                Dim quality As Boolean = False
                Dim full As Boolean = False

                For Each c As Control In _optionsPanel.Controls

                    ' CheckBoxes
                    If TypeOf c Is CheckBox Then
                        Dim ch As CheckBox = CType(c, CheckBox)

                        ' check_info is the only checkbox read here; any other checkbox on the
                        ' panel is ignored.
                        If ch.Name = "check_info" Then
                            _options.loadNowNext = ch.Checked
                        End If

                    ElseIf TypeOf c Is TextBox Then ' TextBoxes

                        Dim tb As TextBox = CType(c, TextBox)

                        Select Case tb.Name
                            Case "cmdline"
                                ' Text from " [" onward is dropped, so "\Windows\player.exe
                                ' [installed]" is stored as "\Windows\player.exe". Empty text
                                ' leaves the previous cmdline in place.
                                Dim cmd As String = tb.Text
                                If cmd <> "" Then
                                    If cmd.IndexOf(" [") > -1 Then
                                        cmd = cmd.Substring(0, cmd.IndexOf(" ["))
                                    End If
                                    _options.cmdline = cmd
                                End If

                            Case "cmdlineArgs"
                                _options.cmdlineArgs = tb.Text

                            ' On VGA screens the player preference arrives as the display text of
                            ' a TextBox rather than a combo index. Text matching neither option
                            ' leaves playerPref unchanged. The stored name for the custom choice
                            ' depends on _applicationName.
                            Case "playerpref_VGA"
                                Select Case tb.Text
                                    Case "Load streams with default association"
                                        _options.playerPref = "default"
                                    Case "Load streams with specified application"
                                        If _applicationName = "myPlayer" Then
                                            _options.playerPref = "custom"
                                        Else
                                            _options.playerPref = "specify"
                                        End If
                                    Case Else
                                        ' do nothing
                                End Select

                            Case "cmdlinecombo_VGA"
                                ' Line breaks are removed first, then the same " [" trimming as
                                ' for cmdline is applied.
                                Dim cmd As String = tb.Text.Replace(vbNewLine, "")

                                If cmd <> "" Then
                                    If cmd.IndexOf(" [") > -1 Then
                                        cmd = cmd.Substring(0, cmd.IndexOf(" ["))
                                    End If

                                    _options.cmdline = cmd
                                End If

                        End Select

                    ElseIf TypeOf c Is ComboBox Then ' ComboBoxes

                        Select Case CType(c, ComboBox).Name
                            Case "playerpref"

                                ' A SelectedIndex outside the listed cases, such as -1 with no
                                ' selection, leaves the setting unchanged. The same holds for
                                ' every combo box below.
                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        _options.playerPref = "default"
                                    Case 1

                                        If _applicationName = "myPlayer" Then
                                            _options.playerPref = "custom"
                                        Else
                                            _options.playerPref = "specify"
                                        End If

                                End Select

                            Case "StreamQuality"
                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        ' The menu check marks are kept in step with the stored
                                        ' value, so exactly one of the two stream menu items is
                                        ' checked.
                                        _options.defaultStream = "wifi"
                                        _menuStream3G.Checked = False
                                        _menuStreamWifi.Checked = True
                                    Case 1
                                        _options.defaultStream = "3g"
                                        _menuStreamWifi.Checked = False
                                        _menuStream3G.Checked = True
                                End Select

                            Case "StreamQualityServer"
                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        _options.defaultStreamServer = "wifi"
                                    Case 1
                                        _options.defaultStreamServer = "3g"
                                    Case 2
                                        _options.defaultStreamServer = "hd"
                                End Select

                            Case "StreamQualityDTV"
                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        _options.defaultStreamDTV = "wifi"
                                    Case 1
                                        _options.defaultStreamDTV = "3g"
                                    Case 2
                                        _options.defaultStreamDTV = "hd"
                                End Select

                            Case "FontSize"
                                ' The old value is kept to detect a change. For example, moving
                                ' from "normal" to "large" sets full, which forces a page reload
                                ' below.
                                Dim oldFont As Object = _options.fontSize
                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        _options.fontSize = "smallest"
                                        ' All four font menu items are cleared and only the chosen
                                        ' one is checked, keeping the menu consistent with
                                        ' fontSize.
                                        _menuFontSmall.Checked = False
                                        _menuFontNormal.Checked = False
                                        _menuFontLarge.Checked = False
                                        _menuFontSmallest.Checked = True
                                    Case 1
                                        _options.fontSize = "small"
                                        _menuFontSmallest.Checked = False
                                        _menuFontNormal.Checked = False
                                        _menuFontLarge.Checked = False
                                        _menuFontSmall.Checked = True
                                    Case 2
                                        _options.fontSize = "normal"
                                        _menuFontSmallest.Checked = False
                                        _menuFontSmall.Checked = False
                                        _menuFontLarge.Checked = False
                                        _menuFontNormal.Checked = True
                                    Case 3
                                        _options.fontSize = "large"
                                        _menuFontSmallest.Checked = False
                                        _menuFontSmall.Checked = False
                                        _menuFontNormal.Checked = False
                                        _menuFontLarge.Checked = True
                                End Select

                                If oldFont <> _options.fontSize Then
                                    full = True
                                End If

                            Case "LabelSpacing"
                                Dim oldSpacing As Object = _options.labelSpacing

                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        _options.labelSpacing = "normal"
                                    Case 1
                                        _options.labelSpacing = "large"
                                    Case 2
                                        _options.labelSpacing = "largest"
                                End Select

                                If oldSpacing <> _options.labelSpacing Then
                                    full = True
                                End If

                            Case "ImageQuality"
                                Dim oldQuality As Object = _options.thumbQuality

                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        _options.thumbQuality = "86_48"
                                    Case 1
                                        _options.thumbQuality = "120_68"
                                    Case 2
                                        _options.thumbQuality = "178_100"
                                    Case 3
                                        _options.thumbQuality = "512_288"
                                End Select

                                ' A thumbnail change only triggers a reload on iPlayer or search
                                ' pages; see the reload condition below.
                                If oldQuality <> _options.thumbQuality Then
                                    quality = True
                                End If

                            Case "ITVmax"
                                Select Case CType(c, ComboBox).SelectedIndex
                                    Case 0
                                        ' The index maps to 5, 10, 15 or 20 in steps of five.
                                        _options.itvPlayerMax = 5
                                    Case 1
                                        _options.itvPlayerMax = 10
                                    Case 2
                                        _options.itvPlayerMax = 15
                                    Case 3
                                        _options.itvPlayerMax = 20
                                End Select

                        End Select
                    End If
                Next

                ' save options to .ini file
                saveOptionsToFile()

                ' set _optionsPanel to be disposed by garbage collection
                _optionsPanel.Dispose()
                ' draw menu
                _optionsPanel = New Panel()

                ' The menu is shown after _optionsPanel has been replaced by a new empty Panel, so
                ' the options controls are not shown again.
                showMenu()

                ' reload if required (i.e. if new image quality or new font / spacing)
                If ((quality And (_baseURL.IndexOf(urlBBCiPlayer) > -1 Or _baseURL.IndexOf("category=search") > -1)) Or full) Then
                    ' The page reloads when thumbnail quality changed on an iPlayer or search
                    ' page, or whenever font or spacing changed. For example, a quality change on
                    ' any other page just scrolls back to the top.
                    refreshPage()
                Else
                    If Not _headerLogo Is Nothing Then
                        ' The scroll position is reset only when a header logo is present.
                        mypanel.AutoScrollPosition = New Point(0, 0)
                        _scrollOffset = 0
                    End If
                End If

            End If
        Catch ex As Exception
            ' If an exception occurs before the panel is disposed, the options screen stays open
            ' and the message is shown.
            showError(ex.ToString)
        End Try

    End Sub

    Private Sub saveStreamSettings(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim write As StreamWriter = Nothing

        Try

            ' stream.ini is rewritten from scratch on every save. Only controls present on the
            ' panel are written, in control order, so a key whose control is absent disappears
            ' from the file. The ports are converted first, so non-numeric text throws before
            ' the file is overwritten.
            For Each c As Control In _optionsPanel.Controls
                If TypeOf c Is TextBox AndAlso (c.Name = "serverPort" Or c.Name = "telnetPort") Then
                    ' The converted value is thrown away; the cast exists only to validate the
                    ' port. Text such as "80a" throws here, and the Catch shows the error while
                    ' stream.ini is left untouched and the panel stays open.
                    Dim port As Integer = CType(c.Text, Integer)
                End If
            Next
            ' False overwrites the file. programPath is joined directly to the file name, so it
            ' must already end with a path separator.
            write = New StreamWriter(programPath & "stream.ini", False)

            For Each c As Control In _optionsPanel.Controls

                If TypeOf c Is CheckBox Then
                    Dim cb As CheckBox = CType(c, CheckBox)

                    If cb.Name = "check_vlc" Then
                        ' Booleans are written in lower case, for example "vlcstream=true".
                        write.Write("vlcstream=" & cb.Checked.ToString.ToLower & vbNewLine)
                        _options.streamVLC = cb.Checked
                    ElseIf cb.Name = "check_mandatory" Then
                        write.Write("vlcmandatory=" & cb.Checked.ToString.ToLower & vbNewLine)
                        _options.mandatoryOnly = cb.Checked
                    End If

                ElseIf TypeOf c Is TextBox Then
                    Dim ch As TextBox = CType(c, TextBox)

                    Select Case ch.Name
                        Case "serverIP"
                            write.Write("vlcserverIP=" & ch.Text & vbNewLine)
                            _options.serverpublicIP = ch.Text
                        Case "privateIP"
                            write.Write("vlcprivateIP=" & ch.Text & vbNewLine)
                            _options.serverprivateIP = ch.Text
                        Case "serverPort"
                            write.Write("vlcserverport=" & ch.Text & vbNewLine)
                            ' Port values are stored in _options exactly as typed; they were
                            ' checked as numeric above.
                            _options.streamingPort = ch.Text
                        Case "telnetPort"
                            write.Write("vlctelnetport=" & ch.Text & vbNewLine)
                            _options.telnetPort = ch.Text
                        Case "telnetPwd"
                            write.Write("vlctelnetpwd=" & ch.Text & vbNewLine)
                            _options.telnetPwd = ch.Text
                    End Select

                ElseIf TypeOf c Is ComboBox Then
                    Dim cb As ComboBox = CType(c, ComboBox)

                    If cb.Name = "stream_setting" Then
                        ' do nothing
                    Else
                        ' Every combo box except stream_setting is taken as the codec selector,
                        ' and its selected item text is both written and stored.
                        write.Write("vlcvideocodec=" & cb.Items(cb.SelectedIndex).ToString & vbNewLine)
                        _options.streamingCodec = cb.Items(cb.SelectedIndex).ToString
                    End If

                End If
            Next

            ' Closed explicitly before the panel is torn down. The Finally below closes it again,
            ' and closing a StreamWriter twice is harmless.
            write.Close()

            ' set _optionsPanel to be disposed by garbage collection
            _optionsPanel.Dispose()
            ' draw menu
            _optionsPanel = New Panel()

            showMenu()

            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If


        Catch ex As Exception
            showError(ex.ToString)
        Finally
            ' If writing fails partway, the writer is still closed here, so stream.ini keeps only
            ' the lines already written.
            If Not write Is Nothing Then write.Close()
        End Try

    End Sub

    ' New download settings screen
    Private Sub saveDownloadSettings(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            For Each c As Control In _optionsPanel.Controls

                If TypeOf c Is TextBox Then
                    Dim ch As TextBox = CType(c, TextBox)

                    If ch.Name = "download_folder" Then
                        ' All leading backslashes are removed, so "\\Storage Card\Video" becomes
                        ' "Storage Card\Video".
                        Dim folder As String = ch.Text.TrimStart("\")

                        ' A folder that does not exist, or one equal to the current path, changes
                        ' nothing. The options are still saved and the screen still closes, with
                        ' no message.
                        If Directory.Exists(folder) Then
                            If _options.downloadPath <> folder Then

                                ' stop all downloads and let user update
                                If Not eThread Is Nothing AndAlso eThread.downloadInitiated Then
                                    Dim md As New ConfirmDialog
                                    md.Text = _applicationName
                                    md.fontSize = fontSize
                                    md.screenHeight = screenHeight
                                    md.screenWidth = screenWidth
                                    md.scaleX = scaleX
                                    md.scaleY = scaleY
                                    md.QueryTitle.Text = "Update Download Folder"
                                    md.QueryText.Text = "You cannot update the download folder whilst there are downloads pending. Stop all downloads now?"
                                    md.ShowDialog()

                                    If md.result = "yes" Then
                                        ' Stop all downloads
                                        eThread.stopall = True

                                        ' refresh screen
                                        _optionsPanel.Invalidate()
                                        ' Pumping messages and then sleeping two seconds gives the
                                        ' download thread time to act on stopall before files are
                                        ' moved. Nothing here confirms that it has actually
                                        ' stopped.
                                        Application.DoEvents()
                                        Thread.Sleep(2000)

                                    Else
                                        Exit Sub
                                    End If
                                End If


                                If Directory.Exists(_options.downloadPath) Then
                                    ' Only library files count: .mov, .mp4 and .mp3 files, plus
                                    ' .xml files whose path contains "\b0". All the extension
                                    ' checks are case-sensitive.
                                    Dim arr As String() = getFolderFiles(_options.downloadPath)
                                    Dim noFiles As Integer = 0

                                    For idx As Integer = 0 To arr.Length - 1
                                        If arr(idx).EndsWith(".mov") Or arr(idx).EndsWith(".mp4") Or arr(idx).EndsWith(".mp3") Or (arr(idx).EndsWith(".xml") And arr(idx).IndexOf("\b0") > -1) Then
                                            noFiles += 1
                                        End If
                                    Next

                                    If noFiles > 0 Then

                                        Dim md As New ConfirmDialog
                                        md.Text = _applicationName
                                        md.fontSize = fontSize
                                        md.screenHeight = screenHeight
                                        md.screenWidth = screenWidth
                                        md.scaleX = scaleX
                                        md.scaleY = scaleY
                                        md.QueryTitle.Text = "Move Existing Files"
                                        md.QueryText.Text = "Do you want to move the existing files in your library to the new folder specified?"
                                        md.ShowDialog()

                                        If md.result = "yes" Then
                                            ' Each file keeps its name and moves to the new
                                            ' folder, so "old\b01.xml" becomes folder &
                                            ' "\b01.xml". A failed move is skipped silently, so
                                            ' that file stays in the old folder with no message.
                                            For idxFile As Integer = 0 To arr.Length - 1
                                                If arr(idxFile).EndsWith(".mov") Or arr(idxFile).EndsWith(".mp4") Or arr(idxFile).EndsWith(".mp3") Or (arr(idxFile).EndsWith(".xml") And arr(idxFile).IndexOf("\b0") > -1) Then
                                                    Try
                                                        Dim temp As String = arr(idxFile)
                                                        Dim newfile As String = arr(idxFile)

                                                        If newfile.IndexOf("\") > -1 Then
                                                            newfile = folder & "\" & newfile.Substring(newfile.LastIndexOf("\") + 1)
                                                        End If

                                                        File.Move(temp, newfile)

                                                    Catch ex As Exception

                                                    End Try
                                                End If
                                            Next
                                        End If


                                    End If

                                End If

                                ' The new path is stored whether or not any files were moved.
                                _options.downloadPath = folder

                                If Not eThread Is Nothing Then
                                    Dim mythread As Integer = 0
                                    If _options.autoReconnect Then
                                        mythread = 10
                                    End If
                                    ' The download thread is re-initialised with the new path. It
                                    ' receives 10 when autoReconnect is on and 0 otherwise.
                                    eThread.initThread(Me, _baseURL, _options.downloadPath, _options.resumeNextOnCompletion, mythread, _options.debugmode)
                                End If

                            End If
                        End If
                    End If
                End If
            Next

            ' save options to .ini file
            saveOptionsToFile()

            ' set _optionsPanel to be disposed by garbage collection
            _optionsPanel.Dispose()
            ' draw menu
            _optionsPanel = New Panel()
            showMenu()

            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If


        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

    ' Spotify settings screen
    Private Sub saveSpotifySettings(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            For Each c As Control In _optionsPanel.Controls

                If TypeOf c Is TextBox Then
                    Dim tb As TextBox = CType(c, TextBox)

                    If tb.Name = "spotify_user" Then
                        ' The password is stored as typed; encryptParam is applied only when it is
                        ' appended to the Spotify links below.
                        _options.spotifyUser = tb.Text
                    ElseIf tb.Name = "spotify_pwd" Then
                        _options.spotifyPwd = tb.Text
                    ElseIf tb.Name = "maxresults_VGA" Then
                        If tb.Text.IndexOf("Max results returned: ") > -1 Then
                            ' The VGA text box holds "Max results returned: N", and N is parsed:
                            ' "Max results returned: 15" gives 15. Text without that prefix is
                            ' ignored. A non-numeric N throws, and the Catch shows the error
                            ' before anything is saved.
                            _options.maxSpotifyResults = Integer.Parse(tb.Text.Replace("Max results returned: ", ""))
                        End If
                    End If
                ElseIf TypeOf c Is CheckBox Then
                    Dim ch As CheckBox = CType(c, CheckBox)

                    If ch.Name = "album_artwork" Then
                        _options.showAlbumCovers = ch.Checked
                    End If

                ElseIf TypeOf c Is ComboBox Then
                    Dim cb As ComboBox = CType(c, ComboBox)

                    ' The index maps to 5, 10, 15 or 20 results.
                    If cb.Name = "maxresults" Then
                        Select Case cb.SelectedIndex
                            Case 0
                                _options.maxSpotifyResults = 5
                            Case 1
                                _options.maxSpotifyResults = 10
                            Case 2
                                _options.maxSpotifyResults = 15
                            Case 3
                                _options.maxSpotifyResults = 20
                        End Select
                    End If
                End If

            Next

            ' save options to .ini file
            saveOptionsToFile()

            ' set _optionsPanel to be disposed by garbage collection
            _optionsPanel.Dispose()
            ' draw menu
            _optionsPanel = New Panel()

            ' If the Spotify page is already shown, its links (link labels and the navigation
            ' icons) are patched in place instead of reloaded. Everything from "&max=" onward is
            ' replaced, so "...&max=10&user=a&pwd=x" becomes "...&max=15&user=a&pwd=" plus the
            ' encryptParam result.
            If _baseURL = urlSpotify Then
                For Each c As Control In mypanel.Controls
                    ' Only link labels and navigation icons whose Tag already contains "&max=" are
                    ' rewritten; any other control keeps its Tag.
                    If TypeOf c Is LinkLabel Or c.Name.StartsWith("navicon_") Then
                        If Not c.Tag Is Nothing AndAlso c.Tag.ToString.IndexOf("&max=") > -1 Then
                            c.Tag = c.Tag.ToString.Substring(0, c.Tag.ToString.IndexOf("&max=")) & "&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                        End If
                    End If
                Next
            Else
                ' When another page is showing, the app switches to the Spotify page and reloads
                ' it, so the new settings take effect there.
                _baseURL = urlSpotify
                refreshPage()
            End If


            ' The menu is redrawn after the links have been patched or the page reloaded.
            showMenu()

            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub



End Class
