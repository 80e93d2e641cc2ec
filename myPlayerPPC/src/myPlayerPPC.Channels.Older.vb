Imports System.IO
Partial Public Class myPlayerPPC
  Inherits system.windows.forms.form

  ''' <summary>
  ''' Stores the key typed into the options panel. The branches below read _regKeyStatus and
  ''' _applicationType after logExecution has run. Errors are reported through showError.
  ''' </summary>
  Private Sub saveUpgradeKey(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      ' Only the text box named "upgrade_key" is read, with all spaces removed, so "AB 12 CD" is
      ' stored as "AB12CD".
      For Each box As Control In _optionsPanel.Controls
        If TypeOf box Is TextBox Then
          Dim keyBox As TextBox = CType(box, TextBox)
          If keyBox.Name = "upgrade_key" Then
            _options.registrationKey = keyBox.Text.Replace(" ", "")
          End If
        End If
      Next
      logExecution()
      ' The title is rebuilt from the application name. For one name the type is appended, with
      ' "Premium" shortened, so "Premium" adds " Prem".
      Me.Text = _applicationName
      If _applicationName = "myPlayer" Then
        Me.Text += " " + _applicationType.Replace("Premium", "Prem")
      End If
      ' Order matters: the two status errors are checked first, then any type other than "Lite"
      ' counts as success. The remaining case, still "Lite" with no error status, is only reported
      ' in debug mode.
      If _regKeyStatus = "unknown_regkey" Then
        showInfo("The registration key entered could not be authenticated. Please try entering the key again." + vbNewLine + vbNewLine + "If you require further assistance please contact support@mediaplayer.example", "Invalid Registration Key")
      ElseIf _regKeyStatus = "duplicate_regkey" Then
        showInfo("The registration key entered is already in use on another device." + vbNewLine + vbNewLine + "Please try entering an alternative key or contact support@mediaplayer.example for further assistance.", "Duplicate Registration Key")
      ElseIf _applicationType <> "Lite" Then
        showInfo("Registration successful. Thank you for upgrading to myPlayer " + _applicationType + ".", "Upgrade Complete")
        ' On success the options are saved and the options panel is discarded and replaced with an
        ' empty one before the menu is rebuilt.
        saveOptionsToFile()
        _optionsPanel.Dispose()
        _optionsPanel = New Panel
        showMenu()
        ' modify url so that app doesn't show as unregistered
        If _baseURL.IndexOf("&reg=") > -1 Then
          _baseURL = _baseURL.Replace("&reg=", "&prev_reg=")
          _baseURL += ("&reg=" + _options.registrationKey)
        End If
        refreshPage()
      Else
        If _options.debugmode Then
          MsgBox("unexpected response:" + vbNewLine + "apptype = " + _applicationType + vbNewLine + "regkey = " + _options.registrationKey + vbNewLine + "regkeystatus = " + _regKeyStatus + vbNewLine)
        End If
      End If
    Catch ex As Exception
      showError(ex.ToString())
    End Try
  End Sub

  ''' <summary>
  ''' The clicked button carries its list box in Tag, and the button text chooses between removing
  ''' the selected item and removing everything.
  ''' </summary>
  Private Sub removeItems(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      Dim listBox As ListBox = CType(CType(sender, Button).Tag, ListBox)
      If CType(sender, Button).Text = "Remove Item" And listBox.SelectedIndex > -1 Then
        Dim searchStr As String = ""
        ' For one application name, history entries are stored with a "[sp]" suffix, so the suffix
        ' is added before removal; selecting "jazz" removes "jazz[sp]".
        If _applicationName = "mySpot" Then
          searchStr = "[sp]"
        End If
        _searchHistory.Remove(listBox.Items(listBox.SelectedIndex).ToString() + searchStr)
        listBox.Items.RemoveAt(listBox.SelectedIndex)
      ElseIf CType(sender, Button).Text = "Clear All" Then
        ' Runs backwards so that RemoveAt never shifts an index the loop has yet to visit.
        For i As Integer = listBox.Items.Count - 1 To 0 Step -1
          _searchHistory.Remove(listBox.Items(i).ToString() + CStr(IIf(_applicationName = "mySpot", "[sp]", "")))
          listBox.Items.RemoveAt(i)
        Next
      End If
      ' History is saved after either button, even when nothing was selected.
      saveSearchHistory()
    Catch ex As Exception
      showError(ex.ToString())
    End Try
  End Sub

  ''' <summary>
  ''' Finds the first entry in the full list whose name matches the selected text, adds it to or
  ''' removes it from the visible list, then refreshes both list boxes. Nothing happens when no item
  ''' is selected.
  ''' </summary>
  Private Sub moveChannel(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim listBox As ListBox = CType(CType(sender, Button).Tag, ListBox)
    If listBox.SelectedIndex > -1 Then
      Dim i As Integer
      Select Case CType(sender, Button).Text
        ' Hiding only removes the entry from the visible list. The full list keeps it, so after
        ' the refresh it appears in the hidden list.
        Case "Hide Channel >"
          For i = 0 To _additionalLiveTVChannels.Count - 1
            If CType(_additionalLiveTVChannels(i), addChannel).name = listBox.Items(listBox.SelectedIndex).ToString() Then
              _customLiveTVChannels.Remove(_additionalLiveTVChannels(i))
              Exit For
            End If
          Next
          updateDialogChannelList("tv")
        Case "< Show Channel"
          For i = 0 To _additionalLiveTVChannels.Count - 1
            If CType(_additionalLiveTVChannels(i), addChannel).name = listBox.Items(listBox.SelectedIndex).ToString() Then
              ' Streams starting with this prefix are refused with a message and stay hidden.
              If Not CType(_additionalLiveTVChannels(i), addChannel).stream.StartsWith("mms://itvbrdbnd-itv") Then
                _customLiveTVChannels.Add(_additionalLiveTVChannels(i))
              Else
                showInfo("ITV no longer broadcasts a live TV format compatible with myPlayer", "Channel Unavailable")
              End If
              Exit For
            End If
          Next
          updateDialogChannelList("tv")
        Case "Hide Station >"
          For i = 0 To _additionalLiveRadioStations.Count - 1
            If CType(_additionalLiveRadioStations(i), addChannel).name = listBox.Items(listBox.SelectedIndex).ToString() Then
              _customLiveRadioStations.Remove(_additionalLiveRadioStations(i))
              Exit For
            End If
          Next
          updateDialogChannelList("radio")
        ' Showing a station has no stream check.
        Case "< Show Station"
          For i = 0 To _additionalLiveRadioStations.Count - 1
            If CType(_additionalLiveRadioStations(i), addChannel).name = listBox.Items(listBox.SelectedIndex).ToString() Then
              _customLiveRadioStations.Add(_additionalLiveRadioStations(i))
              Exit For
            End If
          Next
          updateDialogChannelList("radio")
      End Select
    End If
  End Sub

  ''' <summary>
  ''' When called from a MenuItem, opens the selected channel for editing; any other sender opens a
  ''' blank form for a new channel. The form replaces _optionsPanel, and closeDialog later puts the
  ''' list panel back.
  ''' </summary>
  Private Sub editChannel(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      ' The list panel is remembered before _optionsPanel is replaced, because the type label here
      ' and saveChannel both read its Tag.
      _prevPanel = _optionsPanel
      Dim selectedIndex As String = ""
      Dim type As String = CStr(_optionsPanel.Tag)
      Dim chan As addChannel = Nothing
      If TypeOf sender Is MenuItem Then
        ' If more than one list box has a selection, the last one found wins.
        For Each box As Control In _optionsPanel.Controls
          If TypeOf box Is ListBox AndAlso CType(box, ListBox).SelectedIndex > -1 Then
            selectedIndex = CType(box, ListBox).Items(CType(box, ListBox).SelectedIndex).ToString()
          End If
        Next
        chan = getChannelByName(selectedIndex, type)
        If _headerLogo IsNot Nothing Then
          mypanel.AutoScrollPosition = New Point(0, 0)
          _scrollOffset = 0
        End If
        ' Returns before any panel is built when no channel matches the selected name, leaving the
        ' list panel shown.
        If chan Is Nothing Then
          Exit Sub
        End If
      Else
        chan = New addChannel("", "", "", "")
      End If
      Dim chanPanel As New Panel
      chanPanel.Name = "EditChannel"
      chanPanel.Dock = DockStyle.Fill
      chanPanel.BackColor = Color.LightGray
      chanPanel.Location = New Point(0, 0)
      If chan IsNot Nothing Then
        Dim resman As New Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))
        Dim optionText As New Label
        ' Each field is a label at y with its box 15 below, and the next field starts 36 further
        ' down, all multiplied by scaleY. With scaleY 2 the stream box sits at 122.
        optionText.Location = New Point(getScaledWidth(4), 10 * scaleY)
        optionText.Size = New Size(getScaledWidth(200), 16 * scaleY)
        optionText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        If _prevPanel.Tag = "tv" Then
          optionText.Text = "TV Channel Name"
        Else
          optionText.Text = "Radio Station Name"
        End If
        chanPanel.Controls.Add(optionText)
        Dim txtBox As New TextBox
        txtBox.Location = New Point(getScaledWidth(4), 25 * scaleY)
        txtBox.Size = New Size(getScaledWidth(200), 16 * scaleY)
        txtBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        txtBox.Text = chan.name
        ' The name box Tag holds the channel being edited. A blank name, as for a new channel,
        ' leaves Tag as Nothing, which is how saveChannel tells an add from an edit.
        If txtBox.Text = "" Then
          txtBox.Focus()
          txtBox.Tag = Nothing
        Else
          txtBox.Tag = chan
        End If
        If _defaultLiveRadioStations.Contains(txtBox.Text) Then
          txtBox.ReadOnly = True
        End If
        chanPanel.Controls.Add(txtBox)
        optionText = New Label
        optionText.Location = New Point(getScaledWidth(4), 46 * scaleY)
        optionText.Size = New Size(getScaledWidth(200), 16 * scaleY)
        optionText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        optionText.Text = "Source Stream (URL)"
        chanPanel.Controls.Add(optionText)
        txtBox = New TextBox
        txtBox.Location = New Point(getScaledWidth(4), 61 * scaleY)
        txtBox.Size = New Size(getScaledWidth(200), 16 * scaleY)
        txtBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        txtBox.Text = chan.stream
        ' These Tags are how saveChannel tells the stream, image and info fields apart.
        txtBox.Tag = "stream"
        chanPanel.Controls.Add(txtBox)
        optionText = New Label
        optionText.Location = New Point(getScaledWidth(4), 82 * scaleY)
        optionText.Size = New Size(getScaledWidth(200), 16 * scaleY)
        optionText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        optionText.Text = "Image Thumbnail (URL)"
        chanPanel.Controls.Add(optionText)
        txtBox = New TextBox
        txtBox.Location = New Point(getScaledWidth(4), 97 * scaleY)
        txtBox.Size = New Size(getScaledWidth(200), 16 * scaleY)
        txtBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        txtBox.Text = chan.image
        txtBox.Tag = "image"
        ' The image field is disabled when its text names an object in the embedded image
        ' resources, except for "feed".
        If resman.GetObject(txtBox.Text) IsNot Nothing And txtBox.Text <> "feed" Then
          txtBox.Enabled = False
        End If
        chanPanel.Controls.Add(txtBox)
        optionText = New Label
        optionText.Location = New Point(getScaledWidth(4), 118 * scaleY)
        optionText.Size = New Size(getScaledWidth(200), 16 * scaleY)
        optionText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        optionText.Text = "Description"
        chanPanel.Controls.Add(optionText)
        txtBox = New TextBox
        txtBox.Location = New Point(getScaledWidth(4), 133 * scaleY)
        txtBox.Size = New Size(getScaledWidth(200), 16 * scaleY)
        txtBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        txtBox.Text = chan.info
        txtBox.Tag = "info"
        chanPanel.Controls.Add(txtBox)
      End If
      ' The new panel becomes _optionsPanel so that showMenu and saveChannel work on it.
      Me.Controls.Add(chanPanel)
      chanPanel.BringToFront()
      _optionsPanel = chanPanel
      showMenu()
    Catch ex As Exception
      showError(ex.ToString())
    End Try
  End Sub

  ''' <summary>
  ''' Reads the edit form's fields, adds a new channel or updates the edited one, and always closes
  ''' the form through closeDialog, in Finally.
  ''' </summary>
  Private Sub saveChannel(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      Dim editChan As addChannel = Nothing
      Dim chanName As String = ""
      Dim chanStream As String = ""
      Dim chanImage As String = ""
      Dim chanInfo As String = ""
      For Each box As Control In _optionsPanel.Controls
        If TypeOf box Is TextBox Then
          Dim txtBox As TextBox = CType(box, TextBox)
          ' The name box of an existing channel is found by its addChannel Tag. The name box of a
          ' new channel has Tag Nothing and falls through to Case Else.
          If TypeOf txtBox.Tag Is addChannel Then
            editChan = txtBox.Tag
            chanName = txtBox.Text
          Else
            Select Case txtBox.Tag
              Case "stream"
                chanStream = txtBox.Text
              Case "image"
                chanImage = txtBox.Text
              Case "info"
                chanInfo = txtBox.Text
              Case Else
                chanName = txtBox.Text
            End Select
          End If
        End If
      Next
      ' Nothing is stored unless both name and stream are filled in; for example, name "Jazz" with
      ' a blank stream just closes the form.
      If editChan Is Nothing Then
        If chanName <> "" And chanStream <> "" Then
          editChan = New addChannel(chanName, chanImage, chanStream, chanInfo)
          ' A new channel goes into both the full and the visible list, so it starts visible.
          ' Renaming the panel and tagging it with the name tells closeDialog to add it to the
          ' list box.
          If _prevPanel.Tag = "tv" Then
            _additionalLiveTVChannels.Add(editChan)
            _customLiveTVChannels.Add(editChan)
          Else
            _additionalLiveRadioStations.Add(editChan)
            _customLiveRadioStations.Add(editChan)
          End If
          _optionsPanel.Name = "SaveChannel"
          _optionsPanel.Tag = chanName
        End If
      ElseIf chanName <> "" And chanStream <> "" Then
        For Each comp As Control In _prevPanel.Controls
          If TypeOf comp Is ListBox Then
            Dim idx As Integer = CType(comp, ListBox).Items.IndexOf(editChan.name)
            If idx > -1 Then
              CType(comp, ListBox).Items(idx) = chanName
            End If
          End If
        Next
        editChan.name = chanName
        editChan.stream = chanStream
        editChan.image = chanImage
        editChan.info = chanInfo
      End If
    Catch ex As Exception
      showError(ex.ToString())
    Finally
      closeDialog(sender, e)
    End Try
  End Sub

  ''' <summary>
  ''' Clears every list box on the current panel and refills it. "ChannelsLoaded" gets the visible
  ''' names in order; any other list box gets the entries in the full list that are not visible.
  ''' </summary>
  Private Sub updateDialogChannelList(ByVal type As String)
    For Each box As Control In _optionsPanel.Controls
      If TypeOf box Is ListBox Then
        Dim listBox As ListBox = CType(box, ListBox)
        listBox.Items.Clear()
        If type = "tv" Then
          If listBox.Name = "ChannelsLoaded" Then
            For i As Integer = 0 To _customLiveTVChannels.Count - 1
              listBox.Items.Add(CType(_customLiveTVChannels(i), addChannel).name)
            Next
          Else
            For i As Integer = 0 To _additionalLiveTVChannels.Count - 1
              If Not _customLiveTVChannels.Contains(_additionalLiveTVChannels(i)) Then
                listBox.Items.Add(CType(_additionalLiveTVChannels(i), addChannel).name)
              End If
            Next
          End If
        Else
          If listBox.Name = "ChannelsLoaded" Then
            For i As Integer = 0 To _customLiveRadioStations.Count - 1
              listBox.Items.Add(CType(_customLiveRadioStations(i), addChannel).name)
            Next
          Else
            For i As Integer = 0 To _additionalLiveRadioStations.Count - 1
              If Not _customLiveRadioStations.Contains(_additionalLiveRadioStations(i)) Then
                listBox.Items.Add(CType(_additionalLiveRadioStations(i), addChannel).name)
              End If
            Next
          End If
        End If
      End If
    Next
  End Sub

  Private Sub saveCustomChannels(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim sw As IO.StreamWriter = Nothing
    Dim reloadChannels As Boolean = False
    Try
      Dim renderString As String = ""
      Dim isTV As Boolean = False
      ' Tag may be Nothing here, so it is checked before it is compared with "tv".
      If _optionsPanel.Tag IsNot Nothing Then
        If _optionsPanel.Tag = "tv" Then
          isTV = True
        End If
      End If
      ' The link named "add_favourite" always saves the TV list, whatever panel is open.
      If TypeOf sender Is LinkLabel AndAlso CType(sender, LinkLabel).Name = "add_favourite" Then
        isTV = True
      End If
      If isTV Then
        For i As Integer = 0 To _additionalLiveTVChannels.Count - 1
          renderString += (CType(_additionalLiveTVChannels(i), addChannel).name + "|" + CType(_additionalLiveTVChannels(i), addChannel).stream + "|" + CType(_additionalLiveTVChannels(i), addChannel).image + "|" + CType(_additionalLiveTVChannels(i), addChannel).info)
          If _customLiveTVChannels.Contains(_additionalLiveTVChannels(i)) Then
            renderString += "|visible"
          Else
            renderString += "|hidden"
          End If
          renderString += vbNewLine
        Next
        ' A failure to open the file is passed on to the outer handler, which shows the error.
        sw = New IO.StreamWriter(programPath + "channels.txt", False)
      Else
        For i As Integer = 0 To _additionalLiveRadioStations.Count - 1
          renderString += (CType(_additionalLiveRadioStations(i), addChannel).name + "|" + CType(_additionalLiveRadioStations(i), addChannel).stream + "|" + CType(_additionalLiveRadioStations(i), addChannel).image + "|" + CType(_additionalLiveRadioStations(i), addChannel).info)
          If _customLiveRadioStations.Contains(_additionalLiveRadioStations(i)) Then
            renderString += "|visible"
          Else
            renderString += "|hidden"
          End If
          renderString += vbNewLine
        Next
        sw = New IO.StreamWriter(programPath + "stations.txt", False)
      End If
      If sw IsNot Nothing Then
        sw.Write(renderString)
        sw.Close()
      End If
      ' The list is reloaded only when its menu item is checked, meaning that list is the one
      ' currently showing.
      If (isTV And _menuLiveTV.Checked) Or (Not isTV And _menuLiveRadio.Checked) Then
        reloadChannels = True
      End If
    Catch ex As Exception
      showError(ex.ToString())
    Finally
      ' Also closes the writer if an exception was thrown before the normal close. The dialog then
      ' closes, and the list reloads through navigateLink afterwards.
      If sw IsNot Nothing Then
        sw.Close()
      End If
      closeDialog(sender, e)
      If reloadChannels Then
        navigateLink(sender, e)
      End If
    End Try
  End Sub

  Private Sub cancelOptions(ByVal sender As Object, ByVal e As System.EventArgs)
    If _streamPanel IsNot Nothing Then
      If _streamPanel.Controls.Count > 4 Then
        loadOptions(True)
      End If
      _streamPanel.Dispose()
      _streamPanel = Nothing
    Else
      ' With no stream panel, the options panel is discarded and replaced with an empty one before
      ' the menu is rebuilt.
      _optionsPanel.Dispose()
      _optionsPanel = New Panel
      showMenu()
    End If
  End Sub

  ''' <summary>
  ''' Disposes the current panel. When it was the channel edit form, the remembered list panel is
  ''' restored; otherwise an empty panel remains and the dialog is marked hidden.
  ''' </summary>
  Private Sub closeDialog(ByVal sender As Object, ByVal e As System.EventArgs)
    ' closing edit channel panel returns focus to channel list
    Dim panelName As String = _optionsPanel.Name
    ' "SaveChannel" is set only when saveChannel added a new channel. Its name, held in Tag, is
    ' appended to the visible list box, and closing then continues as for the edit form.
    If panelName = "SaveChannel" Then
      ' add temporary channel to list in options panel
      For Each comp As Control In _prevPanel.Controls
        If TypeOf comp Is ListBox Then
          Dim tempListBox As ListBox = CType(comp, ListBox)
          If tempListBox.Name = "ChannelsLoaded" Then
            tempListBox.Items.Add(_optionsPanel.Tag)
          End If
        End If
      Next
      panelName = "EditChannel"
    End If
    _optionsPanel.Dispose()
    _optionsPanel = New Panel
    If panelName = "EditChannel" Then
      _optionsPanel = _prevPanel
    Else
      _dialogVisible = False
    End If
    showMenu()
  End Sub

  ''' <summary>
  ''' Handles every option checkbox. Named boxes update options or notifications; any other box
  ''' enables or disables its sibling controls in the same parent panel.
  ''' </summary>
  Private Sub checkChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      Dim box As CheckBox = CType(sender, CheckBox)
      Select Case box.Name
        Case "check_update"
          _options.autoUpdate = box.Checked
          saveOptionsToFile()
        Case "check_notification"
          ' Ticking records the current notification URL once and dismisses it. Unticking does
          ' nothing.
          If box.Checked Then
            If Not _notesRead.Contains(_notificationURL) Then
              _notesRead.Add(_notificationURL)
            End If
            dismissNotification()
          End If
        Case "check_showBBC"
          _options.showBBCLiveTV = box.Checked
          saveOptionsToFile()
        Case "check_info"
          'do nothing
        Case Else
          ' A text box whose Tag equals the checkbox name without "check_" is toggled, so
          ' "check_proxy" controls the box tagged "proxy". For names containing "vlc" the box is
          ' enabled when ticked; for the rest it is disabled when ticked.
          For Each comp As Control In CType(box.Parent, Panel).Controls
            If TypeOf comp Is TextBox Then
              Dim tempBox As TextBox = CType(comp, TextBox)
              If tempBox.Tag = box.Name.Replace("check_", "") Then
                If box.Name.IndexOf("vlc") > -1 Then
                  tempBox.Enabled = box.Checked
                Else
                  tempBox.Enabled = Not (box.Checked)
                End If
              End If
            ElseIf TypeOf comp Is ComboBox Then
              Dim tempBox As ComboBox = CType(comp, ComboBox)
              If tempBox.Name = "cmdline" Then
                tempBox.Enabled = Not (box.Checked)
              End If
            ElseIf TypeOf comp Is CheckBox And comp IsNot sender Then
              If (CType(comp, CheckBox).Name <> "check_info") Then
                CType(comp, CheckBox).Enabled = box.Checked
              End If
            ElseIf TypeOf comp Is Button And Me.Name.IndexOf("PPC") > -1 Then
              CType(comp, Button).Enabled = box.Checked
            End If
          Next
      End Select
    Catch ex As Exception
      showError(ex.ToString())
    End Try
  End Sub

End Class
