' Builds the stream settings screen as one panel that fills the form and returns;
' showOptionsFromInfoPanel is a separate entry point that disposes the info panel and then calls
' showOptions. The panel holds three groups of controls tagged "-1", "0" and "2" that are laid out
' on the same rows, so they overlap on screen. The text boxes are tagged "vlc" instead. Fields
' start from _options, and the handlers wired here find their context through sender Tags and
' control names. After the panel is attached, selectedIndexChanged runs once with the
' stream_setting combo box, then showMenu is called.
Option Explicit On

Imports System
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Collections

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "menu functions"


    ''' <summary>
    ''' Disposing the panel frees its controls, and clearing the field lets later checks see that no
    ''' info panel is open. DoEvents then runs queued window messages, such as repaints of the area
    ''' the panel covered, before showOptions builds its own screen.
    ''' </summary>
    Private Sub showOptionsFromInfoPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not _infoPanel Is Nothing Then

            _infoPanel.Dispose()
            _infoPanel = Nothing
            Application.DoEvents()
        End If

        showOptions(sender, e)
    End Sub

    ''' <summary>
    ''' Builds the whole panel on the UI thread in one pass. Any exception ends the build early and
    ''' goes to showError, but the Finally block still clears _processingMenu.
    ''' </summary>
    Private Sub showStreamSettings(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            ' Only sets the worker's terminate flag and does not wait for it, so the thread may
            ' still be running while the panel is built.
            If Not aThread Is Nothing Then
                aThread.terminate = True
            End If

            ' Stays True for the whole build and is cleared in the Finally block, so it is reset
            ' even when construction throws.
            _processingMenu = True
            
            ' The scroll reset only happens when a header logo exists, and _scrollOffset is zeroed
            ' together with AutoScrollPosition so the two stay in step.
            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)

                _scrollOffset = 0
            End If

            ' Dock Fill sizes and places the panel over the whole client area of the form, so the
            ' Location set below has no visible effect.
            Dim settingsPanel As New Panel()
            settingsPanel.Name = "StreamSettings"
            settingsPanel.Dock = DockStyle.Fill
            settingsPanel.BackColor = Color.LightGray
            settingsPanel.Location = New Point(0, 0)

            Dim cboSetting As New ComboBox()
            cboSetting.Name = "stream_setting"
            cboSetting.Location = New Point(getScaledWidth(5), 6 * scaleY)
            cboSetting.Size = New Size(getScaledWidth(209), 18 * scaleY)
            cboSetting.Font = New Font("Tahoma", fontSize, FontStyle.Regular)

            cboSetting.Items.Add("Streaming via myPlayer media server")

            ' The index is set before the handler is attached, so selecting the first item does
            ' not fire selectedIndexChanged during construction.
            cboSetting.SelectedIndex = 0
            AddHandler cboSetting.SelectedIndexChanged, AddressOf selectedIndexChanged

            Dim _extraY As Integer = 0

            ' When scaleX is 2 the real combo box is hidden, and a text box plus a dropdown
            ' picture act as the selector. Every later row is then pushed down by _extraY.
            If scaleX = 2 Then
                cboSetting.Visible = False

                ' Looks up images in the resource set named after the form (Me.Name + ".Images")
                ' inside the assembly loaded by _assemblyName.
                Dim myResources As New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))

                ' Its back and fore colours both equal the panel's LightGray (211,211,211), and it
                ' sits at x -10, so it does not show. It is kept in _invisibleTextBox for use
                ' elsewhere in the form.
                Dim invisibleTextBox_VGA As New TextBox()
                invisibleTextBox_VGA.Name = "invisibletext_VGA"
                invisibleTextBox_VGA.BorderStyle = BorderStyle.None
                invisibleTextBox_VGA.HideSelection = True
                invisibleTextBox_VGA.BackColor = Color.FromArgb(211, 211, 211)
                invisibleTextBox_VGA.ForeColor = Color.FromArgb(211, 211, 211)
                invisibleTextBox_VGA.Location = New Point(-10, 0)

                invisibleTextBox_VGA.Text = ""
                settingsPanel.Controls.Add(invisibleTextBox_VGA)
                _invisibleTextBox = invisibleTextBox_VGA

                ' The option list travels as txt_VGA.Tag, so optionClick can read the choices from
                ' the control that raised the event.
                Dim arrOptions As ArrayList = New ArrayList()

                arrOptions.Add("Streaming via the myPlayer server")

                Dim txt_VGA As New TextBox()
                txt_VGA.Name = "stream_setting_VGA"
                txt_VGA.BorderStyle = BorderStyle.None
                txt_VGA.HideSelection = True
                txt_VGA.BackColor = Color.DimGray
                txt_VGA.ForeColor = Color.Silver

                ' The base font grows by 4, and by 4 more when the form name lacks "PPC". For
                ' example, fontSize 8 gives 12 on a PPC form and 16 otherwise.
                Dim _fontSize As Integer = fontSize + 4

                If Me.Name.IndexOf("PPC") = -1 Then
                    _fontSize += 4
                End If

                txt_VGA.Font = New Font("Tahoma", _fontSize, FontStyle.Bold)
                txt_VGA.Text = "Streaming via the myPlayer server"
                txt_VGA.TextAlign = HorizontalAlignment.Center
                txt_VGA.Location = New Point(getScaledWidth(8), 10 * scaleY)
                txt_VGA.Size = New Size(getScaledWidth(206), 40 * scaleY)
                txt_VGA.Multiline = True
                txt_VGA.Tag = arrOptions

                ' Non-PPC forms react to Click, while PPC forms react as soon as the text box gets
                ' focus.
                If Me.Name.IndexOf("PPC") = -1 Then
                    AddHandler txt_VGA.Click, AddressOf optionClick
                Else
                    AddHandler txt_VGA.GotFocus, AddressOf optionClick
                End If

                settingsPanel.Controls.Add(txt_VGA)
                txt_VGA.BringToFront()

                Dim ptr As New PictureBox
                ptr.Location = New Point(getScaledWidth(212), 10 * scaleY)
                ptr.Size = New Size(20 * scaleX, 40 * scaleY)
                If scaleX = 2 Then
                    ptr.Image = myResources.GetObject("dropdown")
                Else
                    ptr.Image = myResources.GetObject("dropdown_small")
                End If
                ' The picture's Tag points back to txt_VGA, so a click on the arrow reaches
                ' optionClick with a path to the same text box and its option list.
                ptr.Tag = txt_VGA
                AddHandler ptr.Click, AddressOf optionClick
                settingsPanel.Controls.Add(ptr)

                ' This is an unscaled offset added before multiplying by scaleY. With scaleY 2,
                ' the first notice row moves from 31*2 = 62 to (31+28)*2 = 118 pixels.
                _extraY += 28
            End If

            ' The combo box is added on both paths. On the scaleX 2 path it stays hidden but still
            ' supplies the selection index passed to selectedIndexChanged.
            settingsPanel.Controls.Add(cboSetting)

            ' Tag "-1" group: a notice about restrictions, split across hand-placed labels.
            ' Continuation lines are indented to x 11 instead of 4.
            Dim lbl As New Label()
            lbl.Tag = "-1"
            lbl.Location = New Point(getScaledWidth(4), (31 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(210), 48 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Content is accessed from your mobile device directly. You may experience some or all of the following restrictions."
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "-1"
            lbl.Location = New Point(getScaledWidth(4), (80 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(214), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "- BBC iPlayer content can only be streamed"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "-1"
            lbl.Location = New Point(getScaledWidth(11), (94 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(210), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "via an Internet provider based in the UK"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "-1"
            lbl.Location = New Point(getScaledWidth(4), (114 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(214), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "- Certain mobile carriers may block ports"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "-1"
            lbl.Location = New Point(getScaledWidth(11), (128 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(210), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "required for 3G / HSDPA streaming"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "-1"
            lbl.Location = New Point(getScaledWidth(4), (148 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(214), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "- The stream may need to be decoded via"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "-1"
            lbl.Location = New Point(getScaledWidth(11), (162 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(210), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "myPlayer server (RTMP: 4od, 5od, MSN)"
            settingsPanel.Controls.Add(lbl)



            ' Tag "0" group: account and credit details. It starts on row 31 like the "-1" group,
            ' so both groups occupy the same area.
            lbl = New Label()
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(4), (31 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(210), 32 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "On Demand content is streamed via the myPlayer server if credit is available."
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(4), (70 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(100), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Account type:"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(104), (70 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(100), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' Shows the account type by joining _applicationName and _applicationType with a
            ' space.
            lbl.Text = _applicationName + " " + _applicationType
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(4), (92 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(100), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Credit remaining:"
            settingsPanel.Controls.Add(lbl)

            ' Named labels let other code find them in the panel and replace the "[updating ...]"
            ' placeholder with real figures.
            lbl = New Label()
            lbl.Name = "credit_remaining"
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(104), (92 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(100), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "[updating ...]"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(4), (114 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(100), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Used this month:"
            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Name = "session_credit"
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(104), (114 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(72), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "[updating ...]"
            settingsPanel.Controls.Add(lbl)

            ' The Update button carries the stream_setting combo box in its Tag, so
            ' clickUpdateCredit can reach it through the sender.
            Dim but As Button = New Button()
            but.Tag = cboSetting
            but.Location = New Point(getScaledWidth(176), (109 + _extraY) * scaleY)
            but.Size = New Size(getScaledWidth(45), 23 * scaleY)
            but.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            but.Text = "Update"
            AddHandler but.Click, AddressOf clickUpdateCredit
            settingsPanel.Controls.Add(but)

            lbl = New Label()
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(6), (142 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(218), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "For additional information on streaming visit:"

            ' When scaleX is 1, the heading is shortened to "For additional information please
            ' visit:" and the next label moves 5 units left. That gives getScaledWidth(8) instead
            ' of getScaledWidth(13).
            Dim _extraDown As Integer = 0

            If scaleX = 1 Then
                lbl.Text = lbl.Text.Replace("on streaming", "please")
                _extraDown = -5
            End If

            settingsPanel.Controls.Add(lbl)

            lbl = New Label()
            lbl.Tag = "0"
            lbl.Location = New Point(getScaledWidth(13 + _extraDown), (159 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(218), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Bold)
            lbl.ForeColor = Color.DimGray
            lbl.Text = "www.mediaplayer.example/streaming"
            settingsPanel.Controls.Add(lbl)

            ' showAccountPanel is wired to this "0"-group button, which is named so it can be
            ' found by name.
            but = New Button()
            but.Name = "button_account"
            but.Tag = "0"
            but.Location = New Point(getScaledWidth(14), (180 + _extraY) * scaleY)
            but.Size = New Size(getScaledWidth(192), 24 * scaleY)
            but.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            but.Text = "Add myPlayer Streaming Credit"
            AddHandler but.Click, AddressOf showAccountPanel
            settingsPanel.Controls.Add(but)

            ' Tag "2" group: codec, mandatory-only flag and VLC telnet connection fields. It
            ' shares rows 31 to 184 with the other two groups.
            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(4), (31 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(42), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Codec:"
            settingsPanel.Controls.Add(lbl)

            Dim cbo As ComboBox = New ComboBox()
            cbo.Tag = "2"
            cbo.Location = New Point(getScaledWidth(46), (29 + _extraY) * scaleY)
            cbo.Size = New Size(getScaledWidth(52), 18 * scaleY)
            cbo.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            cbo.Items.Add("H264")
            cbo.Items.Add("MP4v")

            ' Only the exact string "MP4v" selects index 1. Any other value, including an empty
            ' one or a different casing, falls back to H264.
            If _options.streamingCodec = "MP4v" Then
                cbo.SelectedIndex = 1
            Else
                cbo.SelectedIndex = 0
            End If

            settingsPanel.Controls.Add(cbo)

            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(104), (31 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(88), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Only for TV Streams"
            settingsPanel.Controls.Add(lbl)

            ' Reflects _options.mandatoryOnly when the panel opens. The control is named
            ' check_mandatory so it can be found later.
            Dim chk As CheckBox = New CheckBox()
            chk.Tag = "2"
            chk.Name = "check_mandatory"
            chk.Location = New Point(getScaledWidth(198), (30 + _extraY) * scaleY)
            chk.Size = New Size(getScaledWidth(16), 16 * scaleY)
            chk.Checked = _options.mandatoryOnly
            settingsPanel.Controls.Add(chk)

            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(4), (50 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(210), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "IP address of server running VLC (telnet):"
            settingsPanel.Controls.Add(lbl)


            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(4), (70 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(100), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Public IP address:"
            settingsPanel.Controls.Add(lbl)

            ' The connection text boxes are named after the _options fields they show and tagged
            ' "vlc" rather than "2", so code that groups controls by Tag sees them apart from the
            ' "2" labels.
            Dim txt As TextBox = New TextBox()
            txt.Name = "serverIP"
            txt.Tag = "vlc"
            txt.Location = New Point(getScaledWidth(104), (67 + _extraY) * scaleY)
            txt.Size = New Size(getScaledWidth(110), 16 * scaleY)
            txt.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            txt.Text = _options.serverpublicIP
            settingsPanel.Controls.Add(txt)

            ' Raised to the top of the z-order because labels of the "0" group sit at the same
            ' coordinates. For example, the account type label at x 104 on row 70 overlaps this
            ' box at x 104 on row 67.
            txt.BringToFront()

            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(4), (92 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(100), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Private IP address:"
            settingsPanel.Controls.Add(lbl)

            txt = New TextBox()
            txt.Name = "privateIP"
            txt.Tag = "vlc"
            txt.Location = New Point(getScaledWidth(104), (89 + _extraY) * scaleY)
            txt.Size = New Size(getScaledWidth(110), 16 * scaleY)
            txt.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            txt.Text = _options.serverprivateIP
            settingsPanel.Controls.Add(txt)

            txt.BringToFront()

            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(4), (114 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(68), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Stream Port:"
            settingsPanel.Controls.Add(lbl)

            txt = New TextBox()
            txt.Name = "serverPort"
            txt.Tag = "vlc"
            txt.Location = New Point(getScaledWidth(72), (111 + _extraY) * scaleY)
            txt.Size = New Size(getScaledWidth(38), 16 * scaleY)
            txt.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' The port and password boxes follow the same pattern as the IP boxes: each starts
            ' from its _options value and is raised above any overlapping labels.
            txt.Text = _options.streamingPort
            settingsPanel.Controls.Add(txt)

            txt.BringToFront()

            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(112), (114 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(64), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "Telnet Port:"
            settingsPanel.Controls.Add(lbl)

            txt = New TextBox()
            txt.Name = "telnetPort"
            txt.Tag = "vlc"
            txt.Location = New Point(getScaledWidth(176), (111 + _extraY) * scaleY)
            txt.Size = New Size(getScaledWidth(38), 16 * scaleY)
            txt.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            txt.Text = _options.telnetPort
            settingsPanel.Controls.Add(txt)

            txt.BringToFront()

            lbl = New Label()
            lbl.Tag = "2"
            lbl.Location = New Point(getScaledWidth(4), (136 + _extraY) * scaleY)
            lbl.Size = New Size(getScaledWidth(118), 16 * scaleY)
            lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            lbl.Text = "VLC Telnet Password:"
            settingsPanel.Controls.Add(lbl)

            txt = New TextBox()
            txt.Name = "telnetPwd"
            txt.Tag = "vlc"
            txt.Location = New Point(getScaledWidth(122), (133 + _extraY) * scaleY)
            txt.Size = New Size(getScaledWidth(92), 16 * scaleY)
            txt.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            txt.Text = _options.telnetPwd
            settingsPanel.Controls.Add(txt)

            txt.BringToFront()

            ' Starts empty and is passed as the Tag of the stop button below, so
            ' stopServerStreaming can report its result in this label.
            Dim _lbl As Label = New Label()
            _lbl.Tag = "2"
            _lbl.Location = New Point(getScaledWidth(33), (184 + _extraY) * scaleY)
            _lbl.Size = New Size(getScaledWidth(180), 16 * scaleY)
            _lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            _lbl.Text = ""
            settingsPanel.Controls.Add(_lbl)

            but = New Button()
            but.Tag = _lbl
            but.Location = New Point(getScaledWidth(14), (156 + _extraY) * scaleY)
            but.Size = New Size(getScaledWidth(192), 24 * scaleY)
            but.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            but.Text = "Stop All Streaming on Server"
            AddHandler but.Click, AddressOf stopServerStreaming
            settingsPanel.Controls.Add(but)

            ' The panel is attached last, raised above the form's existing content and remembered
            ' in _optionsPanel.
            Me.Controls.Add(settingsPanel)
            settingsPanel.BringToFront()
            _optionsPanel = settingsPanel

            ' This runs directly because the handler was attached only after the initial
            ' selection. It makes the panel match index 0 once the panel is on the form.
            selectedIndexChanged(cboSetting, e)

            If cboSetting.SelectedIndex = 1 Then
                cboSetting.Enabled = False
                Application.DoEvents()
                selectedIndexChanged(cboSetting, Nothing)
            End If

            ' The menu is refreshed after the panel exists, so it reflects the stream settings
            ' screen.
            showMenu()

            ' closeInfo only runs when the screen was opened from the button named
            ' "button_streamsettings". DoEvents first lets the new panel paint.
            If TypeOf sender Is Button AndAlso CType(sender, Button).Name = "button_streamsettings" Then
                Application.DoEvents()
                closeInfo(sender, e)
            End If
        Catch ex As Exception
            ' ToString passes the exception type, message and stack trace to showError. The
            ' Finally block then clears _processingMenu.
            showError(ex.ToString())
        Finally
            _processingMenu = False
        End Try
    End Sub

#End Region
End Class
