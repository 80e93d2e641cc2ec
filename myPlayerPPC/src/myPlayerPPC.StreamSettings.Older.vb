Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Leaves the info panel by disposing it and clearing the field, then builds the options
    ''' screen. The null check makes a second call harmless.
    ''' </summary>
    Private Sub showOptionsFromInfoPanel(sender As Object, e As EventArgs)
        If _infoPanel IsNot Nothing Then
            _infoPanel.Dispose()
            _infoPanel = Nothing
            ' Processes pending window messages so the removal of the info panel is handled before
            ' showOptions starts building.
            Application.DoEvents()
        End If
        showOptions(sender, e)
    End Sub
    ''' <summary>
    ''' Builds the whole stream settings screen as one filled panel. A header selector chooses
    ''' between direct access and relay streaming. Three groups of controls, marked by Tag "0", "1"
    ''' and "2", reuse the same rows below it. The panel is then added to the form and the selection
    ''' handler runs once.
    ''' </summary>
    Private Sub showStreamSettings(sender As Object, e As EventArgs)
        Try
            ' Asks any running worker to stop before the screen is replaced. _processingMenu marks
            ' the build as in progress until the Finally block.
            If aThread IsNot Nothing Then aThread.terminate = True
            _processingMenu = True

            If _headerLogo IsNot Nothing Then
                ' Scrolls back to the top so the new panel is laid out from the origin.
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

            Dim newPanel As New Panel
            newPanel.Name = "StreamSettings"
            newPanel.Dock = DockStyle.Fill
            newPanel.BackColor = Color.LightGray
            newPanel.Location = New Point(0, 0)

            ' The selector's index is the mode: 0 means direct access and 1 means the relay
            ' server. The update button and the selection handler both receive this control.
            Dim setting As New ComboBox
            setting.Name = "stream_setting"
            setting.Location = New System.Drawing.Point(getScaledWidth(5), 6 * scaleY)
            setting.Size = New Size(getScaledWidth(209), 18 * scaleY)
            setting.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            setting.Items.Add("Accessing streams directly")
            setting.Items.Add("Streaming via myPlayer media server")
            ' The comparison ignores case because of ToLower. "myplayer" in any casing picks index
            ' 1, and every other value falls back to index 0. A null setting would throw here and
            ' end up in the Catch block.
            Select Case _options.streamSetting.ToLower
                Case "myplayer"
                    setting.SelectedIndex = 1
                Case Else
                    setting.SelectedIndex = 0
            End Select
            ' The handler is attached only after SelectedIndex is set. Setting the index above
            ' therefore does not fire the handler while the panel is still incomplete.
            AddHandler setting.SelectedIndexChanged, AddressOf selectedIndexChanged

            ' Vertical shift added to every row below the header. It stays 0 unless the VGA header
            ' is built, which adds 28 layout units.
            Dim offset As Integer = 0

            'VGA version
            If scaleX = 2 Then
                setting.Visible = False

                ' The resource base name is built from the form's name. A form named "myPlayerPPC"
                ' reads "myPlayerPPC.Images" from the assembly named in _assemblyName.
                Dim resXMenuIcon As New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

                ' Back colour and text colour are both RGB 211,211,211, the same as the panel's
                ' LightGray. Any text in this box therefore blends into the background, and the
                ' box starts 10 pixels left of the panel edge.
                Dim invisibleBox As New TextBox
                invisibleBox.Name = "invisibletext_VGA"
                invisibleBox.BorderStyle = BorderStyle.None
                invisibleBox.HideSelection = True
                invisibleBox.BackColor = Color.FromArgb(211, 211, 211)
                invisibleBox.ForeColor = Color.FromArgb(211, 211, 211)
                invisibleBox.Location = New Point(-10, 0)
                invisibleBox.Text = ""
                newpanel.Controls.Add(invisibleBox)
                _invisibleTextBox = invisibleBox

                ' The two captions offered by the VGA selector, in the same order as the combo
                ' box's indexes.
                Dim items As New ArrayList
                items.Add("Accessing the media streams directly")
                items.Add("Streaming via the myPlayer server")

                Dim textBox2 As New TextBox
                textBox2.Name = "stream_setting_VGA"
                textBox2.BorderStyle = BorderStyle.None
                textBox2.HideSelection = True
                textBox2.BackColor = Color.DimGray
                textBox2.ForeColor = Color.Silver
                Dim size As Integer
                ' The font grows by 4 points, and by 4 more when the form's name does not contain
                ' "PPC". For example, fontSize 9 gives 13, or 17 on such a form.
                size = fontSize + 4
                If Me.Name.IndexOf("PPC") = -1 Then size += 4
                textBox2.Font = New Font("Tahoma", size, FontStyle.Bold)
                ' Mirrors the combo box rule, so both selectors show the same choice for the same
                ' saved setting.
                Select Case _options.streamSetting.ToLower
                    Case "myplayer"
                        textBox2.Text = "Streaming via the myPlayer server"
                    Case Else
                        textBox2.Text = "Accessing the media streams directly"
                End Select
                textBox2.TextAlign = HorizontalAlignment.Center
                textBox2.Location = New System.Drawing.Point(getScaledWidth(8), 10 * scaleY)
                textBox2.Size = New Size(getScaledWidth(206), 40 * scaleY)
                textBox2.Multiline = True
                ' The list of choices rides on the text box's Tag, so optionClick can reach the
                ' items through the sender.
                textBox2.Tag = items
                ' Forms whose name contains "PPC" open the choice when the box gets focus; all
                ' other forms open it on a click.
                If Me.Name.IndexOf("PPC") = -1 Then
                    AddHandler textBox2.Click, AddressOf optionClick
                Else
                    AddHandler textBox2.GotFocus, AddressOf optionClick
                End If

                newPanel.Controls.Add(textBox2)
                ' Brought to the front so the text box sits above the hidden combo box occupying
                ' the same area.
                textBox2.BringToFront()

                'Add combo box icon dummy
                Dim dropdownButton As New PictureBox()
                dropdownButton.Location = New System.Drawing.Point(getScaledWidth(212), 10 * scaleY)
                dropdownButton.Size = New Size(20 * scaleX, 40 * scaleY)
                If scaleX = 2 Then
                    dropdownButton.Image = resXMenuIcon.GetObject("dropdown")
                Else
                    dropdownButton.Image = resXMenuIcon.GetObject("dropdown_small")

                End If
                ' The picture's Tag points back to the text box. A click on the dropdown image
                ' reaches optionClick with a route to the same text box and its items.
                dropdownButton.Tag = textBox2
                AddHandler dropdownButton.Click, AddressOf optionClick
                newpanel.Controls.Add(dropdownButton)

                ' The VGA header runs from 10 to 50 layout units, so every row drops by 28. With
                ' scaleY 2 the first group row moves from 62 to 118 pixels.
                offset += 28
            End If

            ' The combo box is added in both layouts; in the VGA layout it stays hidden but still
            ' holds the selected index.
            newPanel.Controls.Add(setting)

            Dim label As Label
            label = New Label
            ' Tag "0" marks the restrictions text for direct access. Its rows start at 31 plus
            ' offset, the same starting row as groups "1" and "2".
            label.Tag = "0"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (31 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(210), 48 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Content is accessed from your mobile device directly. You may experience some or all of the following restrictions."
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "0"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (80 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(214), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "- BBC iPlayer content can only be streamed"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "0"
            ' Continuation lines are indented to x 11, against 4 for the line that starts each
            ' restriction.
            label.Location = New System.Drawing.Point(getScaledWidth(11), (94 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(210), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "via an Internet provider based in the UK"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "0"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (114 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(214), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "- Certain mobile carriers may block ports"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "0"
            label.Location = New System.Drawing.Point(getScaledWidth(11), (128 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(210), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "required for 3G / HSDPA streaming"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "0"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (148 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(214), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "- The stream may need to be decoded via"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "0"
            label.Location = New System.Drawing.Point(getScaledWidth(11), (162 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(210), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "myPlayer server (RTMP: 4od, 5od, MSN)"
            newPanel.Controls.Add(label)

            label = New Label
            ' Tag "1" marks the relay account group: description, account type, credit figures,
            ' update button, link text and the add credit button.
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (31 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(210), 32 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "On Demand content is streamed via the myPlayer server if credit is available."
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (70 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(100), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Account type:"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(104), (70 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(100), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' The account type is shown as the application name and type joined by a space.
            label.Text = _applicationName & " " & _applicationType
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (92 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(100), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Credit remaining:"
            newPanel.Controls.Add(label)

            label = New Label
            ' The two credit labels carry a Name, unlike most labels. That lets them be found by
            ' key in the panel's Controls. Both start with a placeholder.
            label.Name = "credit_remaining"
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(104), (92 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(100), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "[updating ...]"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (114 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(100), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Used this month:"
            newPanel.Controls.Add(label)

            label = New Label
            label.Name = "session_credit"
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(104), (114 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(72), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "[updating ...]"
            newPanel.Controls.Add(label)

            Dim button As New Button
            button.Tag = setting        'used in click event
            ' The update button sits beside the "Used this month" row, at 109 against that row's
            ' 114. It has no Tag group, so its Tag stays the selector.
            button.Location = New System.Drawing.Point(getScaledWidth(176), (109 + offset) * scaleY)
            button.Size = New Size(getScaledWidth(45), 23 * scaleY)
            button.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            button.Text = "Update"
            AddHandler button.Click, AddressOf clickUpdateCredit
            newPanel.Controls.Add(button)

            label = New Label
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(6), (142 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(218), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "For additional information on streaming visit:"
            Dim temp As Integer = 0
            ' At scaleX 1 the caption becomes "For additional information please visit:". temp
            ' then moves the next line left, from getScaledWidth(13) to getScaledWidth(8).
            If scaleX = 1 Then
                label.Text = label.Text.Replace("on streaming", "please")
                temp = -5
            End If
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "1"
            label.Location = New System.Drawing.Point(getScaledWidth(13 + temp), (159 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(218), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
            label.ForeColor = Color.DimGray
            label.Text = "www.streamvendor.example/streaming"
            newPanel.Controls.Add(label)

            button = New Button
            button.Name = "button_account"
            ' This button carries the group Tag "1" and also a Name, so it can be told apart from
            ' the update button.
            button.Tag = "1"
            button.Location = New System.Drawing.Point(getScaledWidth(14), (180 + offset) * scaleY)
            button.Size = New Size(getScaledWidth(192), 24 * scaleY)
            button.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            button.Text = "Add myPlayer Streaming Credit"
            AddHandler button.Click, AddressOf showAccountPanel
            newPanel.Controls.Add(button)

            label = New Label
            ' Tag "2" marks the server settings group, which starts with the codec choice and the
            ' Live TV only flag.
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (31 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(42), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Codec:"
            newPanel.Controls.Add(label)

            Dim combo As New ComboBox
            combo.Tag = "2"
            combo.Location = New System.Drawing.Point(getScaledWidth(46), (29 + offset) * scaleY)
            combo.Size = New Size(getScaledWidth(52), 18 * scaleY)
            combo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            combo.Items.Add("H264")
            combo.Items.Add("MP4v")
            ' This match is exact and case sensitive. Only "MP4v" selects index 1; anything else
            ' selects H264.
            If _options.streamingCodec = "MP4v" Then
                combo.SelectedIndex = 1
            Else
                combo.SelectedIndex = 0
            End If
            newPanel.Controls.Add(combo)

            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(104), (31 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(88), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Only for Live TV"
            newPanel.Controls.Add(label)

            Dim checkBox As New CheckBox
            checkBox.Tag = "2"
            checkBox.Name = "check_mandatory"
            checkBox.Location = New System.Drawing.Point(getScaledWidth(198), (30 + offset) * scaleY)
            checkBox.Size = New Size(getScaledWidth(16), 16 * scaleY)
            ' The check box starts from the saved Live TV only flag.
            checkBox.Checked = _options.mandatoryOnly
            newPanel.Controls.Add(checkBox)

            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (50 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(210), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "IP address of server running VLC (telnet):"
            newPanel.Controls.Add(label)

            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (70 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(100), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Public IP address:"
            newPanel.Controls.Add(label)

            Dim textbox As New TextBox
            textbox.Name = "serverIP"
            ' The address, port and password boxes carry the Tag "vlc" instead of "2". Code that
            ' picks controls by the Tag "2" alone will not include them.
            textbox.Tag = "vlc"
            textbox.Location = New System.Drawing.Point(getScaledWidth(104), (67 + offset) * scaleY)
            textbox.Size = New Size(getScaledWidth(110), 16 * scaleY)
            textbox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            textbox.Text = _options.serverpublicIP
            newPanel.Controls.Add(textbox)
            ' Brought to the front so the text box draws above the overlapping labels from groups
            ' "0" and "1" on the same row.
            textbox.BringToFront()

            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (92 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(100), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Private IP address:"
            newPanel.Controls.Add(label)

            textbox = New TextBox
            textbox.Name = "privateIP"
            textbox.Tag = "vlc"
            textbox.Location = New System.Drawing.Point(getScaledWidth(104), (89 + offset) * scaleY)
            textbox.Size = New Size(getScaledWidth(110), 16 * scaleY)
            textbox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            textbox.Text = _options.serverprivateIP
            newPanel.Controls.Add(textbox)
            textbox.BringToFront()

            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (114 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(68), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Stream Port:"
            newPanel.Controls.Add(label)

            textbox = New TextBox
            textbox.Name = "serverPort"
            textbox.Tag = "vlc"
            textbox.Location = New System.Drawing.Point(getScaledWidth(72), (111 + offset) * scaleY)
            textbox.Size = New Size(getScaledWidth(38), 16 * scaleY)
            textbox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' Port values are put into the boxes as stored, with no range check here.
            textbox.Text = _options.streamingPort
            newPanel.Controls.Add(textbox)
            textbox.BringToFront()

            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(112), (114 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(64), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Telnet Port:"
            newPanel.Controls.Add(label)

            textbox = New TextBox
            textbox.Name = "telnetPort"
            textbox.Tag = "vlc"
            textbox.Location = New System.Drawing.Point(getScaledWidth(176), (111 + offset) * scaleY)
            textbox.Size = New Size(getScaledWidth(38), 16 * scaleY)
            textbox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            textbox.Text = _options.telnetPort
            newPanel.Controls.Add(textbox)
            textbox.BringToFront()

            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(4), (136 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(118), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "VLC Telnet Password:"
            newPanel.Controls.Add(label)

            textbox = New TextBox
            textbox.Name = "telnetPwd"
            textbox.Tag = "vlc"
            textbox.Location = New System.Drawing.Point(getScaledWidth(122), (133 + offset) * scaleY)
            textbox.Size = New Size(getScaledWidth(92), 16 * scaleY)
            textbox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            textbox.Text = _options.telnetPwd
            newPanel.Controls.Add(textbox)
            textbox.BringToFront()

            ' Empty status label below the stop button. It is created first so it can be handed to
            ' that button.
            label = New Label
            label.Tag = "2"
            label.Location = New System.Drawing.Point(getScaledWidth(33), (184 + offset) * scaleY)
            label.Size = New Size(getScaledWidth(180), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = ""
            newPanel.Controls.Add(label)

            button = New Button
            ' The status label travels as the button's Tag, so stopServerStreaming receives it
            ' through the sender.
            button.Tag = label
            button.Location = New System.Drawing.Point(getScaledWidth(14), (156 + offset) * scaleY)
            button.Size = New Size(getScaledWidth(192), 24 * scaleY)
            button.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            button.Text = "Stop All Streaming on Server"
            AddHandler button.Click, AddressOf stopServerStreaming
            newPanel.Controls.Add(button)

            ' Added only after every child exists. BringToFront then places it above any panel
            ' already on the form, and the field keeps it as the current options panel.
            Me.Controls.Add(newPanel)

            newPanel.BringToFront()
            _optionsPanel = newPanel

            ' First run of the selection handler, made once the whole panel is on the form and
            ' stored in _optionsPanel.
            selectedIndexChanged(setting, e)

            ' In relay mode the selector is disabled and pending messages are processed. The
            ' handler then runs a second time with Nothing as its event arguments.
            If setting.SelectedIndex = 1 Then
                setting.Enabled = False
                Application.DoEvents()
                selectedIndexChanged(setting, Nothing)
            End If

            ' The menu is shown only after the panel and its initial selection are in place.
            showMenu()

            ' The info panel is closed only when the request came from the button named
            ' "button_streamsettings". Pending messages are processed first, so the new screen is
            ' handled before the info panel goes.
            If TypeOf sender Is Button AndAlso DirectCast(sender, Button).Name = "button_streamsettings" Then
                Application.DoEvents()
                closeInfo(sender, e)
            End If
        Catch ex As Exception
            ' Any failure during building is shown with its full exception text instead of being
            ' raised to the caller.
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try
    End Sub

End Class
