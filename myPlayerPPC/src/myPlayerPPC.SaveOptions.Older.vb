Imports System
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "Info Screen"

#Region "Display Info"
    Private Sub clickInfo(ByVal sender As Object, ByVal e As EventArgs)
        ' While an update is mandatory, every info request is ignored, so nothing else can be
        ' opened.
        If _updateMandatory = True Then Exit Sub

        Try
            ' Signals the running aThread to stop before new info content is loaded.
            If Not aThread Is Nothing Then aThread.terminate = True

            ' Works only when no info panel is open; a second tap while one is showing does
            ' nothing until closeInfo clears _infoPanel.
            If _infoPanel Is Nothing Then
                ' An empty options panel together with a real event means the user tapped an item
                ' in the list, so that item is highlighted; calls that pass a null EventArgs skip
                ' the highlight. Both sides of the test are always evaluated, so _optionsPanel
                ' must not be Nothing here; the save handlers always replace it with a new Panel
                ' rather than Nothing.
                If _optionsPanel.Controls.Count = 0 And Not e Is Nothing Then
                    '--'is a clickInfo event as opposed to the closing of an existing info screen
                    klist.infohighlight = CType(sender, Control)
                    klist.updateInfoHighlight()
                    Me.Invalidate()
                End If

                '--[_]get the screen ID
                Dim infoValue As String = ""
                ' The screen ID is carried in the Tag of the tapped picture or text box; any other
                ' sender, or a missing Tag, leaves infoValue empty and nothing is loaded.
                If TypeOf sender Is PictureBox Then
                    Dim s As PictureBox = CType(sender, PictureBox)
                    If Not s.Tag Is Nothing Then infoValue = s.Tag.ToString
                ElseIf TypeOf sender Is TextBox Then
                    Dim s As TextBox = CType(sender, TextBox)
                    If Not s.Tag Is Nothing Then infoValue = s.Tag.ToString
                End If

                '--'determine whether to load the information notes
                If Not infoValue = "" Then
                    ' The stream setting comes back as an Object and is compared with "direct" and
                    ' "myplayer" below, so the local or server download note is picked to match
                    ' the current mode.
                    Dim streamSetting As Object = getStreamSetting(True)
                    ' The note is shown only on iPlayer pages, only in non-Lite builds, and only
                    ' while the flag for the current mode is still False.
                    If ((_baseURL.StartsWith("http://www.bbc.co.uk/mobile/iplayer") _
                        Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1) _
                        And ((_options.note_iPlayerDownloadLocal = False And streamSetting = "direct") _
                        Or (_options.note_iPlayerDownloadServer = False And streamSetting = "myplayer"))) And _applicationType <> "Lite" Then
                        showInfo("High quality BBC iPlayer episodes can be downloaded to a storage location on your device." & vbCrLf & vbCrLf & "To download the episode, click the download button displayed." & vbCrLf & vbCrLf & "Please note: some of the newer episodes may not be immediately available for download.", "iPlayer Downloads")
                        ' The leading "_" marks the tag as a pending screen; for example,
                        ' infoValue "42" becomes "_42", and closeInfo strips the underscore and
                        ' loads screen 42 once the note is dismissed.
                        _infoPanel.Tag = "_" & infoValue
                        If streamSetting = "myplayer" Then _options.note_iPlayerDownloadServer = True Else _options.note_iPlayerDownloadLocal = True
                        ' The options are written at once so the flag change survives a restart
                        ' even if the user never opens the options screen.
                        saveOptionsToFile()
                    Else
                        ' The info text is fetched off the UI thread; the result comes back
                        ' through the ProcessInfo event and failures through ErrorMessage.
                        Dim iThread As InfoThread = New InfoThread()
                        Dim iThreadTask As Thread
                        Dim iThreadExec As New ThreadStart(AddressOf iThread.execThread)
                        iThreadTask = New Thread(iThreadExec)

                        ' The handlers are attached before Start so that an early event from the
                        ' thread is not lost.
                        AddHandler iThread.ProcessInfo, AddressOf processInfoEvent
                        AddHandler iThread.ErrorMessage, AddressOf errorMessageEvent

                        iThread.initThread(Me, _baseURL, _currentHTML, infoValue)
                        iThreadTask.Start()
                    End If
                End If
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

