Imports System.IO
Imports Microsoft.Win32

Imports kscroll.ListBoxKs
Imports dvcmpt.myDeviceInfo
Imports imsi.myUtility
Imports ofdlg.myOpenFileDialog

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region " Options Panel "

    ''' <summary>
    ''' Builds the whole options panel from scratch on each call. It stops background work, scrolls
    ''' to the top, creates every selector from the current _options values, then adds the panel
    ''' over the form. Other handlers find these controls by their Name, so the names given here
    ''' must stay as they are. When scaleX is 2, the standard combo boxes are still created and
    ''' added but hidden, and large text-box selectors with dropdown arrows are laid out in their
    ''' place.
    ''' </summary>
    Private Sub showOptions(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Any exception during the build is passed to showError, and the Finally block clears
        ' _processingMenu whether the panel was finished or not.
        Try
            'terminate currently running processes on the back end
            If Not aThread Is Nothing Then
                ' Setting terminate only asks the running thread to stop. This method does not
                ' wait for it before it starts building the panel.
                aThread.terminate = True
            End If
            ' _processingMenu stays True for the whole build and is reset only in the Finally
            ' block at the end.
            _processingMenu = True

            'make sure we are at top of screen
            If Not _headerLogo Is Nothing Then
                ' The panel scroll position and _scrollOffset are reset together so they stay in
                ' step. The reset happens only when a header logo exists.
                Me.mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

            ' Dock Fill makes the panel cover the form's whole client area, so the Location set
            ' below does not decide where it is drawn.
            Dim optionsPanel As New Panel
            optionsPanel.Name = "Options"
            optionsPanel.Dock = DockStyle.Fill
            optionsPanel.BackColor = Color.LightGray
            optionsPanel.Location = New Point(0, 0)

            Dim playerPref As New ComboBox
            playerPref.Name = "playerpref"
            ' Horizontal values go through getScaledWidth, while vertical values are multiplied by
            ' scaleY directly. With scaleY of 2, a top of 10 becomes 20.
            playerPref.Location = New Point(getScaledWidth(4), 10 * scaleY)
            playerPref.Size = New Size(getScaledWidth(211), 16 * scaleY)
            Dim lFontSize As Int32 = fontSize
            playerPref.Font = New Font("Tahoma", lFontSize, FontStyle.Regular)
            ' Item order carries meaning: index 0 is default association, and index 1 is either
            ' per-stream configuration or a specified application, depending on _applicationName.
            playerPref.Items.Add("Load streams with default association")
            If _applicationName = "myPlayer" Then
                playerPref.Items.Add("Configure stream settings individually")
            Else
                playerPref.Items.Add("Load streams with specified application")
            End If

            ' Both "specify" and "custom" select index 1, so the combo shows them the same way.
            ' Any other stored value leaves SelectedIndex at -1 with nothing selected.
            Select Case _options.playerPref
                Case "default"
                    playerPref.SelectedIndex = 0
                Case "specify"
                    playerPref.SelectedIndex = 1
                Case "custom"
                    playerPref.SelectedIndex = 1
            End Select
            ' The handler is attached only after the initial selection, so setting SelectedIndex
            ' above does not raise selectedIndexChanged while the panel is being built.
            AddHandler playerPref.SelectedIndexChanged, AddressOf selectedIndexChanged
            ' On scaleX 2 screens the combo is hidden but still added to the panel, so code that
            ' looks it up by name still finds it.
            If scaleX = 2 Then playerPref.Visible = False
            optionsPanel.Controls.Add(playerPref)

            Dim managebutton As New Button()
            managebutton.Name = "managebutton"
            ' When scaleX is 2 the playerpref combo is hidden, so the button moves up into that
            ' row at 10. Otherwise it sits below the combo at 46.
            If scaleX = 2 Then
                managebutton.Location = New Point(getScaledWidth(24), 10 * scaleY)
            Else
                managebutton.Location = New Point(getScaledWidth(14), 46 * scaleY)
            End If
            managebutton.Size = New Size(getScaledWidth(190), 28 * scaleY)
            managebutton.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            managebutton.Text = "Player Configuration"
            ' The configuration button shows only for myPlayer with index 1 selected. Any other
            ' application or selection keeps it hidden.
            If playerPref.SelectedIndex <> 1 Or _applicationName <> "myPlayer" Then
                managebutton.Visible = False
            End If
            AddHandler managebutton.Click, AddressOf showStreamConfigPanel
            optionsPanel.Controls.Add(managebutton)


            ' This path text box starts hidden, and it is disabled unless index 1 is chosen. The
            ' cmdlinecombo at the same position is what the user sees, and that combo holds a
            ' reference to this box in its Tag.
            Dim cmdline As New TextBox
            cmdline.Name = "cmdline"
            cmdline.Tag = "shell"
            cmdline.Visible = False
            cmdline.Location = New Point(getScaledWidth(4), 40 * scaleY)
            cmdline.Size = New Size(getScaledWidth(180), 16 * scaleY)
            cmdline.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            cmdline.Text = _options.cmdline
            If playerPref.SelectedIndex <> 1 Then cmdline.Enabled = False
            If scaleX = 2 Then cmdline.Visible = False
            optionsPanel.Controls.Add(cmdline)

            ' The managebutton variable is reused for a second button. The first button is already
            ' in the panel's Controls, so replacing the reference does not remove it.
            managebutton = New Button
            managebutton.Name = "ofdlgbutton"
            managebutton.Location = New Point(getScaledWidth(184), 40 * scaleY)
            managebutton.Size = New Size(getScaledWidth(31), 20 * scaleY)
            managebutton.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            managebutton.Text = "..."
            ' The browse button starts hidden on every screen size, and its click goes to
            ' showOpenFileDialog.
            managebutton.Visible = False
            AddHandler managebutton.Click, AddressOf showOpenFileDialog
            If scaleX = 2 Then managebutton.Visible = False
            optionsPanel.Controls.Add(managebutton)

            Dim cmdlinecombo As New ComboBox
            cmdlinecombo.Name = "cmdlinecombo"
            ' The Tag links the combo to the hidden cmdline text box, so a handler that receives
            ' the combo can reach the box.
            cmdlinecombo.Tag = cmdline
            cmdlinecombo.Location = New Point(getScaledWidth(4), 40 * scaleY)
            cmdlinecombo.Size = New Size(getScaledWidth(211), 16 * scaleY)
            cmdlinecombo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' Text is set before any items exist. The SelectedItem assignment further down sets
            ' the shown choice once the list is filled.
            cmdlinecombo.Text = _options.cmdline
            cmdlinecombo.Items.Add("\Program Files\CorePlayer\player.exe")
            ' The suggested player paths depend on _applicationName. Only the first path is
            ' offered to every application.
            If _applicationName = "mySpot" Then
                cmdlinecombo.Items.Add("\Program Files\GreenSoftware\GSPlayer2.exe")
            End If
            If _applicationName = "myPlayer" Then
                cmdlinecombo.Items.Add("\Windows\StreamingPlayer.exe")
                cmdlinecombo.Items.Add("\Windows\asplayer.exe [Samsung]")
                cmdlinecombo.Items.Add("\Windows\wmplayer.exe [WM 6.5]")
            End If
            ' Two player paths are stored without the bracketed label that their list entries
            ' carry, so a case-insensitive match rewrites them to the labelled form. For example,
            ' a stored "\WINDOWS\WMPLAYER.EXE" lower-cases to a match and becomes the labelled
            ' wmplayer entry.
            Dim cx As String = _options.cmdline
            If cx.ToLower = "\windows\asplayer.exe" Then cx = "\Windows\asplayer.exe [Samsung]"
            If cx.ToLower = "\windows\wmplayer.exe" Then cx = "\Windows\wmplayer.exe [WM 6.5]"
            ' Any other stored path is appended so that it can be selected, including an empty
            ' one. Contains compares exactly, so a path differing only in case adds a second
            ' entry.
            If cmdlinecombo.Items.Contains(cx) = False Then
                cmdlinecombo.Items.Add(cx)
            End If
            ' "Other ..." is always the last item, after any appended stored path.
            cmdlinecombo.Items.Add("Other ...")
            ' The selection is made before AddHandler, so it does not raise selectedIndexChanged
            ' during setup. cx is always in the list by now, so this assignment always finds an
            ' item.
            cmdlinecombo.SelectedItem = cx
            AddHandler cmdlinecombo.SelectedIndexChanged, AddressOf selectedIndexChanged
            ' The combo is enabled only while the specified-application choice at index 1 is
            ' active.
            If playerPref.SelectedIndex <> 1 Then cmdlinecombo.Enabled = False
            ' For myPlayer in per-stream mode, the path combo, the arguments label and the
            ' arguments box are all hidden, and the configuration button is shown instead.
            If playerPref.SelectedIndex = 1 And _applicationName = "myPlayer" Then cmdlinecombo.Visible = False
            If scaleX = 2 Then cmdlinecombo.Visible = False
            optionsPanel.Controls.Add(cmdlinecombo)

            Dim label_args As New Label
            label_args.Name = "label_args"
            label_args.Location = New Point(getScaledWidth(4), 64 * scaleY)
            label_args.Size = New Size(getScaledWidth(211), 16 * scaleY)
            label_args.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' The label names %link% as the placeholder for the stream inside the arguments text.
            label_args.Text = "Arguments (%link% represents stream):"
            If playerPref.SelectedIndex = 1 And _applicationName = "myPlayer" Then label_args.Visible = False
            If scaleX = 2 Then label_args.Visible = False
            optionsPanel.Controls.Add(label_args)


            ' cmdline is reused for the arguments box, which is named cmdlineArgs, filled from
            ' _options.cmdlineArgs and shares the "shell" Tag with the path box.
            cmdline = New TextBox
            cmdline.Name = "cmdlineArgs"
            cmdline.Tag = "shell"
            cmdline.Location = New Point(getScaledWidth(4), 80 * scaleY)
            cmdline.Size = New Size(getScaledWidth(210), 16 * scaleY)
            cmdline.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            cmdline.Text = _options.cmdlineArgs
            If playerPref.SelectedIndex <> 1 Then cmdline.Enabled = False
            If playerPref.SelectedIndex = 1 And _applicationName = "myPlayer" Then cmdline.Visible = False
            If scaleX = 2 Then cmdline.Visible = False
            optionsPanel.Controls.Add(cmdline)

            ' The quality, thumbnail and spacing selectors are built only for myPlayer. Other
            ' applications get the player rows and the Font selector only.
            If _applicationName = "myPlayer" Then

                Dim label_quality As New Label
                label_quality.Location = New Point(getScaledWidth(4), 110 * scaleY)
                label_quality.Size = New Size(getScaledWidth(80), 16 * scaleY)
                label_quality.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                label_quality.Text = "Stream quality"
                If scaleX = 2 Then label_quality.Visible = False
                optionsPanel.Controls.Add(label_quality)

                Dim streamQualityMobile As New ComboBox
                streamQualityMobile.Name = "StreamQuality"
                streamQualityMobile.Location = New Point(getScaledWidth(80), 107 * scaleY)
                streamQualityMobile.Size = New Size(getScaledWidth(42), 16 * scaleY)
                streamQualityMobile.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                streamQualityMobile.Items.Add("Std")
                streamQualityMobile.Items.Add("Low")

                ' "wifi" maps to Std and "3g" to Low. The stored value is lower-cased, so its case
                ' does not matter, and any other value leaves nothing selected.
                Select Case _options.defaultStream.ToLower
                    Case "wifi"
                        streamQualityMobile.SelectedIndex = 0

                    Case "3g"
                        streamQualityMobile.SelectedIndex = 1

                End Select
                If scaleX = 2 Then streamQualityMobile.Visible = False
                optionsPanel.Controls.Add(streamQualityMobile)
                ' The label to the left starts at 4 and is 80 wide, so it reaches the combo's left
                ' edge at 80. BringToFront keeps the combo drawn above the label.
                streamQualityMobile.BringToFront()

                label_quality = New Label
                label_quality.Location = New Point(getScaledWidth(4), 136 * scaleY)
                label_quality.Size = New Size(getScaledWidth(80), 16 * scaleY)
                label_quality.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                label_quality.Text = "Server quality"
                If scaleX = 2 Then label_quality.Visible = False
                optionsPanel.Controls.Add(label_quality)

                Dim streamQualityServer As New ComboBox
                streamQualityServer.Name = "StreamQualityServer"
                streamQualityServer.Location = New Point(getScaledWidth(80), 133 * scaleY)
                streamQualityServer.Size = New Size(getScaledWidth(43), 16 * scaleY)
                streamQualityServer.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                streamQualityServer.Items.Add("Std")
                streamQualityServer.Items.Add("Low")
                streamQualityServer.Items.Add("High")
                ' There are three values here: "wifi" is Std, "3g" is Low and "hd" is High. These
                ' indexes follow the order in which the items were added above.
                Select Case _options.defaultStreamServer.ToLower
                    Case "wifi"
                        streamQualityServer.SelectedIndex = 0

                    Case "3g"
                        streamQualityServer.SelectedIndex = 1

                    Case "hd"
                        streamQualityServer.SelectedIndex = 2

                End Select
                If scaleX = 2 Then streamQualityServer.Visible = False
                optionsPanel.Controls.Add(streamQualityServer)
                streamQualityServer.BringToFront()

                label_quality = New Label
                ' The DTV label sits at 125 on the server-quality row, lining up with the Font
                ' label one row above it.
                label_quality.Location = New Point(getScaledWidth(125), 136 * scaleY)
                label_quality.Size = New Size(getScaledWidth(32), 16 * scaleY)
                label_quality.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                label_quality.Text = "DTV"
                If scaleX = 2 Then label_quality.Visible = False
                optionsPanel.Controls.Add(label_quality)

                Dim streamQualityDTV As New ComboBox
                streamQualityDTV.Name = "StreamQualityDTV"
                streamQualityDTV.Location = New Point(getScaledWidth(153), 133 * scaleY)
                streamQualityDTV.Size = New Size(getScaledWidth(62), 16 * scaleY)
                streamQualityDTV.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                streamQualityDTV.Items.Add("Std")
                streamQualityDTV.Items.Add("Low")
                streamQualityDTV.Items.Add("High")
                ' This uses the same lower-cased mapping as server quality, read from
                ' defaultStreamDTV. An unknown value leaves nothing selected.
                Select Case _options.defaultStreamDTV.ToLower
                    Case "wifi"
                        streamQualityDTV.SelectedIndex = 0

                    Case "3g"
                        streamQualityDTV.SelectedIndex = 1

                    Case "hd"
                        streamQualityDTV.SelectedIndex = 2

                End Select
                If scaleX = 2 Then streamQualityDTV.Visible = False
                optionsPanel.Controls.Add(streamQualityDTV)
                streamQualityDTV.BringToFront()

            End If

            ' The Font label and combo are built for every application. They share the row at
            ' 110/107 with Stream quality, which only myPlayer gets.
            Dim label As New Label
            label.Location = New Point(getScaledWidth(125), 110 * scaleY)
            label.Size = New Size(getScaledWidth(32), 16 * scaleY)
            label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label.Text = "Font"
            If scaleX = 2 Then label.Visible = False
            optionsPanel.Controls.Add(label)

            Dim fontSizeCombo As New ComboBox
            fontSizeCombo.Name = "FontSize"
            fontSizeCombo.Location = New Point(getScaledWidth(153), 107 * scaleY)
            fontSizeCombo.Size = New Size(getScaledWidth(62), 16 * scaleY)
            fontSizeCombo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            fontSizeCombo.Items.Add("Smallest")
            fontSizeCombo.Items.Add("Small")
            fontSizeCombo.Items.Add("Normal")
            ' "Large" is offered only when either screen dimension equals 800.
            If screenWidth = 800 Or screenHeight = 800 Then
                fontSizeCombo.Items.Add("Large")
            End If
            ' The saved size name is matched against the items ignoring case. If "Large" was saved
            ' but neither dimension is 800, nothing matches and SelectedIndex stays -1.
            For i As Int32 = 0 To fontSizeCombo.Items.Count - 1 Step 1
                If fontSizeCombo.Items(i).ToString.ToLower = _options.fontSize.ToLower Then
                    fontSizeCombo.SelectedIndex = i
                    Exit For
                End If
            Next
            If scaleX = 2 Then fontSizeCombo.Visible = False
            optionsPanel.Controls.Add(fontSizeCombo)
            fontSizeCombo.BringToFront()


            If _applicationName = "myPlayer" Then

                label = New Label
                label.Location = New Point(getScaledWidth(4), 162 * scaleY)
                label.Size = New Size(getScaledWidth(132), 16 * scaleY)
                label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                label.Text = "Image thumbnail quality"
                If scaleX = 2 Then label.Visible = False
                optionsPanel.Controls.Add(label)

                Dim ImageQuality As New ComboBox
                ImageQuality.Name = "ImageQuality"
                ImageQuality.Location = New Point(getScaledWidth(128), 159 * scaleY)
                ImageQuality.Size = New Size(getScaledWidth(87), 16 * scaleY)
                ImageQuality.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                ImageQuality.Items.Add("Low (default)")
                ImageQuality.Items.Add("Medium")
                ImageQuality.Items.Add("High")
                ' Thumbnail values are compared exactly, without ToLower. "178_100" and "512_288"
                ' both select High, so reopening the panel shows the two the same way.
                Select Case _options.thumbQuality
                    Case "86_48"
                        ImageQuality.SelectedIndex = 0

                    Case "120_68"
                        ImageQuality.SelectedIndex = 1

                    Case "178_100"
                        ImageQuality.SelectedIndex = 2

                    Case "512_288"
                        ImageQuality.SelectedIndex = 2

                End Select
                If scaleX = 2 Then ImageQuality.Visible = False
                optionsPanel.Controls.Add(ImageQuality)
                ImageQuality.BringToFront()

                label = New Label
                label.Location = New Point(getScaledWidth(4), 188 * scaleY)
                label.Size = New Size(getScaledWidth(124), 16 * scaleY)
                label.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                label.Text = "Category Size / Spacing"
                If scaleX = 2 Then label.Visible = False
                optionsPanel.Controls.Add(label)

                Dim CategorySpacing As New ComboBox
                CategorySpacing.Name = "LabelSpacing"
                CategorySpacing.Location = New Point(getScaledWidth(128), 185 * scaleY)
                CategorySpacing.Size = New Size(getScaledWidth(87), 16 * scaleY)
                CategorySpacing.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                CategorySpacing.Items.Add("Normal")
                CategorySpacing.Items.Add("Large")
                CategorySpacing.Items.Add("Largest")
                ' Spacing is matched by name, like the font size, so the saved value must equal
                ' Normal, Large or Largest, ignoring case, or nothing is selected.
                For i As Int32 = 0 To CategorySpacing.Items.Count - 1 Step 1
                    If CategorySpacing.Items(i).ToString.ToLower = _options.labelSpacing.ToLower Then
                        CategorySpacing.SelectedIndex = i
                        Exit For
                    End If
                Next
                If scaleX = 2 Then CategorySpacing.Visible = False
                optionsPanel.Controls.Add(CategorySpacing)
                CategorySpacing.BringToFront()

            End If


            'VGA mods
            If scaleX = 2 Then
                ' The dropdown arrow images come from a resource set named after this form plus
                ' ".Images", loaded from the assembly named by _assemblyName.
                Dim Images As New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

                ' This is a borderless box at x -10, with text and background both 211,211,211,
                ' the same as the panel's LightGray, so it does not show. Its reference is kept in
                ' _invisibleTextBox.
                cmdline = New TextBox
                cmdline.Name = "invisibletext_VGA"
                cmdline.BorderStyle = BorderStyle.None
                cmdline.HideSelection = True
                cmdline.BackColor = Color.FromArgb(211, 211, 211)
                cmdline.ForeColor = Color.FromArgb(211, 211, 211)
                cmdline.Location = New Point(-10, 0)
                cmdline.Text = ""
                optionsPanel.Controls.Add(cmdline)
                _invisibleTextBox = cmdline

                ' mySpot gets the player selectors and a missing-path notice. Every other
                ' application gets the four quality selectors.
                If _applicationName = "mySpot" Then

                    ' The ArrayList holds this selector's choices and travels with the text box in
                    ' its Tag.
                    Dim a As New ArrayList
                    a.Add("Load streams with default association")
                    If _applicationName = "myPlayer" Then
                        a.Add("Configure stream settings individually")
                    Else
                        a.Add("Load streams with specified application")
                    End If

                    cmdline = New TextBox
                    cmdline.Name = "playerpref_VGA"
                    cmdline.BorderStyle = BorderStyle.None
                    cmdline.HideSelection = True
                    cmdline.BackColor = Color.DimGray
                    cmdline.ForeColor = Color.Silver
                    ' The large selectors use fontSize plus 4, plus 4 more when the form name
                    ' lacks "PPC". With a fontSize of 8, that gives 12 on PPC forms and 16 on
                    ' others.
                    Dim iFontsize As Int32 = fontSize + 4
                    If Me.Name.IndexOf("PPC") = -1 Then iFontsize += 4
                    cmdline.Font = New Font("Tahoma", iFontsize, FontStyle.Bold)
                    ' The text comes straight from _options.playerPref, matched case-sensitively.
                    ' An unknown value leaves the box empty.
                    Select Case _options.playerPref
                        Case "default"
                            cmdline.Text = "Load streams with default association"

                        Case "specify"
                            cmdline.Text = "Load streams with specified application"

                        Case "custom"
                            cmdline.Text = "Load streams with specified application"

                    End Select
                    cmdline.TextAlign = HorizontalAlignment.Center
                    cmdline.Location = New Point(getScaledWidth(8), 10 * scaleY)
                    cmdline.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    ' Multiline lets the long option text wrap inside the box, which is 40 high
                    ' before scaling.
                    cmdline.Multiline = True
                    cmdline.Tag = a
                    ' Forms whose name contains "PPC" route GotFocus to optionClick. All other
                    ' forms route Click to it.
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdline.Click, AddressOf optionClick
                    Else
                        AddHandler cmdline.GotFocus, AddressOf optionClick
                    End If
                    optionsPanel.Controls.Add(cmdline)
                    cmdline.BringToFront()

                    ' The picture box draws the arrow just right of the text box and holds that
                    ' text box in its Tag, so a tap on the arrow reaches optionClick with the same
                    ' target.
                    Dim cb As New PictureBox
                    cb.Location = New Point(getScaledWidth(212), 10 * scaleY)
                    cb.Size = New Size(20 * scaleX, 40 * scaleY)

                    If scaleX = 2 Then
                        cb.Image = Images.GetObject("dropdown")
                    Else
                        cb.Image = Images.GetObject("dropdown_small")
                    End If
                    cb.Tag = cmdline
                    AddHandler cb.Click, AddressOf optionClick
                    optionsPanel.Controls.Add(cb)


                    a = New ArrayList
                    a.Add("\Program Files\CorePlayer\player.exe")
                    If _applicationName = "mySpot" Then
                        a.Add("\Program Files\GreenSoftware\GSPlayer2.exe")
                    End If
                    If _applicationName = "myPlayer" Then
                        a.Add("\Windows\StreamingPlayer.exe")
                        a.Add("\Windows\asplayer.exe [Samsung]")
                        a.Add("\Windows\wmplayer.exe [WM 6.5]")
                    End If
                    ' The stored path is rewritten to its labelled form, as for the standard
                    ' combo, so the text shown matches a list entry.
                    cx = _options.cmdline
                    If cx.ToLower = "\windows\asplayer.exe" Then cx = "\Windows\asplayer.exe [Samsung]"
                    If cx.ToLower = "\windows\wmplayer.exe" Then cx = "\Windows\wmplayer.exe [WM 6.5]"
                    If a.Contains(cx) = False Then
                        a.Add(cx)
                    End If
                    a.Add(" Other ...")

                    cmdline = New TextBox
                    cmdline.Name = "cmdlinecombo_VGA"
                    cmdline.BorderStyle = BorderStyle.None
                    cmdline.HideSelection = True
                    cmdline.BackColor = Color.DimGray
                    cmdline.ForeColor = Color.Silver
                    cmdline.Font = New Font("Tahoma", iFontsize, FontStyle.Bold)
                    ' The labelled path is passed through formatOptionTextBox, and its result
                    ' becomes the displayed text.
                    cmdline.Text = formatOptionTextBox(cx)
                    ' The box is disabled only for the "default" preference. "specify", "custom"
                    ' and unknown values leave it enabled.
                    If _options.playerPref = "default" Then cmdline.Enabled = False
                    cmdline.TextAlign = HorizontalAlignment.Left
                    cmdline.Location = New Point(getScaledWidth(8), 58 * scaleY)
                    cmdline.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdline.Multiline = True
                    cmdline.Tag = a
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdline.Click, AddressOf optionClick
                    Else
                        AddHandler cmdline.GotFocus, AddressOf optionClick
                    End If
                    optionsPanel.Controls.Add(cmdline)
                    cmdline.BringToFront()

                    'exe drop down
                    cb = New PictureBox
                    cb.Location = New Point(getScaledWidth(212), 58 * scaleY)
                    cb.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        cb.Image = Images.GetObject("dropdown")
                    Else
                        cb.Image = Images.GetObject("dropdown_small")
                    End If
                    cb.Tag = cmdline
                    AddHandler cb.Click, AddressOf optionClick
                    optionsPanel.Controls.Add(cb)

                    'error path description
                    cmdline = New TextBox
                    cmdline.Name = "label_badpath"
                    cmdline.BorderStyle = BorderStyle.None
                    cmdline.HideSelection = True
                    cmdline.BackColor = Color.LightGray
                    cmdline.ForeColor = Color.Black
                    cmdline.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                    ' The vbCrLf breaks put the path on its own line once Multiline is set below.
                    ' A doubled quote inside the literal produces one quote mark.
                    cmdline.Text = "Application not found with path:" & vbCrLf & cx & vbCrLf & vbCrLf & _
                    "Please select an alternative media player or select ""Other ..."" to search your device"
                    cmdline.Location = New Point(getScaledWidth(10), 112 * scaleY)
                    cmdline.Size = New Size(getScaledWidth(220), 80 * scaleY)
                    cmdline.Multiline = True
                    ' The notice is visible only when File.Exists returns False for the stored
                    ' path, and it is checked once, when the panel is built.
                    cmdline.Visible = IO.File.Exists(_options.cmdline) = False
                    optionsPanel.Controls.Add(cmdline)

                Else
                    ' The other applications get four selectors stacked 48 apart, at 50, 98, 146
                    ' and 194, each with an arrow picture box beside it.
                    Dim a As New ArrayList
                    a.Add("Stream (direct access): Low quality")
                    ' Low comes first and Standard second, the reverse of the Std/Low order in the
                    ' standard combo.
                    a.Add("Stream (direct access): Standard quality")

                    cmdline = New TextBox
                    cmdline.Name = "StreamQuality_VGA"
                    cmdline.BorderStyle = BorderStyle.None
                    cmdline.HideSelection = True
                    cmdline.BackColor = Color.DimGray
                    cmdline.ForeColor = Color.Silver
                    Dim iFontsize As Int32 = fontSize + 4
                    If Me.Name.IndexOf("PPC") = -1 Then iFontsize += 4
                    cmdline.Font = New Font("Tahoma", iFontsize, FontStyle.Bold)
                    ' This match is case-sensitive, unlike the standard combo. Only "3g" shows
                    ' Low, and every other value, including "wifi" or an empty one, shows
                    ' Standard.
                    Select Case _options.defaultStream
                        Case "3g"
                            cmdline.Text = "Stream (direct access): Low quality"

                        Case Else
                            cmdline.Text = "Stream (direct access): Standard quality"

                    End Select
                    cmdline.TextAlign = HorizontalAlignment.Center
                    cmdline.Location = New Point(getScaledWidth(8), 50 * scaleY)
                    cmdline.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdline.Multiline = True
                    cmdline.Tag = a
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdline.Click, AddressOf optionClick
                    Else
                        AddHandler cmdline.GotFocus, AddressOf optionClick
                    End If
                    optionsPanel.Controls.Add(cmdline)
                    cmdline.BringToFront()

                    Dim cb As New PictureBox
                    cb.Location = New Point(getScaledWidth(212), 50 * scaleY)
                    cb.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        cb.Image = Images.GetObject("dropdown")
                    Else
                        cb.Image = Images.GetObject("dropdown_small")
                    End If
                    cb.Tag = cmdline
                    AddHandler cb.Click, AddressOf optionClick
                    optionsPanel.Controls.Add(cb)


                    ' The padded strings are repeated exactly in the Select Case below, so an edit
                    ' to one entry must be made in both places.
                    a = New ArrayList
                    a.Add("  Stream (via server):  Low quality")
                    a.Add("Stream (via server): Standard quality")
                    a.Add("  Stream (via server):  High quality")

                    cmdline = New TextBox
                    cmdline.Name = "StreamQualityServer_VGA"
                    cmdline.BorderStyle = BorderStyle.None
                    cmdline.HideSelection = True
                    cmdline.BackColor = Color.DimGray
                    cmdline.ForeColor = Color.Silver
                    cmdline.Font = New Font("Tahoma", iFontsize, FontStyle.Bold)
                    ' "3g" shows Low and "hd" shows High. Anything else, including "wifi", falls
                    ' to Standard.
                    Select Case _options.defaultStreamServer
                        Case "3g"
                            cmdline.Text = "  Stream (via server):  Low quality"

                        Case "hd"
                            cmdline.Text = "  Stream (via server):  High quality"

                        Case Else
                            cmdline.Text = "Stream (via server): Standard quality"

                    End Select
                    cmdline.TextAlign = HorizontalAlignment.Center
                    cmdline.Location = New Point(getScaledWidth(8), 98 * scaleY)
                    cmdline.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdline.Multiline = True
                    cmdline.Tag = a
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdline.Click, AddressOf optionClick
                    Else
                        AddHandler cmdline.GotFocus, AddressOf optionClick
                    End If
                    optionsPanel.Controls.Add(cmdline)
                    cmdline.BringToFront()

                    cb = New PictureBox
                    cb.Location = New Point(getScaledWidth(212), 98 * scaleY)
                    cb.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        cb.Image = Images.GetObject("dropdown")
                    Else
                        cb.Image = Images.GetObject("dropdown_small")
                    End If
                    cb.Tag = cmdline
                    AddHandler cb.Click, AddressOf optionClick
                    optionsPanel.Controls.Add(cb)


                    a = New ArrayList
                    a.Add("      Live Digital TV:      Low quality")
                    a.Add("  Live Digital TV:   Standard quality")
                    a.Add("      Live Digital TV:      High quality")

                    cmdline = New TextBox
                    cmdline.Name = "StreamQualityDTV_VGA"
                    cmdline.BorderStyle = BorderStyle.None
                    cmdline.HideSelection = True
                    cmdline.BackColor = Color.DimGray
                    cmdline.ForeColor = Color.Silver
                    cmdline.Font = New Font("Tahoma", iFontsize, FontStyle.Bold)
                    ' This is the same case-sensitive mapping as the server row: "3g" is Low, "hd"
                    ' is High, and everything else is Standard.
                    Select Case _options.defaultStreamDTV
                        Case "3g"
                            cmdline.Text = "      Live Digital TV:      Low quality"

                        Case "hd"
                            cmdline.Text = "      Live Digital TV:      High quality"

                        Case Else
                            cmdline.Text = "  Live Digital TV:   Standard quality"

                    End Select
                    cmdline.TextAlign = HorizontalAlignment.Center
                    cmdline.Location = New Point(getScaledWidth(8), 146 * scaleY)
                    cmdline.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdline.Multiline = True
                    cmdline.Tag = a
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdline.Click, AddressOf optionClick
                    Else
                        AddHandler cmdline.GotFocus, AddressOf optionClick
                    End If
                    optionsPanel.Controls.Add(cmdline)
                    cmdline.BringToFront()

                    cb = New PictureBox
                    cb.Location = New Point(getScaledWidth(212), 146 * scaleY)
                    cb.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        cb.Image = Images.GetObject("dropdown")
                    Else
                        cb.Image = Images.GetObject("dropdown_small")
                    End If
                    cb.Tag = cmdline
                    AddHandler cb.Click, AddressOf optionClick
                    optionsPanel.Controls.Add(cb)

                    a = New ArrayList
                    a.Add(" Episode thumbnails:   Low quality (default)")
                    a.Add("Episode thumbnails: Standard quality")
                    a.Add(" Episode thumbnails:  High quality")

                    cmdline = New TextBox
                    cmdline.Name = "ImageQuality_VGA"
                    cmdline.BorderStyle = BorderStyle.None
                    cmdline.HideSelection = True
                    cmdline.BackColor = Color.DimGray
                    cmdline.ForeColor = Color.Silver
                    cmdline.Font = New Font("Tahoma", iFontsize, FontStyle.Bold)
                    ' Only the four listed thumbQuality values set any text. Any other value
                    ' leaves the box empty.
                    Select Case _options.thumbQuality
                        Case "86_48"
                            cmdline.Text = " Episode thumbnails:   Low quality (default)"

                        Case "120_68"
                            cmdline.Text = "Episode thumbnails: Standard quality"

                        Case "178_100"
                            cmdline.Text = " Episode thumbnails:  High quality"

                        Case "512_288"
                            cmdline.Text = " Episode thumbnails:  High quality"

                    End Select
                    cmdline.TextAlign = HorizontalAlignment.Center
                    cmdline.Location = New Point(getScaledWidth(8), 194 * scaleY)
                    cmdline.Size = New Size(getScaledWidth(206), 40 * scaleY)
                    cmdline.Multiline = True
                    cmdline.Tag = a
                    If Me.Name.IndexOf("PPC") = -1 Then
                        AddHandler cmdline.Click, AddressOf optionClick
                    Else
                        AddHandler cmdline.GotFocus, AddressOf optionClick
                    End If
                    optionsPanel.Controls.Add(cmdline)
                    cmdline.BringToFront()

                    cb = New PictureBox
                    cb.Location = New Point(getScaledWidth(212), 194 * scaleY)
                    cb.Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then
                        cb.Image = Images.GetObject("dropdown")
                    Else
                        cb.Image = Images.GetObject("dropdown_small")
                    End If
                    cb.Tag = cmdline
                    AddHandler cb.Click, AddressOf optionClick
                    optionsPanel.Controls.Add(cb)
                End If
            End If

            'start menu program icon update
            Try
                ' This opens the application's start menu shortcut key under LocalMachine for
                ' writing. If the key is absent, OpenSubKey returns Nothing and no button is
                ' added, and registry exceptions are swallowed so the rest of the panel still
                ' appears.
                Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("\Security\Shell\StartInfo\Start\" & _applicationName & ".lnk", True)
                If Not key Is Nothing Then
                    ' The icon button is offered only when the key holds at least one value.
                    If key.ValueCount > 0 Then
                        Dim newScrollButton As New Button()
                        ' A missing Icon value comes back as Nothing, which VB compares equal to
                        ' "". Either way the default is written: with _applicationName "myPlayer",
                        ' the value becomes programPath & "myPlayer_icon.png".
                        Dim sKey As String = key.GetValue("Icon")
                        If sKey = "" Then
                            key.SetValue("Icon", programPath & _applicationName & "_icon.png", RegistryValueKind.String)
                            ' The button's Tag carries the icon path in effect, either the one
                            ' just written or the existing value.
                            newScrollButton.Tag = programPath & _applicationName & "_icon.png"
                        Else
                            newScrollButton.Tag = sKey
                        End If

                        Dim iFontoffset As Int32 = 0
                        ' On scaleX 2 the button shifts 10 further right before scaling, giving
                        ' 24, the same as the configuration button's x on those screens.
                        If scaleX = 2 Then iFontoffset = 10
                        ' A top of 266 places the button below the lowest selector row, which
                        ' starts at 194 and is 40 high.
                        newScrollButton.Location = New Point(getScaledWidth(14 + iFontoffset), 266 * scaleY)
                        newScrollButton.Size = New Size(getScaledWidth(190), 28 * scaleY)
                        newScrollButton.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                        newScrollButton.Text = "Update " & _applicationName & " Program Icon"
                        AddHandler newScrollButton.Click, AddressOf showIconUpdate
                        optionsPanel.Controls.Add(newScrollButton)
                    End If
                    key.Close()
                End If
            Catch ex As Exception
            End Try


            ' The panel joins the form only after all its children exist. It is brought to front,
            ' kept in _optionsPanel, and then showMenu is called.
            Me.Controls.Add(optionsPanel)
            optionsPanel.BringToFront()
            _optionsPanel = optionsPanel
            showMenu()
        Catch ex As Exception
            ' The full exception text, including the stack trace, is what gets passed to
            ' showError.
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try
    End Sub

#End Region

End Class
