' Handles the form's options dialogs: registration key entry, removal of search history, showing
' and hiding live TV channels and radio stations, editing them, saving them to text files, and
' closing or cancelling dialogs. _optionsPanel always holds the dialog now on screen. While a
' channel is edited, _prevPanel keeps the list panel so that closeDialog can bring it back. Each
' kind has two lists that share the same addChannel objects: _additional* holds every known entry
' and _custom* the visible subset. editChannel builds the edit panel, saveChannel reads it back
' and then calls closeDialog, and saveCustomChannels writes each full list with a visible or
' hidden flag.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing


Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Appends one CRLF-terminated line to exec_log.txt in the download folder, and only when that
    ''' folder exists. Any exception is swallowed, so logging never stops the caller.
    ''' </summary>
    Private Sub writeExecLog(ByVal logtxt As String)
        Dim writer As IO.StreamWriter = Nothing
        Try

            If System.IO.Directory.Exists(_options.downloadPath) Then
                writer = New StreamWriter(_options.downloadPath & "\exec_log.txt", True)
                writer.Write(logtxt & Chr(13) & Chr(10))
            End If

        Catch ex As Exception
            'error generally indicates that another instance is writing to the file
        Finally
            ' The writer is closed here, so the file is released even when Write throws.
            If Not writer Is Nothing Then writer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Takes the key from the text box named upgrade_key, then acts on _regKeyStatus and
    ''' _applicationType. Those are read only after logExecution returns, so that call must come
    ''' before the branches.
    ''' </summary>
    Private Sub saveUpgradeKey(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            Dim ctl As Control
            For Each ctl In _optionsPanel.Controls
                If TypeOf (ctl) Is TextBox Then
                    Dim _tb As TextBox = ctl
                    If _tb.Name = "upgrade_key" Then
                        ' Every space is removed, so "AB CD EF" is stored as "ABCDEF".
                        _options.registrationKey = _tb.Text.Replace(" ", "")
                    End If
                End If
            Next

            'check the resulting string
            logExecution()

            ' The title is rebuilt each time. For myPlayer, a type of "Premium" gives the title
            ' "myPlayer Prem".
            Me.Text = _applicationName
            If _applicationName = "myPlayer" Then Me.Text = Me.Text & " " & _applicationType.Replace("Premium", "Prem")

            ' Both failure statuses are tested before the application type, so an unknown or
            ' duplicate key reports failure whatever the type is.
            If _regKeyStatus = "unknown_regkey" Then
                Call showInfo("The registration key entered could not be authenticated. Please try entering the key again." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "If you require further assistance please contact support@mediaplayer.example", "Invalid Registration Key")
            ElseIf _regKeyStatus = "duplicate_regkey" Then
                Call showInfo("The registration key entered is already in use on another device." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Please try entering an alternative key or contact support@mediaplayer.example for further assistance.", "Duplicate Registration Key")
            ElseIf _applicationType <> "Lite" Then
                ' Any other status with a type other than Lite counts as success: options are
                ' saved, the menu is rebuilt and the page is reloaded.
                Call showInfo("Registration successful. Thank you for upgrading to myPlayer " & _applicationType & ".", "Upgrade Complete")

                'save options to file
                Call saveOptionsToFile()

                'update the screen
                _optionsPanel.Dispose()
                ' The old panel is disposed and an empty one put in its place, so showMenu draws
                ' the main menu rather than the options dialog.
                _optionsPanel = New Panel()
                Call showMenu()

                'refresh homepage
                If _baseURL.IndexOf("&reg=") > -1 Then
                    ' Runs only when the URL already carries a reg parameter. "...&reg=OLD"
                    ' becomes "...&prev_reg=OLD&reg=NEWKEY", keeping the old key under another
                    ' name.
                    _baseURL = _baseURL.Replace("&reg=", "&prev_reg=")
                    _baseURL = _baseURL & "&reg=" & _options.registrationKey
                End If

                'show proper, refreshed homepage so that ad is removed
                Call refreshPage()

            ElseIf _options.debugmode = True Then
                ' Runs only in debug mode: the unexpected combination of type, key and status is
                ' logged with a timestamp and also shown in a message box.
                Dim msgString As String = "unexpected response:" & Chr(13) & Chr(10) & "apptype = " & _applicationType & Chr(13) & Chr(10) & "regkey = " & _options.registrationKey & Chr(13) & Chr(10) & "regkeystatus = <" & _regKeyStatus & ">" & Chr(13) & Chr(10)
                writeExecLog("[" & System.DateTime.Now.ToString & "] " & msgString)
                MsgBox(msgString)
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' The button's Tag holds the ListBox it works on, and its caption picks the action. For
    ''' mySpot, history entries are stored with a "[sp]" suffix, so the suffix is added before each
    ''' Remove so that it matches.
    ''' </summary>
    Private Sub removeItems(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim list_id As ListBox = CType(sender, Button).Tag
            Dim key As String = ""
            If _applicationName = "mySpot" Then key = "[sp]"

            ' Remove Item does nothing without a selection. The history is still saved afterwards
            ' in every case.
            If CType(sender, Button).Text = "Remove Item" And list_id.SelectedIndex > -1 Then
                _searchHistory.Remove(list_id.Items(list_id.SelectedIndex).ToString & key)
                list_id.Items.RemoveAt(list_id.SelectedIndex)

            ElseIf CType(sender, Button).Text = "Clear All" Then
                Dim i As Integer
                ' The loop walks backwards so that each RemoveAt leaves the indexes of the items
                ' not yet visited unchanged.
                For i = list_id.Items.Count - 1 To 0 Step -1
                    _searchHistory.Remove(list_id.Items(i).ToString & key)
                    list_id.Items.RemoveAt(i)
                Next
            End If

            'save new list
            Call saveSearchHistory()

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' The button's Tag holds the list box and its caption picks the action. The selected name is
    ''' looked up in the full list, and only the first match is used. That object is then removed
    ''' from or added to the visible list, and both list boxes are refilled.
    ''' </summary>
    Private Sub moveChannel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim list_id As ListBox = CType(sender, Button).Tag

        ' With no selection, no button does anything.
        If list_id.SelectedIndex > -1 Then

            Dim i As Integer
            Dim function_id As String = CType(sender, Button).Text
            If function_id = "Hide Channel >" Then
                For i = 0 To _additionalLiveTVChannels.Count - 1
                    If CType(_additionalLiveTVChannels.Item(i), addChannel).name = list_id.Items.Item(list_id.SelectedIndex).ToString Then
                        _customLiveTVChannels.Remove(_additionalLiveTVChannels.Item(i))
                        Exit For
                    End If
                Next
                Call updateDialogChannelList("tv")

            ElseIf function_id = "< Show Channel" Then
                For i = 0 To _additionalLiveTVChannels.Count - 1
                    If CType(_additionalLiveTVChannels.Item(i), addChannel).name = list_id.Items.Item(list_id.SelectedIndex).ToString Then
                        ' A TV channel whose stream starts with this prefix is never made visible;
                        ' an info message is shown instead.
                        If CType(_additionalLiveTVChannels.Item(i), addChannel).stream.StartsWith("mms://itvbrdbnd-itv") = False Then
                            _customLiveTVChannels.Add(_additionalLiveTVChannels.Item(i))
                        Else
                            showInfo("ITV no longer broadcasts a live TV format compatible with myPlayer", "Channel Unavailable")
                        End If
                        Exit For
                    End If
                Next
                Call updateDialogChannelList("tv")

            ElseIf function_id = "Hide Station >" Then
                For i = 0 To _additionalLiveRadioStations.Count - 1
                    If CType(_additionalLiveRadioStations.Item(i), addChannel).name = list_id.Items.Item(list_id.SelectedIndex).ToString Then
                        _customLiveRadioStations.Remove(_additionalLiveRadioStations.Item(i))
                        Exit For
                    End If
                Next
                Call updateDialogChannelList("radio")

            ElseIf function_id = "< Show Station" Then
                For i = 0 To _additionalLiveRadioStations.Count - 1
                    If CType(_additionalLiveRadioStations.Item(i), addChannel).name = list_id.Items.Item(list_id.SelectedIndex).ToString Then
                        ' Radio stations have no stream-prefix check before they are made visible.
                        _customLiveRadioStations.Add(_additionalLiveRadioStations.Item(i))
                        Exit For
                    End If
                Next
                Call updateDialogChannelList("radio")
            End If
        End If
    End Sub


    ''' <summary>
    ''' A MenuItem sender edits the selected channel; any other sender starts a blank channel for a
    ''' new entry. The current panel is cached first so that closeDialog can return to it.
    ''' </summary>
    Private Sub editChannel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            _prevPanel = _optionsPanel 'cache current panel so we can return to it
            Dim selected_channel_name As String = ""
            Dim opt_function As String = _optionsPanel.Tag
            Dim selected_channel As addChannel = Nothing

            If TypeOf (sender) Is MenuItem Then 'show selected channel
                Dim ctl As Control
                For Each ctl In _optionsPanel.Controls
                    If TypeOf (ctl) Is ListBox Then
                        ' Every list box on the panel is checked, so if several have a selection,
                        ' the last one wins.
                        If CType(ctl, ListBox).SelectedIndex > -1 Then selected_channel_name = CType(ctl, ListBox).Items.Item(CType(ctl, ListBox).SelectedIndex).ToString
                    End If
                Next
                ' The panel's Tag is passed through to getChannelByName to choose the list that is
                ' searched.
                selected_channel = getChannelByName(selected_channel_name, opt_function) 'get channel object
                If Not _headerLogo Is Nothing Then
                    ' The scroll position is reset only when a header logo is present.
                    mypanel.AutoScrollPosition = New Point(0, 0)
                    _scrollOffset = 0
                End If
                ' If no channel comes back, the method leaves before any panel is built, and
                ' _optionsPanel stays the list panel.
                If selected_channel Is Nothing Then Exit Sub
            Else
                selected_channel = New addChannel("", "", "", "")
            End If

            'create panel
            Dim editPanel As Panel = New Panel()
            editPanel.Name = "EditChannel"
            editPanel.Dock = DockStyle.Fill
            editPanel.BackColor = System.Drawing.Color.LightGray
            editPanel.Location = New System.Drawing.Point(0, 0)

            'add message to top of panel
            If Not selected_channel Is Nothing Then

                'create resource manager based on assembly
                Dim rc As Resources.ResourceManager = New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))

                'add input fields to panel
                Dim inputLabel As Label = New Label
                ' X values are scaled through getScaledWidth and Y values by scaleY. Each label
                ' sits 15 units above its box and each field is 36 units below the one before,
                ' e.g. 10 and 25, then 46 and 61.
                inputLabel.Location = New System.Drawing.Point(getScaledWidth(4), 10 * scaleY)
                inputLabel.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                inputLabel.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                ' The cached panel's Tag chooses the caption: "tv" gives the TV label and any
                ' other value the radio label.
                If _prevPanel.Tag = "tv" Then
                    inputLabel.Text = "TV Channel Name"
                Else
                    inputLabel.Text = "Radio Station Name"
                End If
                editPanel.Controls.Add(inputLabel)

                Dim tbox As TextBox = New TextBox()
                tbox.Location = New System.Drawing.Point(getScaledWidth(4), 25 * scaleY)
                tbox.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                tbox.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                tbox.Text = selected_channel.name
                ' The name box's Tag tells new from edit: Nothing for a new entry, or the
                ' addChannel object for an edit. saveChannel relies on this.
                If tbox.Text = "" Then
                    tbox.Focus()
                    tbox.Tag = Nothing 'flag new entry
                Else
                    tbox.Tag = selected_channel 'store for editing
                End If
                ' This check runs for TV channels as well as radio stations; any name found in the
                ' default station list makes the box read-only.
                If _defaultLiveRadioStations.Contains(tbox.Text) Then 'don't let user edit a standard radio station
                    tbox.ReadOnly = True
                End If
                editPanel.Controls.Add(tbox)

                inputLabel = New Label
                inputLabel.Location = New System.Drawing.Point(getScaledWidth(4), 46 * scaleY)
                inputLabel.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                inputLabel.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                inputLabel.Text = "Source Stream (URL)"
                editPanel.Controls.Add(inputLabel)

                tbox = New TextBox()
                tbox.Location = New System.Drawing.Point(getScaledWidth(4), 61 * scaleY)
                tbox.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                tbox.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                tbox.Text = selected_channel.stream
                ' Fixed tags let saveChannel map each box to a field whatever the control order
                ' is.
                tbox.Tag = "stream"
                editPanel.Controls.Add(tbox)

                inputLabel = New Label
                inputLabel.Location = New System.Drawing.Point(getScaledWidth(4), 82 * scaleY)
                inputLabel.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                inputLabel.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                inputLabel.Text = "Image Thumbnail (URL)"
                editPanel.Controls.Add(inputLabel)

                tbox = New TextBox()
                tbox.Location = New System.Drawing.Point(getScaledWidth(4), 97 * scaleY)
                tbox.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                tbox.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                tbox.Text = selected_channel.image
                tbox.Tag = "image"
                'see if the text corresponds to a resourced image: if so then disable textbox and do not save
                If rc.GetObject(tbox.Text) IsNot Nothing And tbox.Text <> "feed" Then
                    tbox.Enabled = False
                End If
                editPanel.Controls.Add(tbox)

                inputLabel = New Label
                inputLabel.Location = New System.Drawing.Point(getScaledWidth(4), 118 * scaleY)
                inputLabel.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                inputLabel.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                inputLabel.Text = "Description"
                editPanel.Controls.Add(inputLabel)

                tbox = New TextBox()
                tbox.Location = New System.Drawing.Point(getScaledWidth(4), 133 * scaleY)
                tbox.Size = New System.Drawing.Size(getScaledWidth(200), 16 * scaleY)
                tbox.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                tbox.Text = selected_channel.info
                tbox.Tag = "info"
                editPanel.Controls.Add(tbox)

            End If

            'make visible
            Me.Controls.Add(editPanel)
            ' The edit panel is added on top and becomes _optionsPanel, while the list panel
            ' remains in _prevPanel.
            editPanel.BringToFront() 'focus
            _optionsPanel = editPanel

            Call showMenu()

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each text box's Tag routes its text to a field. The name box is either the one whose Tag is
    ''' an addChannel (an edit) or, with a Nothing tag, the one that falls to Case Else (a new
    ''' entry).
    ''' </summary>
    Private Sub saveChannel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            Dim channel As addChannel = Nothing
            Dim channelName As String = ""
            Dim stream As String = ""
            Dim image As String = ""
            Dim info As String = ""

            Dim ctl As Control
            For Each ctl In _optionsPanel.Controls
                If TypeOf (ctl) Is TextBox Then
                    Dim _tb As TextBox = ctl
                    If TypeOf (_tb.Tag) Is addChannel Then 'name
                        channel = _tb.Tag
                        channelName = _tb.Text
                    Else
                        Select Case _tb.Tag
                            Case "stream"
                                stream = _tb.Text
                            Case "image"
                                image = _tb.Text
                            Case "info"
                                info = _tb.Text
                            Case Else
                                channelName = _tb.Text
                        End Select
                    End If
                End If
            Next
            ' A new channel needs both a name and a stream. It is added to the full list and the
            ' visible list alike, so new entries start visible.
            If channel Is Nothing Then
                If channelName <> "" And stream <> "" Then
                    channel = New addChannel(channelName, image, stream, info)
                    If _prevPanel.Tag = "tv" Then
                        _additionalLiveTVChannels.Add(channel)
                        _customLiveTVChannels.Add(channel)
                    Else
                        _additionalLiveRadioStations.Add(channel)
                        _customLiveRadioStations.Add(channel)
                    End If
                    'change panel name so it will close down
                    _optionsPanel.Name = "SaveChannel"
                    _optionsPanel.Tag = channelName
                End If
            Else
                ' If the name or stream is empty, nothing is changed, but the dialog still closes
                ' in Finally.
                If channelName <> "" And stream <> "" Then
                    ' This changes the shared object in place, so the full list and the visible
                    ' list both see the edit without being touched. The lists of the panel returned
                    ' to show the new name.
                    For Each ctl In _prevPanel.Controls
                        If TypeOf (ctl) Is ListBox Then
                            ' The list boxes are matched on the old name, so this has to run
                            ' before channel.name is overwritten.
                            Dim index As Integer = CType(ctl, ListBox).Items.IndexOf(channel.name)
                            If index > -1 Then CType(ctl, ListBox).Items(index) = channelName
                        End If
                    Next
                    channel.name = channelName
                    channel.stream = stream
                    channel.image = image
                    channel.info = info
                End If
            End If

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            ' The dialog closes whether the save worked, was skipped or threw.
            closeDialog(sender, e)
        End Try
    End Sub

    ''' <summary>
    ''' Clears every list box on the current panel and refills it. ChannelsLoaded gets the visible
    ''' list in its own order; any other list box gets the full-list entries not in the visible
    ''' list. Any type other than "tv" means radio.
    ''' </summary>
    Private Sub updateDialogChannelList(ByVal type As String)
        Dim ctl As Control
        For Each ctl In _optionsPanel.Controls
            If TypeOf (ctl) Is ListBox Then
                Dim list_id As ListBox = ctl
                list_id.Items.Clear()

                If type = "tv" Then
                    If list_id.Name = "ChannelsLoaded" Then
                        Dim i As Integer
                        For i = 0 To _customLiveTVChannels.Count - 1
                            list_id.Items.Add(CType(_customLiveTVChannels.Item(i), addChannel).name)
                        Next
                    Else
                        Dim i As Integer
                        For i = 0 To _additionalLiveTVChannels.Count - 1
                            If _customLiveTVChannels.Contains(_additionalLiveTVChannels.Item(i)) = False Then
                                list_id.Items.Add(CType(_additionalLiveTVChannels.Item(i), addChannel).name)
                            End If
                        Next
                    End If
                Else
                    If list_id.Name = "ChannelsLoaded" Then
                        Dim i As Integer
                        For i = 0 To _customLiveRadioStations.Count - 1
                            list_id.Items.Add(CType(_customLiveRadioStations.Item(i), addChannel).name)
                        Next
                    Else
                        Dim i As Integer
                        For i = 0 To _additionalLiveRadioStations.Count - 1
                            If _customLiveRadioStations.Contains(_additionalLiveRadioStations.Item(i)) = False Then
                                list_id.Items.Add(CType(_additionalLiveRadioStations.Item(i), addChannel).name)
                            End If
                        Next
                    End If
                End If

            End If
        Next
    End Sub

    Private Sub saveCustomChannels(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim writer As IO.StreamWriter = Nothing
        Dim refreshSelectionList As Boolean = False

        Try
            Dim outString As String = ""
            Dim saveTV As Boolean = False

            If Not _optionsPanel.Tag Is Nothing Then
                If _optionsPanel.Tag = "tv" Then saveTV = True
            End If
            If TypeOf (sender) Is LinkLabel Then
                If CType(sender, LinkLabel).Name = "add_favourite" Then saveTV = True
            End If

            Dim loopCount As Integer
            If saveTV = True Then

                'loop through live tv channels and append to outString
                For loopCount = 0 To _additionalLiveTVChannels.Count - 1
                    outString = outString & CType(_additionalLiveTVChannels.Item(loopCount), addChannel).name & "|" & CType(_additionalLiveTVChannels.Item(loopCount), addChannel).stream & "|" & CType(_additionalLiveTVChannels.Item(loopCount), addChannel).image & "|" & CType(_additionalLiveTVChannels.Item(loopCount), addChannel).info
                    If _customLiveTVChannels.Contains(_additionalLiveTVChannels.Item(loopCount)) Then
                        outString = outString & "|visible" & Chr(13) & Chr(10)
                    Else
                        outString = outString & "|hidden" & Chr(13) & Chr(10)
                    End If
                Next

                'save changes
                ' False overwrites the file. If it cannot be opened, the error is shown and the
                ' dialog still closes.
                writer = New StreamWriter(programPath & "channels.txt", False)

            Else

                'loop through live radio stations and append to outString
                For loopCount = 0 To _additionalLiveRadioStations.Count - 1
                    outString = outString & CType(_additionalLiveRadioStations.Item(loopCount), addChannel).name & "|" & CType(_additionalLiveRadioStations.Item(loopCount), addChannel).stream & "|" & CType(_additionalLiveRadioStations.Item(loopCount), addChannel).image & "|" & CType(_additionalLiveRadioStations.Item(loopCount), addChannel).info
                    If _customLiveRadioStations.Contains(_additionalLiveRadioStations.Item(loopCount)) Then
                        outString = outString & "|visible" & Chr(13) & Chr(10)
                    Else
                        outString = outString & "|hidden" & Chr(13) & Chr(10)
                    End If
                Next

                'save changes
                writer = New StreamWriter(programPath & "stations.txt", False)
            End If

            ' If writing throws, refreshSelectionList stays False, so the list is not reloaded
            ' after the error is shown.
            If Not writer Is Nothing Then
                writer.Write(outString)
                writer.Close()
            End If

            'flag whether to refresh list if live t.v/radio is currently loaded
            If (saveTV = True And _menuLiveTV.Checked = True) Or (saveTV = False And _menuLiveRadio.Checked = True) Then refreshSelectionList = True

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            ' In Finally, the dialog is closed before navigateLink, which reloads the live list
            ' only when that list is the kind that was just saved.
            If Not writer Is Nothing Then writer.Close()
            closeDialog(sender, e)
            If refreshSelectionList = True Then navigateLink(sender, e)
        End Try
    End Sub

    ''' <summary>
    ''' A stream panel that is present is disposed, and options are reloaded first if it has more
    ''' than 4 controls. Otherwise the options panel is replaced by an empty one and the menu is
    ''' shown.
    ''' </summary>
    Private Sub cancelOptions(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not _streamPanel Is Nothing Then 'save options dialog
            If _streamPanel.Controls.Count > 4 Then
                Call loadOptions(True)
            End If
            _streamPanel.Dispose()
            _streamPanel = Nothing
        Else 'show previous menu
            _optionsPanel.Dispose()
            _optionsPanel = New Panel()
            Call showMenu()
        End If
    End Sub

    ''' <summary>
    ''' After a new channel is saved, its name is added to the ChannelsLoaded list of the cached
    ''' panel, and the case is then handled like an edit.
    ''' </summary>
    Private Sub closeDialog(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim optionFunction As String = _optionsPanel.Name
        If optionFunction = "SaveChannel" Then
            Dim subCtl As Control
            For Each subCtl In _prevPanel.Controls
                If TypeOf (subCtl) Is ListBox Then
                    Dim list_id As ListBox = subCtl
                    If list_id.Name = "ChannelsLoaded" Then
                        list_id.Items.Add(_optionsPanel.Tag)
                    End If
                End If
            Next
            optionFunction = "EditChannel"
        End If

        ' The current panel is always disposed. For an edit, the cached list panel, which was
        ' never disposed, becomes current again; in every other case the dialog is marked hidden.
        _optionsPanel.Dispose()
        _optionsPanel = New Panel

        If optionFunction = "EditChannel" Then
            _optionsPanel = _prevPanel
        Else
            _dialogVisible = False
        End If

        Call showMenu()

    End Sub

End Class