#End Region

#Region "Acknowledge Info"

    ''' <summary>
    ''' Closes the info panel and, if it was the download note, goes on to load the screen that the
    ''' user originally tapped.
    ''' </summary>
    Private Sub closeInfo(ByVal sender As Object, ByVal e As EventArgs)
        If Not _infoPanel Is Nothing Then
            ' are we force loading another screen?
            Dim forceRefresh As String = ""
            ' Only a String tag that starts with "_" is treated as a pending screen; for any other
            ' tag forceRefresh is set back to "" and nothing more is loaded.
            If Not _infoPanel.Tag Is Nothing AndAlso TypeOf _infoPanel.Tag Is String Then
                forceRefresh = CType(_infoPanel.Tag, String)
                If forceRefresh.StartsWith("_") Then forceRefresh = forceRefresh.Substring(1) Else forceRefresh = ""
            End If
            ' close the info panel
            mypanel.Controls.Remove(_infoPanel)
            ' The child controls are cleared and the panel is disposed and set to Nothing;
            ' clickInfo tests for Nothing to decide whether it may open a new panel.
            _infoPanel.Controls.Clear()
            _infoPanel.Dispose()
            _infoPanel = Nothing
            ' Any notification link tied to the closed panel is dropped along with the panel.
            _notificationURL = ""
            ' force loading another screen?
            If Not forceRefresh = "" Then
                ' Starts the same background fetch as clickInfo, with the screen ID taken from the
                ' tag.
                Dim iThread As InfoThread = New InfoThread()
                Dim iThreadTask As Thread
                Dim iThreadExec As New ThreadStart(AddressOf iThread.execThread)
                iThreadTask = New Thread(iThreadExec)

                AddHandler iThread.ProcessInfo, AddressOf processInfoEvent
                AddHandler iThread.ErrorMessage, AddressOf errorMessageEvent

                iThread.initThread(Me, _baseURL, _currentHTML, forceRefresh)
                iThreadTask.Start()
            End If
        End If
        ' Focus goes back to the form whether or not a panel was open.
        Me.Focus()
    End Sub

#End Region

#End Region

#Region "Options Screen"

#Region "Save Configuration"

