Option Explicit On
Option Strict On

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "Stream Config"

    ''' <summary>
    ''' Builds the whole panel only while _streamPanel is Nothing and keeps it in that field, so
    ''' later calls do nothing and never add a second copy of the controls. Every control takes its
    ''' starting value from _options at build time only. A change made to _options after the first
    ''' call is not shown here unless _streamPanel is set back to Nothing first.
    ''' </summary>
    Private Sub showStreamConfigPanel(ByVal sender As Object, ByVal e As System.EventArgs)

        If _streamPanel Is Nothing Then
            ' Sets the terminate flag on a running aThread before the panel is built. The flag is
            ' set and nothing waits for the thread, so the thread may still be running when the
            ' panel appears.
            If aThread IsNot Nothing Then
                aThread.terminate = True
            End If

            ' Dock Fill makes the panel cover the form's client area, and the LightGray background
            ' is the colour the hidden text box below is painted to match.
            _streamPanel = New Panel
            _streamPanel.Dock = DockStyle.Fill
            _streamPanel.BackColor = Color.LightGray

            ' cmdlines, cmdlineArgs and streamSettings are parallel lists in the same order as
            ' combo_type's items, so index i in each list belongs to item i. A new media type has
            ' to go into all three lists and into both item lists at the same position.
            Dim cmdlines As New ArrayList()
            cmdlines.Add(_options.bbc_cmdline)
            cmdlines.Add(_options.youtube_cmdline)
            cmdlines.Add(_options.rtmp_cmdline)
            cmdlines.Add(_options.flash_cmdline)
            cmdlines.Add(_options.tv_cmdline)
            cmdlines.Add(_options.radio_cmdline)
            cmdlines.Add(_options.download_cmdline)

            Dim cmdlineArgs As New ArrayList()
            cmdlineArgs.Add(_options.bbc_cmdlineArgs)
            cmdlineArgs.Add(_options.youtube_cmdlineArgs)
            cmdlineArgs.Add(_options.rtmp_cmdlineArgs)
            cmdlineArgs.Add(_options.flash_cmdlineArgs)
            cmdlineArgs.Add(_options.tv_cmdlineArgs)
            cmdlineArgs.Add(_options.radio_cmdlineArgs)
            cmdlineArgs.Add(_options.download_cmdlineArgs)

            Dim streamSettings As New ArrayList()
            streamSettings.Add(_options.bbc_streamSetting)
            streamSettings.Add(_options.youtube_streamSetting)
            streamSettings.Add(_options.rtmp_streamSetting)
            streamSettings.Add(_options.flash_streamSetting)
            streamSettings.Add(_options.tv_streamSetting)
            streamSettings.Add(_options.radio_streamSetting)
            streamSettings.Add(_options.download_streamSetting)

            ' Packs the three lists as [0] player paths, [1] arguments, [2] access settings. This
            ' goes into combo_type.Tag, so a handler holding combo_type can reach the values for
            ' any media type.
            Dim streamOpts As New ArrayList()
            streamOpts.Add(cmdlines)
            streamOpts.Add(cmdlineArgs)
            streamOpts.Add(streamSettings)

            Dim lbl As New Label()
            ' X positions go through getScaledWidth and Y positions are multiplied by scaleY, so
            ' every coordinate in this method is a base-layout value; for example y 26 becomes 52
            ' when scaleY is 2.
            lbl.Location = New Point(getScaledWidth(4), 8 * scaleY)
            lbl.Size = New Size(getScaledWidth(200), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Player Configuration (by media type)"
            _streamPanel.Controls.Add(lbl)

            ' combo_type is the media-type selector. The combo, text box and access controls below
            ' hold it in their Tag, so each edit can be tied to the selected type.
            Dim combo_type As New ComboBox()
            combo_type.Name = "combo_type"
            combo_type.Tag = streamOpts
            combo_type.Location = New Point(getScaledWidth(4), 26 * scaleY)
            combo_type.Size = New Size(getScaledWidth(211), 16 * scaleY)
            combo_type.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            combo_type.Items.Add("BBC iPlayer CatchUp")
            combo_type.Items.Add("YouTube / Digital TV")
            combo_type.Items.Add("RTMP (4od, MSN, etc)")
            combo_type.Items.Add("Flash (SBS)")
            combo_type.Items.Add("Live TV")
            combo_type.Items.Add("Live Radio")
            combo_type.Items.Add("Downloads")
            ' Index 0 is selected before any handler is attached, so building the panel does not
            ' fire selectedIndexChanged. Every starting value read below through
            ' combo_type.SelectedIndex is therefore the first media type's entry.
            combo_type.SelectedIndex = 0
            AddHandler combo_type.SelectedIndexChanged, AddressOf selectedIndexChanged
            ' When scaleX is 2 the standard controls are still created and added but hidden. They
            ' stay in the panel under their names while the text-box versions built later take
            ' their place on screen.
            If scaleX = 2 Then
                combo_type.Visible = False
            End If
            _streamPanel.Controls.Add(combo_type)

            Dim combo_cmdline As New ComboBox()
            combo_cmdline.Name = "combo_cmdline"
            ' The Tag holds combo_type, not the lists, so a handler can find out which media type
            ' a path edit belongs to.
            combo_cmdline.Tag = combo_type
            combo_cmdline.Location = New Point(getScaledWidth(4), 52 * scaleY)
            combo_cmdline.Size = New Size(getScaledWidth(211), 16 * scaleY)
            combo_cmdline.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' Text is seeded with the stored path even when that path is not one of the listed
            ' items.
            combo_cmdline.Text = cmdlines(combo_type.SelectedIndex).ToString()
            combo_cmdline.Items.Add("\Program Files\CorePlayer\player.exe")
            combo_cmdline.Items.Add("\Windows\StreamingPlayer.exe")
            combo_cmdline.Items.Add("\Program Files\Adobe\Flashlite\appzone.exe")
            combo_cmdline.Items.Add("\Windows\asplayer.exe [Samsung]")
            combo_cmdline.Items.Add("\Windows\wmplayer.exe [WM 6.5]")
            ' Stored paths have no bracketed suffix but the list items do, so the two known paths
            ' are matched case-insensitively and turned into their display form, e.g.
            ' "\WINDOWS\wmplayer.exe" becomes "\Windows\wmplayer.exe [WM 6.5]". cmdl keeps this
            ' display form for the large-screen block and is cut back to a bare path before the
            ' file check.
            Dim cmdl As String = cmdlines(combo_type.SelectedIndex).ToString()
            If cmdl.ToLower() = "\windows\asplayer.exe" Then cmdl = "\Windows\asplayer.exe [Samsung]"
            If cmdl.ToLower() = "\windows\wmplayer.exe" Then cmdl = "\Windows\wmplayer.exe [WM 6.5]"
            ' "Other ..." is added last. Items.Contains compares exactly, so any stored path that
            ' does not equal an item character for character, apart from the two normalised above,
            ' selects "Other ...".
            combo_cmdline.Items.Add("Other ...")
            If combo_cmdline.Items.Contains(cmdl) Then
                combo_cmdline.SelectedItem = cmdl
            Else
                combo_cmdline.SelectedItem = "Other ..."
            End If
            ' The handler is attached after the selection is set, so the starting selection does
            ' not reach selectedIndexChanged.
            AddHandler combo_cmdline.SelectedIndexChanged, AddressOf selectedIndexChanged
            If scaleX = 2 Then
                combo_cmdline.Visible = False
            End If
            _streamPanel.Controls.Add(combo_cmdline)

            Dim label_args As New Label()
            label_args.Name = "label_args"
            label_args.Location = New Point(getScaledWidth(4), 76 * scaleY)
            label_args.Size = New Size(getScaledWidth(211), 16 * scaleY)
            label_args.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            label_args.Text = "Arguments (%link% represents stream):"
            If scaleX = 2 Then
                label_args.Visible = False
            End If
            _streamPanel.Controls.Add(label_args)

            Dim text_cmdlineargs As New TextBox()
            text_cmdlineargs.Name = "text_cmdlineargs"
            ' As with combo_cmdline, the Tag points at combo_type so the typed arguments can be
            ' tied to the selected media type.
            text_cmdlineargs.Tag = combo_type
            text_cmdlineargs.Location = New Point(getScaledWidth(4), 92 * scaleY)
            text_cmdlineargs.Size = New Size(getScaledWidth(210), 16 * scaleY)
            text_cmdlineargs.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            text_cmdlineargs.Text = cmdlineArgs(combo_type.SelectedIndex).ToString()
            ' TextChanged fires on every keystroke, so textEntered runs once per character typed.
            ' It is attached after Text is filled, so the starting value does not trigger it.
            AddHandler text_cmdlineargs.TextChanged, AddressOf textEntered
            If scaleX = 2 Then
                text_cmdlineargs.Visible = False
            End If
            _streamPanel.Controls.Add(text_cmdlineargs)

            Dim combo_access As New ComboBox()
            combo_access.Name = "combo_access"
            combo_access.Tag = combo_type
            combo_access.Location = New Point(getScaledWidth(4), 116 * scaleY)
            combo_access.Size = New Size(getScaledWidth(211), 16 * scaleY)
            combo_access.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            combo_access.Items.Add("Stream access is auto assigned")
            combo_access.Items.Add("Stream via the myPlayer media server *")
            ' The stored access setting is compared with "myplayer" only. Any other value,
            ' including "private", gives index 0.
            Dim cbo_access As String = streamSettings(combo_type.SelectedIndex).ToString()
            If cbo_access = "myplayer" Then combo_access.SelectedIndex = 1
            If cbo_access <> "myplayer" Then combo_access.SelectedIndex = 0
            AddHandler combo_access.SelectedIndexChanged, AddressOf selectedIndexChanged
            If scaleX = 2 Then
                combo_access.Visible = False
            End If
            _streamPanel.Controls.Add(combo_access)

            ' combo_swf takes the same spot as combo_access (y 116) and starts hidden in both
            ' layouts, so only the access choice shows in that slot at first.
            Dim combo_swf As New ComboBox()
            combo_swf.Name = "combo_swf"
            combo_swf.Tag = combo_type
            combo_swf.Location = New Point(getScaledWidth(4), 116 * scaleY)
            combo_swf.Size = New Size(getScaledWidth(211), 16 * scaleY)
            combo_swf.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            combo_swf.Items.Add("Orientation: Portrait")
            combo_swf.Items.Add("Orientation: Landscape")
            combo_swf.Items.Add("Orientation: Landscape (wide)")
            ' Maps the flash_swf size string to an orientation: "320_240" gives index 1, "400_240"
            ' gives index 2, and any other value gives index 0, portrait.
            Dim cbo_swf As String = _options.flash_swf
            If cbo_swf = "320_240" Then combo_swf.SelectedIndex = 1
            If cbo_swf = "400_240" Then combo_swf.SelectedIndex = 2
            If Not cbo_swf = "320_240" AndAlso Not cbo_swf = "400_240" Then combo_swf.SelectedIndex = 0
            AddHandler combo_swf.SelectedIndexChanged, AddressOf selectedIndexChanged
            combo_swf.Visible = False
            _streamPanel.Controls.Add(combo_swf)

            ' Large-screen layout: each standard combo is replaced by a borderless, bold, dim-gray
            ' multiline TextBox with picture boxes beside it. Each text box holds its list of
            ' choices in Tag, and each picture box holds its text box in Tag and passes clicks to
            ' optionClick.
            If scaleX = 2 Then

                ' Images come from the resource set named after the form plus ".Images", in the
                ' assembly named by _assemblyName.
                Dim resources As New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

                ' Its back and fore colours are 211,211,211, the same as LightGray, the panel
                ' background, so it does not show against the panel. It is kept in
                ' _invisibleTextBox for use outside this method.
                Dim invisibletext_VGA As New TextBox()
                invisibletext_VGA.Name = "invisibletext_VGA"
                invisibletext_VGA.BorderStyle = BorderStyle.None
                invisibletext_VGA.HideSelection = True
                invisibletext_VGA.BackColor = Color.FromArgb(211, 211, 211)
                invisibletext_VGA.ForeColor = Color.FromArgb(211, 211, 211)
                invisibletext_VGA.Location = New Point(-10, 0)
                invisibletext_VGA.Text = ""
                _streamPanel.Controls.Add(invisibletext_VGA)
                _invisibleTextBox = invisibletext_VGA

                ' cmdsArr repeats combo_type's items in the same order, so an index in this list
                ' matches an index in the hidden combo.
                Dim cmdsArr As New ArrayList()
                cmdsArr.Add("BBC iPlayer CatchUp")
                cmdsArr.Add("YouTube / Digital TV")
                cmdsArr.Add("RTMP (4od, MSN, etc)")
                cmdsArr.Add("Flash (SBS)")
                cmdsArr.Add("Live TV")
                cmdsArr.Add("Live Radio")
                cmdsArr.Add("Downloads")

                Dim combo_type_VGA As New TextBox()
                combo_type_VGA.Name = "combo_type_VGA"
                combo_type_VGA.BorderStyle = BorderStyle.None
                combo_type_VGA.HideSelection = True
                combo_type_VGA.BackColor = Color.DimGray
                combo_type_VGA.ForeColor = Color.Silver
                ' Starts on the first name, which matches combo_type's SelectedIndex of 0.
                combo_type_VGA.Text = "BBC iPlayer CatchUp"
                ' fsize is fontSize plus 4, plus another 4 when the form's Name lacks "PPC"; e.g.
                ' fontSize 8 gives 12 on a form whose name has "PPC" and 16 otherwise.
                Dim fsize As Integer = fontSize + 4
                If Me.Name.IndexOf("PPC") = -1 Then fsize += 4
                combo_type_VGA.Font = New Font("Tahoma", fsize, FontStyle.Bold)
                combo_type_VGA.TextAlign = HorizontalAlignment.Center
                combo_type_VGA.Location = New Point(getScaledWidth(4), 36 * scaleY)
                combo_type_VGA.Size = New Size(getScaledWidth(206), 20 * scaleY)
                combo_type_VGA.Multiline = True
                combo_type_VGA.Tag = cmdsArr
                ' Forms without "PPC" in their name hook Click. Forms with it hook GotFocus
                ' instead, so optionClick also runs when focus reaches the box without a tap.
                If Me.Name.IndexOf("PPC") = -1 Then
                    AddHandler combo_type_VGA.Click, AddressOf optionClick
                Else
                    AddHandler combo_type_VGA.GotFocus, AddressOf optionClick
                End If
                _streamPanel.Controls.Add(combo_type_VGA)
                ' BringToFront keeps the text box above the hidden combo and the picture boxes
                ' that overlap its area.
                combo_type_VGA.BringToFront()

                ' Two gray strips, one above (y 26 to 36) and one below (y 56 to 66), plus the
                ' arrow image on the right, frame the 20-high text box so it looks like one taller
                ' button. Each of the three picture boxes holds the text box in Tag and sends its
                ' clicks to optionClick.
                Dim combo_type_VGA_pbox As New PictureBox()
                combo_type_VGA_pbox.Location = New Point(getScaledWidth(4), 26 * scaleY)
                combo_type_VGA_pbox.Size = New Size(getScaledWidth(206), 10 * scaleY)
                combo_type_VGA_pbox.BackColor = Color.DimGray
                combo_type_VGA_pbox.Tag = combo_type_VGA
                AddHandler combo_type_VGA_pbox.Click, AddressOf optionClick
                _streamPanel.Controls.Add(combo_type_VGA_pbox)
                ' The variable is reused, but the earlier picture box is already in the panel's
                ' Controls, so it stays on screen.
                combo_type_VGA_pbox = New PictureBox()
                combo_type_VGA_pbox.Location = New Point(getScaledWidth(208), 26 * scaleY)
                ' Arrow boxes are sized by 20 * scaleX rather than getScaledWidth, so their width
                ' does not follow the same scaling as the text boxes beside them.
                combo_type_VGA_pbox.Size = New Size(20 * scaleX, 40 * scaleY)
                If scaleX = 2 Then
                    combo_type_VGA_pbox.Image = CType(resources.GetObject("dropdown"), System.Drawing.Image)
                Else
                    combo_type_VGA_pbox.Image = CType(resources.GetObject("dropdown_small"), System.Drawing.Image)
                End If
                combo_type_VGA_pbox.Tag = combo_type_VGA
                AddHandler combo_type_VGA_pbox.Click, AddressOf optionClick
                _streamPanel.Controls.Add(combo_type_VGA_pbox)

                combo_type_VGA_pbox = New PictureBox()
                combo_type_VGA_pbox.Location = New Point(getScaledWidth(4), 56 * scaleY)
                combo_type_VGA_pbox.Size = New Size(getScaledWidth(206), 10 * scaleY)
                combo_type_VGA_pbox.BackColor = Color.DimGray
                combo_type_VGA_pbox.Tag = combo_type_VGA
                AddHandler combo_type_VGA_pbox.Click, AddressOf optionClick
                _streamPanel.Controls.Add(combo_type_VGA_pbox)

                ' Same paths in the same order as combo_cmdline's items. The last entry has a
                ' leading space, and the fallback text below uses that same spelling.
                Dim cmdsALine As New ArrayList()
                cmdsALine.Add("\Program Files\CorePlayer\player.exe")
                cmdsALine.Add("\Windows\StreamingPlayer.exe")
                cmdsALine.Add("\Program Files\Adobe\Flashlite\appzone.exe")
                cmdsALine.Add("\Windows\asplayer.exe [Samsung]")
                cmdsALine.Add("\Windows\wmplayer.exe [WM 6.5]")
                cmdsALine.Add(" Other ...")

                Dim combo_cmdline_VGA As New TextBox()
                combo_cmdline_VGA.Name = "combo_cmdline_VGA"
                combo_cmdline_VGA.BorderStyle = BorderStyle.None
                combo_cmdline_VGA.HideSelection = True
                combo_cmdline_VGA.BackColor = Color.DimGray
                combo_cmdline_VGA.ForeColor = Color.Silver
                combo_cmdline_VGA.Font = New Font("Tahoma", fsize, FontStyle.Bold)
                ' cmdl is still in display form here, so a matched player is shown with its
                ' bracketed suffix through formatOptionTextBox. Any other stored path shows "
                ' Other ...".
                If cmdsALine.Contains(cmdl) Then
                    combo_cmdline_VGA.Text = formatOptionTextBox(cmdl)
                Else
                    combo_cmdline_VGA.Text = " Other ..."
                End If
                combo_cmdline_VGA.TextAlign = HorizontalAlignment.Left
                combo_cmdline_VGA.Location = New Point(getScaledWidth(4), 74 * scaleY)
                ' Two lines of height with Multiline on leave room for long paths.
                combo_cmdline_VGA.Size = New Size(getScaledWidth(206), 40 * scaleY)
                combo_cmdline_VGA.Multiline = True
                combo_cmdline_VGA.Tag = cmdsALine
                If Me.Name.IndexOf("PPC") = -1 Then
                    AddHandler combo_cmdline_VGA.Click, AddressOf optionClick
                Else
                    AddHandler combo_cmdline_VGA.GotFocus, AddressOf optionClick
                End If
                _streamPanel.Controls.Add(combo_cmdline_VGA)
                combo_cmdline_VGA.BringToFront()

                Dim combo_cmdline_VGA_pbox As New PictureBox()
                combo_cmdline_VGA_pbox.Location = New Point(getScaledWidth(208), 74 * scaleY)
                combo_cmdline_VGA_pbox.Size = New Size(20 * scaleX, 40 * scaleY)
                If scaleX = 2 Then
                    combo_cmdline_VGA_pbox.Image = CType(resources.GetObject("dropdown"), System.Drawing.Image)
                Else
                    combo_cmdline_VGA_pbox.Image = CType(resources.GetObject("dropdown_small"), System.Drawing.Image)
                End If
                combo_cmdline_VGA_pbox.Tag = combo_cmdline_VGA
                AddHandler combo_cmdline_VGA_pbox.Click, AddressOf optionClick
                _streamPanel.Controls.Add(combo_cmdline_VGA_pbox)

                ' A borderless TextBox coloured like the panel serves as the missing-player
                ' warning. It is shown only in the large-screen layout.
                Dim label_badpath As New TextBox()
                label_badpath.Name = "label_badpath"
                label_badpath.BorderStyle = BorderStyle.None
                label_badpath.HideSelection = True
                label_badpath.BackColor = Color.LightGray
                label_badpath.ForeColor = Color.Black
                label_badpath.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                ' Cuts the display suffix so cmdl is a real path again, e.g.
                ' "\Windows\wmplayer.exe [WM 6.5]" becomes "\Windows\wmplayer.exe". A path with no
                ' " [" is left as is.
                If cmdl.IndexOf(" [") > -1 Then cmdl = cmdl.Substring(0, cmdl.IndexOf(" ["))
                label_badpath.Text = "Application not found with path:" & ControlChars.NewLine & cmdl & ControlChars.NewLine & "Please select an alternative media player or select ""Other ..."" to search your device"
                label_badpath.Location = New Point(getScaledWidth(10), 292 * scaleY)
                label_badpath.Size = New Size(getScaledWidth(220), 80 * scaleY)
                label_badpath.Multiline = True
                ' The warning is visible only when IO.File.Exists is False for that path. An
                ' unlisted stored path is checked as well, so a missing file chosen through "
                ' Other ..." still shows the warning.
                If IO.File.Exists(cmdl) Then
                    label_badpath.Visible = False
                Else
                    label_badpath.Visible = True
                End If
                _streamPanel.Controls.Add(label_badpath)

                Dim accArr As New ArrayList()
                accArr.Add("Stream access is auto assigned")

                Dim combo_access_VGA As New TextBox()
                combo_access_VGA.Name = "combo_access_VGA"
                combo_access_VGA.BorderStyle = BorderStyle.None
                combo_access_VGA.HideSelection = True
                combo_access_VGA.BackColor = Color.DimGray
                combo_access_VGA.ForeColor = Color.Silver
                combo_access_VGA.Font = New Font("Tahoma", fsize, FontStyle.Bold)
                ' Reads the same first-media-type access setting as cbo_access, and gives the
                ' server wording only for "myplayer".
                Dim cmba As String = streamSettings(combo_type.SelectedIndex).ToString()
                If cmba = "myplayer" Then combo_access_VGA.Text = "Stream via the myPlayer media server *"
                If cmba <> "myplayer" Then combo_access_VGA.Text = "Stream access is auto assigned"
                combo_access_VGA.TextAlign = HorizontalAlignment.Center
                ' combo_access_VGA and combo_swf_VGA share y 122. The orientation box and its
                ' arrow start hidden, and the arrow is named "pbox_swf_VGA" so it can be found by
                ' name in the panel's Controls.
                combo_access_VGA.Location = New Point(getScaledWidth(4), 122 * scaleY)
                combo_access_VGA.Size = New Size(getScaledWidth(206), 40 * scaleY)
                combo_access_VGA.Multiline = True
                combo_access_VGA.Tag = accArr
                If Me.Name.IndexOf("PPC") = -1 Then
                    AddHandler combo_access_VGA.Click, AddressOf optionClick
                Else
                    AddHandler combo_access_VGA.GotFocus, AddressOf optionClick
                End If
                _streamPanel.Controls.Add(combo_access_VGA)
                combo_access_VGA.BringToFront()

                Dim combo_access_VGA_pbox As New PictureBox()
                combo_access_VGA_pbox.Location = New Point(getScaledWidth(208), 122 * scaleY)
                combo_access_VGA_pbox.Size = New Size(20 * scaleX, 40 * scaleY)
                If scaleX = 2 Then
                    combo_access_VGA_pbox.Image = CType(resources.GetObject("dropdown"), System.Drawing.Image)
                Else
                    combo_access_VGA_pbox.Image = CType(resources.GetObject("dropdown_small"), System.Drawing.Image)
                End If
                combo_access_VGA_pbox.Tag = combo_access_VGA
                AddHandler combo_access_VGA_pbox.Click, AddressOf optionClick
                _streamPanel.Controls.Add(combo_access_VGA_pbox)

                ' Same order as combo_swf's items: portrait, landscape, wide. The first entry's
                ' extra spaces match the text set below for the portrait case exactly.
                Dim orientationArr As New ArrayList()
                orientationArr.Add(" Flash Orientation:  Portrait")
                orientationArr.Add("Flash Orientation: Landscape")
                orientationArr.Add("Flash Orientation: Landscape (wide)")

                Dim combo_swf_VGA As New TextBox()
                combo_swf_VGA.Name = "combo_swf_VGA"
                combo_swf_VGA.BorderStyle = BorderStyle.None
                combo_swf_VGA.HideSelection = True
                combo_swf_VGA.BackColor = Color.DimGray
                combo_swf_VGA.ForeColor = Color.Silver
                combo_swf_VGA.Font = New Font("Tahoma", fsize, FontStyle.Bold)
                ' Same mapping as cbo_swf: "320_240" gives landscape, "400_240" gives wide, and
                ' anything else gives portrait.
                Dim cbo_swfa As String = _options.flash_swf
                If cbo_swfa = "320_240" Then combo_swf_VGA.Text = "Flash Orientation: Landscape"
                If cbo_swfa = "400_240" Then combo_swf_VGA.Text = "Flash Orientation: Landscape (wide)"
                If Not cbo_swfa = "320_240" AndAlso Not cbo_swfa = "400_240" Then combo_swf_VGA.Text = " Flash Orientation:  Portrait"
                combo_swf_VGA.TextAlign = HorizontalAlignment.Center
                combo_swf_VGA.Location = New Point(getScaledWidth(4), 122 * scaleY)
                combo_swf_VGA.Size = New Size(getScaledWidth(206), 40 * scaleY)
                combo_swf_VGA.Multiline = True
                combo_swf_VGA.Tag = orientationArr
                If Me.Name.IndexOf("PPC") = -1 Then
                    AddHandler combo_swf_VGA.Click, AddressOf optionClick
                Else
                    AddHandler combo_swf_VGA.GotFocus, AddressOf optionClick
                End If
                combo_swf_VGA.Visible = False
                _streamPanel.Controls.Add(combo_swf_VGA)

                Dim combo_swf_VGA_pbox As New PictureBox()
                combo_swf_VGA_pbox.Name = "pbox_swf_VGA"
                combo_swf_VGA_pbox.Location = New Point(getScaledWidth(208), 122 * scaleY)
                combo_swf_VGA_pbox.Size = New Size(20 * scaleX, 40 * scaleY)
                If scaleX = 2 Then
                    combo_swf_VGA_pbox.Image = CType(resources.GetObject("dropdown"), System.Drawing.Image)
                Else
                    combo_swf_VGA_pbox.Image = CType(resources.GetObject("dropdown_small"), System.Drawing.Image)
                End If
                combo_swf_VGA_pbox.Tag = combo_swf_VGA
                AddHandler combo_swf_VGA_pbox.Click, AddressOf optionClick
                combo_swf_VGA_pbox.Visible = False
                _streamPanel.Controls.Add(combo_swf_VGA_pbox)

            End If
            ' Adds 28 in the large-screen layout to push the summary rows below the taller text
            ' boxes; e.g. the first row lands at (144 + 28) * scaleY = 344 when scaleY is 2.
            Dim y_offset As Integer = 0
            If scaleX = 2 Then y_offset += 28

            ' Summary rows, one per media type: a short tag on the left and a named label with the
            ' stored player path. " *" is appended for "myplayer", " **" for "private", and
            ' nothing for any other setting.
            lbl = New Label()
            lbl.Location = New Point(getScaledWidth(4), (144 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(38), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = "BBC:"
            _streamPanel.Controls.Add(lbl)
            lbl = New Label()
            lbl.Name = "label_bbc"
            lbl.Location = New Point(getScaledWidth(42), (144 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(500), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = _options.bbc_cmdline
            If _options.bbc_streamSetting = "myplayer" Then lbl.Text &= " *"
            If _options.bbc_streamSetting = "private" Then lbl.Text &= " **"
            _streamPanel.Controls.Add(lbl)
            ' Every later row is lifted by 15 after the first. In the base layout the rows then
            ' sit at 144, 159, 174, 189, 204, 219 and 234, one 15-pixel step apart with no gap.
            y_offset -= 15

            lbl = New Label()
            lbl.Location = New Point(getScaledWidth(4), (174 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(38), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = "uTube:"
            _streamPanel.Controls.Add(lbl)
            lbl = New Label()
            lbl.Name = "label_youtube"
            lbl.Location = New Point(getScaledWidth(42), (174 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(500), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = _options.youtube_cmdline
            If _options.youtube_streamSetting = "myplayer" Then lbl.Text &= " *"
            If _options.youtube_streamSetting = "private" Then lbl.Text &= " **"
            _streamPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Location = New Point(getScaledWidth(4), (189 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(38), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = "RTMP:"
            _streamPanel.Controls.Add(lbl)
            lbl = New Label()
            lbl.Name = "label_rtmp"
            lbl.Location = New Point(getScaledWidth(42), (189 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(500), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = _options.rtmp_cmdline
            If _options.rtmp_streamSetting = "myplayer" Then lbl.Text &= " *"
            If _options.rtmp_streamSetting = "private" Then lbl.Text &= " **"
            _streamPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Location = New Point(getScaledWidth(4), (219 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(38), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = "TV:"
            _streamPanel.Controls.Add(lbl)
            lbl = New Label()
            lbl.Name = "label_tv"
            lbl.Location = New Point(getScaledWidth(42), (219 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(500), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = _options.tv_cmdline
            If _options.tv_streamSetting = "myplayer" Then lbl.Text &= " *"
            If _options.tv_streamSetting = "private" Then lbl.Text &= " **"
            _streamPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Location = New Point(getScaledWidth(4), (234 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(38), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = "Radio:"
            _streamPanel.Controls.Add(lbl)
            lbl = New Label()
            lbl.Name = "label_radio"
            lbl.Location = New Point(getScaledWidth(42), (234 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(500), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = _options.radio_cmdline
            If _options.radio_streamSetting = "myplayer" Then lbl.Text &= " *"
            If _options.radio_streamSetting = "private" Then lbl.Text &= " **"
            _streamPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Location = New Point(getScaledWidth(4), (249 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(38), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = "Dload:"
            _streamPanel.Controls.Add(lbl)
            lbl = New Label()
            lbl.Name = "label_download"
            lbl.Location = New Point(getScaledWidth(42), (249 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(500), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = _options.download_cmdline
            If _options.download_streamSetting = "myplayer" Then lbl.Text &= " *"
            If _options.download_streamSetting = "private" Then lbl.Text &= " **"
            _streamPanel.Controls.Add(lbl)

            ' This row is added last, but its y of 204 - 15 = 189 places it between the RTMP row
            ' (174) and the TV row (204), matching the order of the media-type list.
            lbl = New Label()
            lbl.Location = New Point(getScaledWidth(4), (204 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(38), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = "Flash:"
            _streamPanel.Controls.Add(lbl)
            lbl = New Label()
            lbl.Name = "label_flash"
            lbl.Location = New Point(getScaledWidth(42), (204 + y_offset) * scaleY)
            lbl.Size = New Size(getScaledWidth(500), 15 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            lbl.Text = _options.flash_cmdline
            If _options.flash_streamSetting = "myplayer" Then lbl.Text &= " *"
            If _options.flash_streamSetting = "private" Then lbl.Text &= " **"
            _streamPanel.Controls.Add(lbl)

            ' The finished panel is added to the form once and brought to the front, so it covers
            ' whatever else the form shows.
            Me.Controls.Add(_streamPanel)
            _streamPanel.BringToFront()

        End If

    End Sub

#End Region

End Class
