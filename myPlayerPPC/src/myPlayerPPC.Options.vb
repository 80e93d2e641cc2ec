' Builds the options screen as a full-size panel of controls laid over the form, filled from the
' current settings in _options and wired to shared handlers. showOptions first sets the terminate
' flag on aThread, raises _processingMenu and resets scrolling. It then creates combo boxes, text
' boxes, labels and a check box, placed through getScaledWidth across and scaleY down. When scaleX
' is 2 the usual setting controls are still built but hidden, and borderless text boxes with
' dropdown images stand in for them, each carrying its choices in Tag for optionClick. Last, it
' may add a program-icon button from a registry entry, shows the panel, stores it in _optionsPanel
' and calls showMenu.
Imports dvcmpt, imsi, ofdlg
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    'threads and methods that runs active on the devices

    Private Sub showOptions(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Any failure is reported through showError and the panel is never added to the form,
        ' while the Finally block still clears _processingMenu.
        Try
            ' Only sets the terminate flag when aThread exists; nothing here waits for the thread,
            ' so it may still be running when the panel appears.
            If aThread IsNot Nothing Then aThread.terminate = True
            ' Held true for the whole build and reset in the Finally below, whether the build
            ' succeeds or throws.
            _processingMenu = True
            ' The scroll position of mypanel and _scrollOffset are reset only when _headerLogo is
            ' set; otherwise they keep their current values.
            If _headerLogo IsNot Nothing Then
                'reset scroll position
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If
            ' Docked to fill the form, so it covers the content beneath once brought to the front;
            ' LightGray is also the colour later given to the hidden VGA text box.
            Dim controlsPanel As Panel = New Panel
            controlsPanel.Name = "Options"
            controlsPanel.Dock = DockStyle.Fill
            controlsPanel.BackColor = Color.LightGray
            controlsPanel.Location = New Point(0, 0)

            ' The first entry maps to "default"; the second entry's wording depends on
            ' _applicationName, but it always sits at index 1.
            Dim playerpref As ComboBox = New ComboBox
            playerpref.Name = "playerpref"
            playerpref.Location = New Point(getScaledWidth(4), 10 * scaleY)
            playerpref.Size = New Size(getScaledWidth(211), 16 * scaleY)
            playerpref.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            playerpref.Items.Add("Load streams with default association")
            If _applicationName = "myPlayer" Then
                playerpref.Items.Add("Configure stream settings individually")
            Else
                playerpref.Items.Add("Load streams with specified application")
            End If
            ' "specify" and "custom" both select index 1; any other stored value, including empty,
            ' leaves SelectedIndex at -1, which counts as "not 1" in every check below and so
            ' disables the command-line controls.
            Select Case _options.playerPref
                Case "default"
                    playerpref.SelectedIndex = 0

                Case "specify"
                    playerpref.SelectedIndex = 1

                Case "custom"
                    playerpref.SelectedIndex = 1
            End Select
            ' Wired after the initial selection is set, so loading the stored value does not raise
            ' selectedIndexChanged; the command-line combo keeps the same order.
            AddHandler playerpref.SelectedIndexChanged, New EventHandler(AddressOf selectedIndexChanged)
            ' At scaleX 2 the standard setting controls are still built and added but hidden, and
            ' the VGA text boxes created further down sit in their place.
            If scaleX = 2 Then playerpref.Visible = False
            controlsPanel.Controls.Add(playerpref)

            Dim configButton As Button = New Button
            configButton.Name = "managebutton"
            ' With the preference combo hidden at scaleX 2, the button moves up into that combo's
            ' row at y 10.
            If scaleX = 2 Then
                configButton.Location = New Point(getScaledWidth(24), 10 * scaleY)
            Else
                configButton.Location = New Point(getScaledWidth(14), 46 * scaleY)
            End If
            configButton.Size = New Size(getScaledWidth(190), 28 * scaleY)
            configButton.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            configButton.Text = "Player Configuration"
            ' Shown only when the second preference (index 1) is selected and the application is
            ' "myPlayer".
            If playerpref.SelectedIndex <> 1 Or _applicationName <> "myPlayer" Then configButton.Visible = False
            AddHandler configButton.Click, New EventHandler(AddressOf showStreamConfigPanel)
            controlsPanel.Controls.Add(configButton)

            ' This command-line box is never made visible here; it holds the stored path and is
            ' linked from the combo below through its Tag.
            Dim cmdlineTextBox As TextBox = New TextBox
            cmdlineTextBox.Name = "cmdline"
            cmdlineTextBox.Tag = "shell"
            cmdlineTextBox.Visible = False
            cmdlineTextBox.Location = New Point(getScaledWidth(4), 40 * scaleY)
            cmdlineTextBox.Size = New Size(getScaledWidth(180), 16 * scaleY)
            cmdlineTextBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            cmdlineTextBox.Text = _options.cmdline
            If playerpref.SelectedIndex <> 1 Then cmdlineTextBox.Enabled = False
            If scaleX = 2 Then cmdlineTextBox.Visible = False
            controlsPanel.Controls.Add(cmdlineTextBox)

            ' The browse button is likewise created hidden and runs showOpenFileDialog when
            ' clicked.
            Dim cmdlineButton As Button = New Button
            cmdlineButton.Name = "ofdlgbutton"
            cmdlineButton.Location = New Point(getScaledWidth(184), 40 * scaleY)
            cmdlineButton.Size = New Size(getScaledWidth(31), 20 * scaleY)
            cmdlineButton.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            cmdlineButton.Text = "..."
            cmdlineButton.Visible = False
            AddHandler cmdlineButton.Click, New EventHandler(AddressOf showOpenFileDialog)
            If scaleX = 2 Then cmdlineButton.Visible = False
            controlsPanel.Controls.Add(cmdlineButton)

            ' Tag links this combo to the hidden command-line text box created above.
            Dim cmdlineCombo As ComboBox = New ComboBox
            cmdlineCombo.Name = "cmdlinecombo"
            cmdlineCombo.Tag = cmdlineTextBox
            cmdlineCombo.Location = New Point(getScaledWidth(4), 40 * scaleY)
            cmdlineCombo.Size = New Size(getScaledWidth(211), 16 * scaleY)
            cmdlineCombo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            cmdlineCombo.Text = _options.cmdline
            cmdlineCombo.Items.Add("\Program Files\CorePlayer\player.exe")
            If _applicationName = "mySpot" Then cmdlineCombo.Items.Add("\Program Files\GreenSoftware\GSPlayer2.exe")
            If _applicationName = "myPlayer" Then
                cmdlineCombo.Items.Add("\Windows\StreamingPlayer.exe")
                cmdlineCombo.Items.Add("\Windows\asplayer.exe [Samsung]")
                cmdlineCombo.Items.Add("\Windows\wmplayer.exe [WM 6.5]")
            End If
            ' Maps a stored path to its labelled list entry by a case-insensitive compare: a
            ' stored "\WINDOWS\WMPLAYER.EXE" becomes the entry with the bracketed label, so it is
            ' selected rather than added a second time.
            Dim currentCmdline As String = _options.cmdline
            If currentCmdline.ToLower = "\windows\asplayer.exe" Then currentCmdline = "\Windows\asplayer.exe [Samsung]"
            If currentCmdline.ToLower = "\windows\wmplayer.exe" Then currentCmdline = "\Windows\wmplayer.exe [WM 6.5]"
            ' Contains is an exact match, so an unlisted path is appended before "Other ...",
            ' which always stays last; in "myPlayer" with four built-in entries the custom path
            ' lands at index 4 and "Other ..." at 5.
            If cmdlineCombo.Items.Contains(currentCmdline) = False Then cmdlineCombo.Items.Add(currentCmdline)
            cmdlineCombo.Items.Add("Other ...")
            ' Selecting by value always finds an entry, because the line above guarantees the path
            ' is in the list.
            cmdlineCombo.SelectedItem = currentCmdline
            AddHandler cmdlineCombo.SelectedIndexChanged, New EventHandler(AddressOf selectedIndexChanged)
            If playerpref.SelectedIndex <> 1 Then cmdlineCombo.Enabled = False
            ' In "myPlayer" with per-stream configuration chosen, the command-line and argument
            ' controls are hidden because the configuration button is shown instead; otherwise
            ' they are only disabled when the preference is not 1.
            If playerpref.SelectedIndex = 1 And _applicationName = "myPlayer" Then cmdlineCombo.Visible = False
            If scaleX = 2 Then cmdlineCombo.Visible = False
            controlsPanel.Controls.Add(cmdlineCombo)

            ' argumentLabel is reused for several labels below; each earlier label stays in the
            ' panel because it was added before the variable is reassigned.
            Dim argumentLabel As Label = New Label
            argumentLabel.Name = "label_args"
            argumentLabel.Location = New Point(getScaledWidth(4), 64 * scaleY)
            argumentLabel.Size = New Size(getScaledWidth(211), 16 * scaleY)
            argumentLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            argumentLabel.Text = "Arguments (%link% represents stream):"
            If playerpref.SelectedIndex = 1 And _applicationName = "myPlayer" Then argumentLabel.Visible = False
            If scaleX = 2 Then argumentLabel.Visible = False
            controlsPanel.Controls.Add(argumentLabel)

            Dim argumentTextbox As TextBox = New TextBox
            argumentTextbox.Name = "cmdlineArgs"
            argumentTextbox.Tag = "shell"
            argumentTextbox.Location = New Point(getScaledWidth(4), 80 * scaleY)
            argumentTextbox.Size = New Size(getScaledWidth(210), 16 * scaleY)
            argumentTextbox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            argumentTextbox.Text = _options.cmdlineArgs
            If playerpref.SelectedIndex <> 1 Then argumentTextbox.Enabled = False
            If playerpref.SelectedIndex = 1 And _applicationName = "myPlayer" Then argumentTextbox.Visible = False
            If scaleX = 2 Then argumentTextbox.Visible = False
            controlsPanel.Controls.Add(argumentTextbox)

            ' Only "myPlayer" gets the DTV stream quality combo, placed left of the font combo on
            ' the same row.
            If _applicationName = "myPlayer" Then
                argumentLabel = New Label
                argumentLabel.Location = New Point(getScaledWidth(4), 110 * scaleY)
                argumentLabel.Size = New Size(getScaledWidth(70), 16 * scaleY)
                argumentLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                argumentLabel.Text = "DTV Stream"
                If scaleX = 2 Then argumentLabel.Visible = False
                controlsPanel.Controls.Add(argumentLabel)

                Dim streamQualityCombo As ComboBox = New ComboBox
                streamQualityCombo.Name = "StreamQualityDTV"
                streamQualityCombo.Location = New Point(getScaledWidth(72), 107 * scaleY)
                streamQualityCombo.Size = New Size(getScaledWidth(46), 16 * scaleY)
                streamQualityCombo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                streamQualityCombo.Items.Add("wifi")
                streamQualityCombo.Items.Add("3G")
                streamQualityCombo.Items.Add("HD")
                ' The stored value is lowered first, so "HD" and "hd" both select index 2; an
                ' unrecognised value leaves no selection.
                Select Case _options.defaultStreamDTV.ToLower
                    Case "wifi"
                        streamQualityCombo.SelectedIndex = 0
                    Case "3g"
                        streamQualityCombo.SelectedIndex = 1
                    Case "hd"
                        streamQualityCombo.SelectedIndex = 2
                End Select
                If scaleX = 2 Then streamQualityCombo.Visible = False
                controlsPanel.Controls.Add(streamQualityCombo)
                'Fix up myPlayer tabbing orders
                streamQualityCombo.BringToFront()
            End If
            argumentLabel = New Label
            argumentLabel.Location = New Point(getScaledWidth(125), 110 * scaleY)
            argumentLabel.Size = New Size(getScaledWidth(32), 16 * scaleY)
            argumentLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            argumentLabel.Text = "Font"
            If scaleX = 2 Then argumentLabel.Visible = False
            controlsPanel.Controls.Add(argumentLabel)

            Dim fontSizeCombo As ComboBox = New ComboBox
            fontSizeCombo.Name = "FontSize"
            fontSizeCombo.Location = New Point(getScaledWidth(153), 107 * scaleY)
            fontSizeCombo.Size = New Size(getScaledWidth(62), 16 * scaleY)
            fontSizeCombo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            fontSizeCombo.Items.Add("Smallest")
            fontSizeCombo.Items.Add("Small")
            fontSizeCombo.Items.Add("Normal")
            ' "Large" is offered only when either screen dimension is exactly 800.
            If screenWidth = 800 Or screenHeight = 800 Then fontSizeCombo.Items.Add("Large")
            ' Case-insensitive match against the stored name, first match wins; a stored "Large"
            ' on a screen without that entry leaves nothing selected.
            For i As Integer = 0 To fontSizeCombo.Items.Count - 1
                If fontSizeCombo.Items.Item(i).ToString.ToLower = _options.fontSize.ToLower Then
                    fontSizeCombo.SelectedIndex = i
                    Exit For
                End If
            Next
            If scaleX = 2 Then fontSizeCombo.Visible = False
            controlsPanel.Controls.Add(fontSizeCombo)
            'Fix up myPlayer tabbing orders
            fontSizeCombo.BringToFront()

            If _applicationName = "myPlayer" Then
                argumentLabel = New Label
                argumentLabel.Location = New Point(getScaledWidth(4), 162 * scaleY)
                argumentLabel.Size = New Size(getScaledWidth(124), 16 * scaleY)
                argumentLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                argumentLabel.Text = "Category Size / Spacing"
                If scaleX = 2 Then argumentLabel.Visible = False
                controlsPanel.Controls.Add(argumentLabel)

                ' fontSizeCombo is reused for the spacing combo; the font combo is already in the
                ' panel, so reassigning the variable does not remove it.
                fontSizeCombo = New ComboBox
                fontSizeCombo.Name = "LabelSpacing"
                fontSizeCombo.Location = New Point(getScaledWidth(128), 159 * scaleY)
                fontSizeCombo.Size = New Size(getScaledWidth(87), 16 * scaleY)
                fontSizeCombo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                fontSizeCombo.Items.Add("Normal")
                fontSizeCombo.Items.Add("Large")
                fontSizeCombo.Items.Add("Largest")
                ' Same matching as the font combo, e.g. a stored "largest" selects index 2.
                For i As Integer = 0 To fontSizeCombo.Items.Count - 1
                    If fontSizeCombo.Items.Item(i).ToString.ToLower = _options.labelSpacing.ToLower Then
                        fontSizeCombo.SelectedIndex = i
                        Exit For
                    End If
                Next
                If scaleX = 2 Then fontSizeCombo.Visible = False
                controlsPanel.Controls.Add(fontSizeCombo)
                'Fix up myPlayer tabbing orders
                fontSizeCombo.BringToFront()
            End If

            'new code to display image options for smartphones that use VGA landscape mode
            If scaleX = 2 Then
                ' Dropdown arrow images come from a resource set named after the form plus
                ' ".Images" in the assembly named by _assemblyName.
                Dim _resourceManager As System.Resources.ResourceManager = New Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))

                ' Borderless box placed 10 pixels left of the panel edge, with text and background
                ' both 211,211,211, the panel's LightGray, so it does not stand out; the reference
                ' is kept in _invisibleTextBox.
                cmdlineTextBox = New TextBox
                cmdlineTextBox.Name = "invisibletext_VGA"
                cmdlineTextBox.BorderStyle = BorderStyle.None
                cmdlineTextBox.HideSelection = True
                cmdlineTextBox.BackColor = Color.FromArgb(211, 211, 211)
                cmdlineTextBox.ForeColor = Color.FromArgb(211, 211, 211)
                cmdlineTextBox.Location = New Point(-10, 0)
                cmdlineTextBox.Text = ""
                controlsPanel.Controls.Add(cmdlineTextBox)
                _invisibleTextBox = cmdlineTextBox

                ' "mySpot" gets the player-choice and path pickers; any other application name
                ' gets only the DTV quality picker.
                If _applicationName = "mySpot" Then
                    ' The choices travel with the text box in its Tag, where optionClick can read
                    ' them from the sender.
                    Dim optionsList As ArrayList = New ArrayList
                    optionsList.Add("Load streams with default association")
                    If _applicationName = "myPlayer" Then
                        optionsList.Add("Configure stream settings individually")
                    Else
                        optionsList.Add("Load streams with specified application")
                    End If
                    cmdlineTextBox = New TextBox
                    cmdlineTextBox.Name = "playerpref_VGA"
                    cmdlineTextBox.BorderStyle = BorderStyle.None
                    cmdlineTextBox.HideSelection = True
                    cmdlineTextBox.BackColor = Color.DimGray
                    cmdlineTextBox.ForeColor = Color.Silver
                    ' Example: with fontSize 8 the text is 12 point on a form whose name contains
                    ' "PPC" and 16 point otherwise.
                    Dim labelFontSize As Integer = fontSize + 4
                    If Me.Name.IndexOf("PPC") = -1 Then labelFontSize += 4
                    cmdlineTextBox.Font = New Font("Tahoma", labelFontSize, FontStyle.Bold)
                    ' A playerPref outside these three values leaves the box empty.
                    Select Case _options.playerPref
                        Case "default"
                            cmdlineTextBox.Text = "Load streams with default association"

                        Case "specify"
                            cmdlineTextBox.Text = "Load streams with specified application"
                        Case "custom"
                            cmdlineTextBox.Text = "Load streams with specified application"

                    End Select
                    cmdlineTextBox.TextAlign = HorizontalAlignment.Center
                    cmdlineTextBox.Location = New Point(getScaledWidth(8), 10 * scaleY)
                    cmdlineTextBox.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdlineTextBox.Multiline = True
                    cmdlineTextBox.Tag = optionsList
                    ' Forms whose name lacks "PPC" respond to a click, while "PPC" forms respond
                    ' when the box gains focus; both routes run optionClick.
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdlineTextBox.Click, New EventHandler(AddressOf optionClick)
                    Else
                        AddHandler cmdlineTextBox.GotFocus, New EventHandler(AddressOf optionClick)
                    End If
                    controlsPanel.Controls.Add(cmdlineTextBox)
                    cmdlineTextBox.BringToFront()

                    ' The arrow image sits just right of the text box at the same height, and its
                    ' Tag points back to the text box, so clicking it also runs optionClick.
                    Dim picturebox As PictureBox = New PictureBox
                    picturebox.Location = New Point(getScaledWidth(212), 10 * scaleY)
                    picturebox.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        picturebox.Image = _resourceManager.GetObject("dropdown")
                    Else
                        picturebox.Image = _resourceManager.GetObject("dropdown_small")
                    End If
                    picturebox.Tag = cmdlineTextBox
                    AddHandler picturebox.Click, New EventHandler(AddressOf optionClick)
                    controlsPanel.Controls.Add(picturebox)

                    ' Same path list as the desktop combo, rebuilt with the same normalisation;
                    ' its closing entry, " Other ...", carries a leading space that the combo's
                    ' "Other ..." lacks.
                    optionsList = New ArrayList
                    optionsList.Add("\Program Files\CorePlayer\player.exe")
                    If _applicationName = "mySpot" Then optionsList.Add("\Program Files\GreenSoftware\GSPlayer2.exe")
                    If _applicationName = "myPlayer" Then
                        optionsList.Add("\Windows\StreamingPlayer.exe")
                        optionsList.Add("\Windows\asplayer.exe [Samsung]")
                        optionsList.Add("\Windows\wmplayer.exe [WM 6.5]")
                    End If
                    currentCmdline = _options.cmdline
                    If currentCmdline.ToLower = "\windows\asplayer.exe" Then currentCmdline = "\Windows\asplayer.exe [Samsung]"
                    If currentCmdline.ToLower = "\windows\wmplayer.exe" Then currentCmdline = "\Windows\wmplayer.exe [WM 6.5]"
                    If optionsList.Contains(currentCmdline) = False Then optionsList.Add(currentCmdline)
                    optionsList.Add(" Other ...")
                    cmdlineTextBox = New TextBox
                    cmdlineTextBox.Name = "cmdlinecombo_VGA"
                    cmdlineTextBox.BorderStyle = BorderStyle.None
                    cmdlineTextBox.HideSelection = True
                    cmdlineTextBox.BackColor = Color.DimGray
                    cmdlineTextBox.ForeColor = Color.Silver
                    cmdlineTextBox.Font = New Font("Tahoma", labelFontSize, FontStyle.Bold)
                    ' The displayed text comes from formatOptionTextBox applied to the labelled
                    ' path.
                    cmdlineTextBox.Text = formatOptionTextBox(currentCmdline)
                    ' Disabled only for an exact "default" preference; an empty or unknown
                    ' preference leaves it enabled, unlike the desktop controls.
                    If _options.playerPref = "default" Then cmdlineTextBox.Enabled = False
                    cmdlineTextBox.TextAlign = HorizontalAlignment.Left
                    cmdlineTextBox.Location = New Point(getScaledWidth(8), 58 * scaleY)
                    cmdlineTextBox.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdlineTextBox.Multiline = True
                    cmdlineTextBox.Tag = optionsList
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdlineTextBox.Click, New EventHandler(AddressOf optionClick)
                    Else
                        AddHandler cmdlineTextBox.GotFocus, New EventHandler(AddressOf optionClick)
                    End If
                    controlsPanel.Controls.Add(cmdlineTextBox)
                    cmdlineTextBox.BringToFront()

                    picturebox = New PictureBox
                    picturebox.Location = New Point(getScaledWidth(212), 58 * scaleY)
                    picturebox.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        picturebox.Image = _resourceManager.GetObject("dropdown")
                    Else
                        picturebox.Image = _resourceManager.GetObject("dropdown_small")
                    End If
                    picturebox.Tag = cmdlineTextBox
                    AddHandler picturebox.Click, New EventHandler(AddressOf optionClick)
                    controlsPanel.Controls.Add(picturebox)

                    cmdlineTextBox = New TextBox
                    ' The warning is shown only when no file exists at the stored path, the
                    ' unlabelled form of the value that filled the path box.
                    cmdlineTextBox.Name = "label_badpath"
                    cmdlineTextBox.BorderStyle = BorderStyle.None
                    cmdlineTextBox.HideSelection = True
                    cmdlineTextBox.BackColor = Color.LightGray
                    cmdlineTextBox.ForeColor = Color.Black
                    cmdlineTextBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                    ' The message quotes the labelled form of the path, so a stored
                    ' "\windows\wmplayer.exe" appears here with its bracketed label.
                    cmdlineTextBox.Text = "Application not found with path:" + vbCrLf + currentCmdline + vbCrLf + vbCrLf + "Please select an alternative media player or select ""Other ..."" to search your device"
                    cmdlineTextBox.Location = New Point(getScaledWidth(10), 112 * scaleY)
                    cmdlineTextBox.Size = New Size(getScaledWidth(220), 80 * scaleY)
                    cmdlineTextBox.Multiline = True
                    cmdlineTextBox.Visible = Not System.IO.File.Exists(_options.cmdline)
                    controlsPanel.Controls.Add(cmdlineTextBox)
                Else
                    ' Same font sizing as the other VGA branch: fontSize plus 4, plus 4 more when
                    ' the form name lacks "PPC".
                    Dim labelFontSize As Integer = fontSize + 4
                    If Me.Name.IndexOf("PPC") = -1 Then labelFontSize += 4
                    Dim optionsList As ArrayList = New ArrayList
                    ' Listed as standard, low, high, while the desktop combo lists wifi, 3G, HD;
                    ' the text chosen below maps wifi to standard and 3g to low.
                    optionsList.Add("  Live Digital TV:   Standard quality")
                    optionsList.Add("      Live Digital TV:      Low quality")
                    optionsList.Add("      Live Digital TV:      High quality")
                    cmdlineTextBox = New TextBox
                    cmdlineTextBox.Name = "StreamQualityDTV_VGA"
                    cmdlineTextBox.BorderStyle = BorderStyle.None
                    cmdlineTextBox.HideSelection = True
                    cmdlineTextBox.BackColor = Color.DimGray
                    cmdlineTextBox.ForeColor = Color.Silver
                    cmdlineTextBox.Font = New Font("Tahoma", labelFontSize, FontStyle.Bold)
                    ' This match is exact and case-sensitive, unlike the desktop combo's lowered
                    ' compare: only "wifi" and "3g" pick their own texts, and anything else, such
                    ' as "3G", "HD" or empty, shows high quality.
                    Select Case _options.defaultStreamDTV
                        Case "wifi"
                            cmdlineTextBox.Text = "  Live Digital TV:   Standard quality"
                        Case "3g"
                            cmdlineTextBox.Text = "      Live Digital TV:      Low quality"
                        Case Else
                            cmdlineTextBox.Text = "      Live Digital TV:      High quality"
                    End Select
                    cmdlineTextBox.TextAlign = HorizontalAlignment.Center
                    cmdlineTextBox.Location = New Point(getScaledWidth(8), 98 * scaleY)
                    cmdlineTextBox.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdlineTextBox.Multiline = True
                    cmdlineTextBox.Tag = optionsList
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdlineTextBox.Click, New EventHandler(AddressOf optionClick)
                    Else
                        AddHandler cmdlineTextBox.GotFocus, New EventHandler(AddressOf optionClick)
                    End If
                    controlsPanel.Controls.Add(cmdlineTextBox)
                    cmdlineTextBox.BringToFront()

                    Dim picturebox As PictureBox = New PictureBox
                    picturebox.Location = New Point(getScaledWidth(212), 98 * scaleY)
                    picturebox.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        picturebox.Image = _resourceManager.GetObject("dropdown")
                    Else
                        picturebox.Image = _resourceManager.GetObject("dropdown_small")
                    End If
                    picturebox.Tag = cmdlineTextBox
                    AddHandler picturebox.Click, New EventHandler(AddressOf optionClick)
                    controlsPanel.Controls.Add(picturebox)
                End If
            End If

            argumentLabel = New Label
            ' Shown at every scale, with extra offsets of (scaleX-1)*20 across and (scaleY-1)*40
            ' down; at scaleY 1 the label sits at y 188, at scaleY 2 at 40 + 376 = 416.
            argumentLabel.Location = New Point((scaleX - 1) * 20 + getScaledWidth(4), (scaleY - 1) * 40 + 188 * scaleY)
            argumentLabel.Size = New Size(getScaledWidth(188), 16 * scaleY)
            argumentLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            argumentLabel.Text = "Limit Global TV feeds (uses less RAM)"
            controlsPanel.Controls.Add(argumentLabel)

            Dim checkbox As CheckBox = New CheckBox
            checkbox.Name = "check_limitfeeds"
            ' Uses the same scale offsets as its label but starts 4 units higher, so at scale 1
            ' its top is at y 184.
            checkbox.Location = New Point((scaleX - 1) * 20 + getScaledWidth(198), (scaleY - 1) * 40 + 184 * scaleY)
            checkbox.Size = New Size(getScaledWidth(24), 24 * scaleY)
            checkbox.Checked = _options.limitTVFeeds
            ' Wired after Checked is set from _options, so loading the stored value does not run
            ' checkChanged.
            AddHandler checkbox.Click, New EventHandler(AddressOf checkChanged)
            controlsPanel.Controls.Add(checkbox)

            'Code to show the option to upload the program icon
            Try
                ' Opened writable because a missing icon path is written back below; when the key
                ' is absent, the result is Nothing and no button is added, and any registry error
                ' is caught by the inner Try so the rest of the panel still appears.
                Dim regkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("\Security\Shell\StartInfo\Start\" + _applicationName + ".lnk", True)
                If regkey IsNot Nothing AndAlso regkey.ValueCount > 0 Then
                    Dim iconButton As Button = New Button
                    ' A missing value and an empty one both compare equal to "" in Visual Basic,
                    ' so either case takes the default-path branch.
                    Dim regValue As String = CStr(regkey.GetValue("Icon"))
                    If regValue = "" Then
                        ' Example: with _applicationName "mySpot" the value becomes programPath
                        ' followed by "mySpot_icon.png", and the button's Tag holds that same
                        ' path.
                        regkey.SetValue("Icon", programPath + _applicationName + "_icon.png", Microsoft.Win32.RegistryValueKind.String)
                        iconButton.Tag = programPath + _applicationName + "_icon.png"
                    Else
                        ' An existing icon path is left unchanged in the registry and stored in
                        ' the button's Tag for showIconUpdate's sender.
                        iconButton.Tag = regValue
                    End If
                    Dim offset As Integer = 0
                    ' At scaleX 2 the button moves 10 units right, so it starts at 24 like the
                    ' configuration button's VGA position instead of 14.
                    If scaleX = 2 Then offset = 10
                    iconButton.Location = New Point(getScaledWidth(14 + offset), 266 * scaleY)
                    iconButton.Size = New Size(getScaledWidth(190), 28 * scaleY)
                    iconButton.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                    iconButton.Text = "Update " + _applicationName + " Program Icon"
                    AddHandler iconButton.Click, New EventHandler(AddressOf showIconUpdate)
                    controlsPanel.Controls.Add(iconButton)
                End If
                If regkey IsNot Nothing Then regkey.Close()
            Catch ex As Exception
            End Try

            ' Added only after every control is built, so a failure above leaves the form's
            ' visible content unchanged; BringToFront puts the panel above the existing content.
            Me.Controls.Add(controlsPanel)
            controlsPanel.BringToFront()
            ' The panel is recorded in _optionsPanel before showMenu runs, so the menu is set up
            ' with the options screen already in place.
            _optionsPanel = controlsPanel
            showMenu()
        Catch ex As Exception
            ' The full exception text, including the stack trace, is passed to showError.
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try
    End Sub

End Class