#Region "General Options"

    ''' <summary>
    ''' Saves whichever options panel is showing: the stream panel when _streamPanel exists,
    ''' otherwise the general options panel.
    ''' </summary>
    Private Sub saveOptions(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not _streamPanel Is Nothing Then
                ' check wheter we are updating the stream panel
                If _streamPanel.Controls.Count = 4 Then
                    ' update the user selected program icon
                    For Each ctl As Control In _streamPanel.Controls
                        If TypeOf ctl Is TextBox Then
                            Dim imageFile As TextBox = CType(ctl, TextBox)
                            Try
                                ' The icon is set only for an existing file whose name ends in
                                ' ".png"; a missing file or another extension shows a message and
                                ' leaves the panel open so the user can correct the path.
                                If File.Exists(imageFile.Text) And imageFile.Text.EndsWith(".png") Then
                                    ' update the program icon
                                    Dim ipKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("\Security\Shell\StartInfo\Start\" & _applicationName & ".lnk", True)
                                    ' The icon is written only when the shortcut's registry key
                                    ' exists and already holds values; otherwise the file is
                                    ' accepted and the panel closes without any change.
                                    If Not ipKey Is Nothing AndAlso ipKey.ValueCount > 0 Then
                                        ipKey.SetValue("Icon", imageFile.Text, RegistryValueKind.String)
                                        showInfo("The " & _applicationName & " program icon has been updated. Please note: you may need to reset your device to refresh the Windows image cache.", "Icon Updated")
                                        For Each btnCtl As Control In _optionsPanel.Controls
                                            If TypeOf btnCtl Is Button AndAlso CType(btnCtl, Button).Text = "Update " & _applicationName & " Program Icon" Then
                                                ' The chosen path is kept in the Tag of the matching
                                                ' button, found by its caption, so the options panel
                                                ' still knows the current icon file.
                                                CType(btnCtl, Button).Tag = imageFile.Text
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' hide the stream panel
                                    _streamPanel.Dispose()
                                    _streamPanel = Nothing
                                ElseIf Not File.Exists(imageFile.Text) Then
                                    showInfo("Cannot find the image file:" & vbCrLf & vbCrLf & imageFile.Text, "Image Not Found")
                                Else
                                    showInfo("Please select an image in the png format (Portable Network Graphics). Ideally the image should also be 90 x 90 pixels." & vbCrLf & vbCrLf & imageFile.Text, "Invalid Image")
                                End If
                            Catch ex As Exception
                                showError(ex.ToString)
                            End Try
                        End If
                    Next

                Else
                    ' check all the other values
                    saveOptionsToFile()
                    ' hide the stream panel
                    _streamPanel.Dispose()
                    _streamPanel = Nothing
                End If

            Else
                ' check for any amended values
                Dim updatedImages As Boolean = False
                Dim updatedFontSize As Boolean = False
                For Each ctl As Control In _optionsPanel.Controls

                    If TypeOf ctl Is CheckBox Then
                        Dim s As CheckBox = CType(ctl, CheckBox)
                        Select Case s.Name
                            Case "check_info"
                                ' The check box sets loadNowNext directly, whether or not it
                                ' changed.
                                _options.loadNowNext = s.Checked
                        End Select

                    ElseIf TypeOf ctl Is TextBox Then
                        Dim s As TextBox = CType(ctl, TextBox)
                        Select Case s.Name

                            Case "cmdline"
                                Dim cmdlineValue As String = s.Text
                                If Not cmdlineValue = "" Then
                                    ' Only the text before the first " [" is kept; for example,
                                    ' "\Windows\player.exe [Player]" is stored as
                                    ' "\Windows\player.exe". An empty box leaves the stored
                                    ' command line unchanged.
                                    If cmdlineValue.IndexOf(" [") > -1 Then cmdlineValue = cmdlineValue.Substring(0, cmdlineValue.IndexOf(" ["))
                                    _options.cmdline = cmdlineValue
                                End If

                            Case "cmdlineArgs"
                                _options.cmdlineArgs = s.Text

                            ' This text-box form of the player choice is matched on exact wording;
                            ' any other text leaves playerPref as it was.
                            Case "playerpref_VGA" '--'for iPAQ
                                Select Case s.Text
                                    Case "Load streams with default association"
                                        _options.playerPref = "default"
                                    Case "Load streams with specified application"
                                        ' The same "specified application" choice is stored as
                                        ' "custom" when the application is named "myPlayer" and as
                                        ' "specify" otherwise.
                                        If _applicationName = "myPlayer" Then
                                            _options.playerPref = "custom"
                                        Else
                                            _options.playerPref = "specify"
                                        End If
                                End Select

                            Case "cmdlinecombo_VGA"
                                ' Line breaks are taken out before the " [" suffix is cut off, in
                                ' the same way as the "cmdline" box.
                                Dim cmdlineValue As String = s.Text.Replace(vbCrLf, "")
                                If Not cmdlineValue = "" Then
                                    If cmdlineValue.IndexOf(" [") > -1 Then cmdlineValue = cmdlineValue.Substring(0, cmdlineValue.IndexOf(" ["))
                                    _options.cmdline = cmdlineValue
                                End If
                        End Select

                    ElseIf TypeOf ctl Is ComboBox Then

                        If CType(ctl, ComboBox).Name = "playerpref" Then
                            ' An index outside 0 or 1, such as -1 with nothing selected, keeps the
                            ' previous playerPref.
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                Case 0
                                    _options.playerPref = "default"
                                Case 1
                                    If _applicationName = "myPlayer" Then
                                        _options.playerPref = "custom"
                                    Else
                                        _options.playerPref = "specify"
                                    End If
                            End Select

                        ElseIf CType(ctl, ComboBox).Name = "StreamQuality" Then
                            '--'iPlayer quality settings
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                ' The stream menu items are checked to match so that the menu and
                                ' the saved default agree.
                                Case 0
                                    _options.defaultStream = "wifi"
                                    _menuStream3G.Checked = False
                                    _menuStreamWifi.Checked = True
                                Case 1
                                    _options.defaultStream = "3g"
                                    _menuStreamWifi.Checked = False
                                    _menuStream3G.Checked = True
                            End Select

                        ElseIf CType(ctl, ComboBox).Name = "StreamQualityServer" Then
                            '--'server quality settings
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                Case 0
                                    _options.defaultStreamServer = "wifi"
                                Case 1
                                    _options.defaultStreamServer = "3g"
                                Case 2
                                    _options.defaultStreamServer = "hd"
                            End Select

                        ElseIf CType(ctl, ComboBox).Name = "StreamQualityDTV" Then
                            '--'dtv quality settings
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                Case 0
                                    _options.defaultStreamDTV = "wifi"
                                Case 1
                                    _options.defaultStreamDTV = "3g"
                                Case 2
                                    _options.defaultStreamDTV = "hd"
                            End Select

                        ElseIf CType(ctl, ComboBox).Name = "FontSize" Then
                            ' The old value is captured first; a change sets updatedFontSize,
                            ' which forces the page to refresh after saving.
                            Dim currentOption As Object = _options.fontSize
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                ' Each index sets one size and checks only its own menu item; an
                                ' unmatched index keeps both the setting and the menu unchanged.
                                Case 0
                                    _options.fontSize = "smallest"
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
                            If currentOption <> _options.fontSize Then updatedFontSize = True

                        ElseIf CType(ctl, ComboBox).Name = "LabelSpacing" Then
                            ' A change in label spacing also sets updatedFontSize, because it
                            ' changes the layout in the same way a font change does.
                            Dim currentOption As Object = _options.labelSpacing
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                Case 0
                                    _options.labelSpacing = "normal"
                                Case 1
                                    _options.labelSpacing = "large"
                                Case 2
                                    _options.labelSpacing = "largest"
                            End Select
                            If currentOption <> _options.labelSpacing Then updatedFontSize = True

                        ElseIf CType(ctl, ComboBox).Name = "ImageQuality" Then
                            ' The thumbnail size strings map indexes 0 to 3 onto the values below;
                            ' a change sets updatedImages.
                            Dim currentOption As Object = _options.thumbQuality
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                Case 0
                                    _options.thumbQuality = "86_48"
                                Case 1
                                    _options.thumbQuality = "120_68"
                                Case 2
                                    _options.thumbQuality = "178_100"
                                Case 3
                                    _options.thumbQuality = "512_288"
                            End Select
                            If currentOption <> _options.thumbQuality Then updatedImages = True

                        ElseIf CType(ctl, ComboBox).Name = "ITVmax" Then
                            '--'itvplayer max episodes per page
                            Select Case CType(ctl, ComboBox).SelectedIndex
                                Case 0
                                    _options.itvPlayerMax = 5
                                Case 1
                                    _options.itvPlayerMax = 10
                                Case 2
                                    _options.itvPlayerMax = 15
                                Case 3
                                    _options.itvPlayerMax = 20
                            End Select

                        End If
                    End If
                Next

                ' write settings to the options file
                saveOptionsToFile()

                ' hide the options panel
                _optionsPanel.Dispose()
                ' The panel is replaced with an empty Panel rather than set to Nothing, so
                ' clickInfo's control count reads 0 and treats the next tap as a list tap.
                _optionsPanel = New Panel
                showMenu()
                ' New thumbnail sizes need a reload only on iPlayer or search pages, while a font
                ' or spacing change always reloads; otherwise the view is just scrolled back to
                ' the top when a header logo is shown.
                If (updatedImages = True And (_baseURL.IndexOf(urlBBCiPlayer) > -1 Or _baseURL.IndexOf("category=search") > -1)) Or updatedFontSize Then
                    refreshPage()
                ElseIf Not _headerLogo Is Nothing Then
                    mypanel.AutoScrollPosition = New Point(0, 0)
                    _scrollOffset = 0
                End If
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

#End Region

#Region "Stream Preferences"

    ''' <summary>
    ''' Rewrites stream.ini from scratch, with one key=value line per control, and copies each value
    ''' into _options at the same time.
    ''' </summary>
    Private Sub saveStreamSettings(ByVal sender As Object, ByVal e As EventArgs)
        Dim streamFile As StreamWriter = Nothing
        Try
            ' Passing False overwrites the file, so it only ever holds the values from this save.
            ' The ports are converted first, so non-numeric text throws before the file is overwritten.
            For Each ctl As Control In _optionsPanel.Controls
                If TypeOf ctl Is TextBox AndAlso (ctl.Name = "serverPort" Or ctl.Name = "telnetPort") Then
                    Dim portValue As Integer = CType(ctl.Text, Integer)
                End If
            Next
            streamFile = New StreamWriter(programPath & "stream.ini", False)
            For Each ctl As Control In _optionsPanel.Controls

                If TypeOf ctl Is CheckBox Then
                    Dim s As CheckBox = CType(ctl, CheckBox)
                    If s.Name = "check_vlc" Then
                        ' Booleans are written in lower case, for example "vlcstream=true".
                        streamFile.Write("vlcstream=" & s.Checked.ToString.ToLower & vbCrLf)
                        _options.streamVLC = s.Checked
                    ElseIf s.Name = "check_mandatory" Then
                        streamFile.Write("vlcmandatory=" & s.Checked.ToString.ToLower & vbCrLf)
                        _options.mandatoryOnly = s.Checked
                    End If

                ElseIf TypeOf ctl Is TextBox Then

                    Dim s As TextBox = CType(ctl, TextBox)
                    Select Case s.Name
                        Case "serverIP" : streamFile.Write("vlcserverIP=" & s.Text & vbCrLf) : _options.serverpublicIP = s.Text
                        Case "privateIP" : streamFile.Write("vlcprivateIP=" & s.Text & vbCrLf) : _options.serverprivateIP = s.Text
                        ' The ports are converted with CType; non-numeric text throws, which goes
                        ' to the Catch, shows the error and leaves the panel open.
                        Case "serverPort" : streamFile.Write("vlcserverport=" & s.Text & vbCrLf) : _options.streamingPort = CType(s.Text, Integer)
                        Case "telnetPort" : streamFile.Write("vlctelnetport=" & s.Text & vbCrLf) : _options.telnetPort = CType(s.Text, Integer)
                        Case "telnetPwd" : streamFile.Write("vlctelnetpwd=" & s.Text & vbCrLf) : _options.telnetPwd = s.Text
                    End Select

                ElseIf TypeOf ctl Is ComboBox Then

                    Dim s As ComboBox = CType(ctl, ComboBox)
                    If s.Name = "stream_setting" Then
                        Select Case s.SelectedIndex
                            Case 1 : streamFile.Write("streamsetting=myplayer" & vbCrLf) : _options.streamSetting = "myplayer"
                            ' Index 1 selects "myplayer"; any other index, including -1 with
                            ' nothing selected, falls back to "direct".
                            Case Else : streamFile.Write("streamsetting=direct" & vbCrLf) : _options.streamSetting = "direct"
                        End Select
                    Else
                        ' Any combo box other than stream_setting is taken as the codec list, and
                        ' the selected item's text is stored; with no selection, Items(-1) throws
                        ' into the Catch.
                        streamFile.Write("vlcvideocodec=" & s.Items(s.SelectedIndex).ToString & vbCrLf)
                        _options.streamingCodec = s.Items(s.SelectedIndex).ToString
                    End If
                End If
            Next
            streamFile.Close()

            ' hide the options panel
            _optionsPanel.Dispose()
            _optionsPanel = New Panel
            showMenu()
            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            ' The Finally closes the writer on the error path as well, so the file handle is
            ' released.
            If Not streamFile Is Nothing Then streamFile.Close()
        End Try
    End Sub

#End Region

#Region "Download Preferences"

    ''' <summary>
    ''' Saves the download folder, first stopping pending downloads and offering to move existing
    ''' library files when the folder changes.
    ''' </summary>
    Private Sub saveDownloadSettings(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' process all listed values
            For Each ctl As Control In _optionsPanel.Controls

                If TypeOf ctl Is TextBox Then
                    Dim s As TextBox = CType(ctl, TextBox)
                    If s.Name = "download_folder" Then

                        ' check for a changed path
                        Dim updatedPath As String = s.Text
                        ' Leading backslashes are trimmed; for example "\\Storage Card\Media"
                        ' becomes "Storage Card\Media" before the existence check.
                        updatedPath = updatedPath.TrimStart("\"c)
                        ' Nothing happens unless the new folder already exists and differs from
                        ' the current one.
                        If Directory.Exists(updatedPath) AndAlso _options.downloadPath <> updatedPath Then

                            ' cannot proceed if downloads currently pending
                            If Not eThread Is Nothing AndAlso eThread.downloadInitiated Then
                                Dim cDialog As ConfirmDialog = New ConfirmDialog
                                cDialog.Text = _applicationName
                                cDialog.fontSize = fontSize
                                cDialog.screenHeight = screenHeight
                                cDialog.screenWidth = screenWidth
                                cDialog.scaleX = scaleX
                                cDialog.scaleY = scaleY
                                cDialog.QueryTitle.Text = "Update Download Folder"
                                cDialog.QueryText.Text = "You cannot update the download folder whilst there are downloads pending. Stop all downloads now?"
                                cDialog.ShowDialog()
                                ' Yes sets stopall, pumps the UI and waits two seconds so that the
                                ' download thread can react; No exits at once, leaving the panel
                                ' open and nothing saved.
                                If cDialog.result = "yes" Then
                                    eThread.stopall = True
                                    _optionsPanel.Invalidate()
                                    Application.DoEvents()
                                    Thread.Sleep(2000)
                                Else
                                    Exit Sub
                                End If
                            End If

                            ' copy existing files to the folder
                            If Directory.Exists(_options.downloadPath) Then
                                ' The files are counted first so that the move question is asked
                                ' only when there is something to move.
                                Dim files() As String = Directory.GetFiles(_options.downloadPath)
                                Dim moveFiles As Integer = 0
                                For i As Integer = 0 To files.Length - 1
                                    If files(i).EndsWith(".mov") Or files(i).EndsWith(".mp4") Or files(i).EndsWith(".mp3") Or files(i).EndsWith(".xml") And files(i).IndexOf("\b0") > -1 Then moveFiles += 1
                                Next
                                If moveFiles > 0 Then
                                    ' provide option for moving files
                                    Dim cDialog As ConfirmDialog = New ConfirmDialog
                                    cDialog.Text = _applicationName
                                    cDialog.fontSize = fontSize
                                    cDialog.screenHeight = screenHeight
                                    cDialog.screenWidth = screenWidth
                                    cDialog.scaleX = scaleX
                                    cDialog.scaleY = scaleY
                                    cDialog.QueryTitle.Text = "Move Existing Files"
                                    cDialog.QueryText.Text = "Do you want to move the existing files in your library to the new folder specified?"
                                    cDialog.ShowDialog()
                                    If cDialog.result = "yes" Then
                                        For i As Integer = 0 To files.Length - 1
                                            If files(i).EndsWith(".mov") Or files(i).EndsWith(".mp4") Or files(i).EndsWith(".mp3") Or files(i).EndsWith(".xml") And files(i).IndexOf("\b0") > -1 Then
                                                Try
                                                    Dim targetPath As String = files(i)
                                                    Dim newPath As String = files(i)
                                                    ' Only the file name is kept and joined to the new
                                                    ' folder; for example "\My Documents\b0x1.mp4" moves
                                                    ' to "Storage Card\Media\b0x1.mp4".
                                                    If newPath.IndexOf("\") > -1 Then newPath = updatedPath & "\" & newPath.Substring(newPath.LastIndexOf("\") + 1)
                                                    ' Each failed move is swallowed on its own, so the
                                                    ' rest of the files are still tried.
                                                    File.Move(targetPath, newPath)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Next
                                    End If
                                End If

                            End If

                            ' update the download folder
                            _options.downloadPath = updatedPath

                            ' update threads with new values
                            If Not eThread Is Nothing Then
                                Dim reconnect As Integer = 0
                                ' Auto-reconnect passes 10 to the episode thread, otherwise 0.
                                If _options.autoReconnect Then reconnect = 10
                                ' The episode thread is re-initialised so that later downloads use
                                ' the new folder.
                                eThread.initThread(Me, _baseURL, _options.downloadPath, _options.resumeNextOnCompletion, reconnect, _options.debugmode)
                            End If
                        End If

                    End If
                End If

            Next
            saveOptionsToFile()

            ' hide the options panel
            _optionsPanel.Dispose()
            _optionsPanel = New Panel
            showMenu()
            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

#End Region

#Region "Spotify Settings"

    ''' <summary>
    ''' Saves the music-service login and search options, then updates the links on the page or
    ''' loads the service's start page.
    ''' </summary>
    Private Sub saveSpotifySettings(ByVal sender As Object, ByVal e As EventArgs)

        Try
            ' process all listed values
            For Each ctl As Control In _optionsPanel.Controls

                If TypeOf ctl Is TextBox Then
                    Dim s As TextBox = CType(ctl, TextBox)
                    Select Case s.Name
                        Case "spotify_user" : _options.spotifyUser = s.Text
                        Case "spotify_pwd" : _options.spotifyPwd = s.Text

                        Case "maxresults_VGA"
                            ' The number is read by removing the fixed prefix; for example "Max
                            ' results returned: 15" gives 15. Text that is not a number makes
                            ' Integer.Parse throw, and nothing is saved.
                            If s.Text.IndexOf("Max results returned: ") > -1 Then _options.maxSpotifyResults = Integer.Parse(s.Text.Replace("Max results returned: ", ""))
                    End Select
                ElseIf TypeOf ctl Is CheckBox Then
                    Dim s As CheckBox = CType(ctl, CheckBox)
                    Select Case s.Name
                        Case "album_artwork" : _options.showAlbumCovers = s.Checked
                    End Select
                ElseIf TypeOf ctl Is ComboBox Then
                    Dim s As ComboBox = CType(ctl, ComboBox)
                    Select Case s.Name
                        Case "maxresults"
                            ' Indexes 0 to 3 map to 5, 10, 15 or 20 results; any other index keeps
                            ' the old limit.
                            Select Case s.SelectedIndex
                                Case 0 : _options.maxSpotifyResults = 5
                                Case 1 : _options.maxSpotifyResults = 10
                                Case 2 : _options.maxSpotifyResults = 15
                                Case 3 : _options.maxSpotifyResults = 20
                            End Select
                    End Select
                End If
            Next
            saveOptionsToFile()

            ' hide the options panel
            _optionsPanel.Dispose()
            _optionsPanel = New Panel

            ' update the menu items
            If _baseURL = urlSpotify Then
                For Each ctl As Control In mypanel.Controls
                    If TypeOf ctl Is LinkLabel Then
                        Dim myLink As LinkLabel = CType(ctl, LinkLabel)
                        If Not myLink.Tag Is Nothing AndAlso myLink.Tag.ToString.IndexOf("&max=") > -1 Then
                            ' Everything up to "&max=" is kept and the limit, user and encoded
                            ' password are appended again; for example "...&max=10&user=a&pwd=x"
                            ' becomes "...&max=20&user=b&pwd=" plus encryptParam of the new
                            ' password.
                            myLink.Tag = myLink.Tag.ToString.Substring(0, myLink.Tag.ToString.IndexOf("&max=")) & "&max=" & _options.maxSpotifyResults & "&user=" & _options.spotifyUser & "&pwd=" & encryptParam(_options.spotifyPwd)
                        End If
                    End If
                Next

            Else

                ' load in the default Spotify content
                _baseURL = urlSpotify
                refreshPage()

            End If

            ' The menu is shown after the page update so that it reflects the page now loaded.
            showMenu()

            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

#End Region


#End Region

#End Region

End Class
