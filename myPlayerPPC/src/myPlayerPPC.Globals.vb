' Builds and tears down the full-window settings panels that sit over the form: resetting or
' closing the account panel, a per-media-type media player configuration panel, and an icon image
' picker. The config and icon panels share the `_streamPanel` field and are only built while it is
' Nothing, so only one exists at a time. Controls are linked through their `Tag` properties (a
' combo to its settings table, a text box to its picture box, a button to the picture box it
' resets), and the handlers read those tags. Wherever a handler is attached, it is attached after
' the control's initial value is set.
#Region "Imports"

Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Timers
Imports System.Threading
Imports System.Net.Sockets
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Microsoft.VisualBasic

#End Region

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "Global Constants & Enumerations"

#Region "Global Objects"

#End Region

#Region "Application Details"

#End Region

#Region "Global GDI Objects"

#End Region

#Region "Menu Navigation"

    ''' <summary>
    ''' Handles both the menu item and the link labels on the account panel. A MenuItem always
    ''' closes the panel. Any other sender is cast to LinkLabel and dispatched on its caption.
    ''' </summary>
    Private Sub closeAccountPanel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TypeOf sender Is MenuItem Then
            'Remove panel state set blank and bring to front
            Me.Controls.Remove(_accountPanel)
            ' The panel is removed from the form before it is disposed. The field is then cleared
            ' so later code can tell no account panel exists.
            Call _accountPanel.Dispose()
            _accountPanel = Nothing
            'Return to menu
            Call showMenu()
        Else
            ' "Back" closes the panel exactly like the menu item. "Cancel" and "Add More Credit"
            ' keep the panel open and return it to its login state instead.
            If CType(sender, LinkLabel).Text = "Back" Then
                'Remove panel state set blank and bring to front
                Me.Controls.Remove(_accountPanel)
                Call _accountPanel.Dispose()
                _accountPanel = Nothing
                'Return to menu
                Call showMenu()
            ElseIf CType(sender, LinkLabel).Text = "Cancel" Or CType(sender, LinkLabel).Text = "Add More Credit" Then
                'Reset boxes and headers
                CType(sender, LinkLabel).Visible = False
                ' Matches controls by Name. Login labels, the PayPal login control and the
                ' email/password boxes are shown, the confirmation labels and pay-now control are
                ' hidden, and any combo box is re-enabled. Controls with other names are left
                ' unchanged.
                For Each _control As Control In _accountPanel.Controls
                    If _control.Name = "label_email" Or _control.Name = "label_pwd" Or _control.Name = "paypal_login" Then
                        'set initial labels visible on login box
                        _control.Visible = True
                    ElseIf _control.Name = "EmailBox" Or _control.Name = "PwdBox" Then
                        'set login boxes visible 
                        _control.Enabled = True
                        ' Enabled is restored as well as Visible, because these boxes may have
                        ' been disabled while hidden.
                        _control.Visible = True
                    ElseIf _control.Name = "label_confirm" Or _control.Name = "label_detail" Or _control.Name = "label_extra" Or _control.Name = "paypal_paynow" Then
                        'set login response text and controls invisible
                        _control.Visible = False
                    ElseIf TypeOf _control Is ComboBox Then
                        'reset combo box for amount
                        CType(_control, ComboBox).Enabled = True
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub showStreamConfigPanel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The guard stops a second call from building a duplicate panel while one is already on
        ' the form.
        If _streamPanel Is Nothing Then

            'disconnect active thread
            If Not aThread Is Nothing Then aThread.terminate = True

            'format stream panel 
            _streamPanel = New Panel
            With _streamPanel
                .Dock = DockStyle.Fill
                .BackColor = Color.LightGray
            End With

            'Get config settings
            Dim altCmdlines As New ArrayList
            ' Each of the three lists is ordered DTV (rtmp), TV, radio, which matches the item
            ' order of the media-type combo below. That lets the combo's SelectedIndex index
            ' straight into any list.
            altCmdlines.Add(_options.rtmp_cmdline)
            altCmdlines.Add(_options.tv_cmdline)
            altCmdlines.Add(_options.radio_cmdline)

            'Get config settings
            Dim altCmdlineArgs As New ArrayList
            altCmdlineArgs.Add(_options.rtmp_cmdlineArgs)
            altCmdlineArgs.Add(_options.tv_cmdlineArgs)
            altCmdlineArgs.Add(_options.radio_cmdlineArgs)

            'Get config settings
            Dim altsStreamAccess As New ArrayList
            altsStreamAccess.Add(_options.rtmp_streamSetting)
            altsStreamAccess.Add(_options.tv_streamSetting)
            altsStreamAccess.Add(_options.radio_streamSetting)

            'Stack it
            Dim altStreamSettings As New ArrayList
            ' A 3x3 table. The outer index is the kind of setting (0 command line, 1 arguments, 2
            ' stream access) and the inner index is the media type. For example,
            ' altStreamSettings(1)(2) holds radio_cmdlineArgs.
            altStreamSettings.Add(altCmdlines)
            altStreamSettings.Add(altCmdlineArgs)
            altStreamSettings.Add(altsStreamAccess)

            'Add headers
            Dim _label As New Label
            With _label
                .Location = New Point(getScaledWidth(4), 8 * scaleY)
                .Size = New Size(getScaledWidth(200), 16 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                .Text = "Player Configuration (by media type)"
            End With
            _streamPanel.Controls.Add(_label)

            ''''''''''''''''''''
            ' STREAM COMBOBOX   
            ''''''''''''''''''''
            Dim cbox_streams As New ComboBox
            With cbox_streams
                .Name = "combo_type"
                ' The settings table is carried on the combo's Tag so handlers can reach all saved
                ' values from the combo alone.
                .Tag = altStreamSettings
                .Location = New Point(getScaledWidth(4), 26 * scaleY)
                .Size = New Size(getScaledWidth(211), 16 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)

                .Items.Add("Digital TV (DTV)")
                .Items.Add("TV Streams (DTV low)")
                .Items.Add("Radio Streams")
                .SelectedIndex = 0
                ' The handler is attached after SelectedIndex = 0. Setting the index first means
                ' that initial selection does not raise the event.
                AddHandler .SelectedIndexChanged, AddressOf selectedIndexChanged
                ' With scaleX = 2 the standard controls are hidden, and the VGA block further down
                ' draws replacements for them.
                If scaleX = 2 Then .Visible = False
            End With

            'add controls to stream panel
            _streamPanel.Controls.Add(cbox_streams)

            ''''''''''''''''''
            ' CMDLINE COMBOBOX    
            ''''''''''''''''''
            Dim _cmdline As String
            Dim _combo As New ComboBox
            With _combo
                .Name = "combo_cmdline"
                .Tag = cbox_streams
                .Location = New Point(getScaledWidth(4), 52 * scaleY)
                .Size = New Size(getScaledWidth(211), 16 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                ' Index 0 is selected at this point, so the text starts as the saved DTV (rtmp)
                ' command line.
                .Text = altCmdlines.Item(cbox_streams.SelectedIndex).ToString
                .Items.Add("\Program Files\CorePlayer\player.exe")
                .Items.Add("\Windows\StreamingPlayer.exe")
                .Items.Add("\Windows\asplayer.exe [Samsung]")
                .Items.Add("\Windows\wmplayer.exe [WM 6.5]")

                'Select config options for current device type
                _cmdline = altCmdlines.Item(cbox_streams.SelectedIndex).ToString

                'Deal with samsung common Path
                If _cmdline.ToLower = "\windows\asplayer.exe" Then _cmdline = "\Windows\asplayer.exe [Samsung]"
                If _cmdline.ToLower = "\windows\wmplayer.exe" Then _cmdline = "\Windows\wmplayer.exe [WM 6.5]"
                ' "Other ..." is added last so it stays at the end of the list.
                .Items.Add("Other ...")

                'Select correct paths either new or a pre saved path
                If .Items.Contains(_cmdline) Then
                    .SelectedItem = _cmdline
                Else
                    .SelectedItem = "Other ..."
                End If

                'Add event handler for change detection
                AddHandler .SelectedIndexChanged, AddressOf selectedIndexChanged
                'hide element for ppc
                If scaleX = 2 Then .Visible = False
            End With

            'add controls to stream panel
            _streamPanel.Controls.Add(_combo)

            'label path
            _label = New Label
            With _label
                .Name = "label_args"
                .Location = New Point(getScaledWidth(4), 76 * scaleY)
                .Size = New Size(getScaledWidth(211), 16 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                .Text = "Arguments (%link% represents stream):"
                If scaleX = 2 Then .Visible = False
            End With
            _streamPanel.Controls.Add(_label)

            ''''''''''''''''''''
            ' PATH TEXT BOX    
            ''''''''''''''''''''
            Dim _text As New TextBox
            'cmdline_args
            With _text
                ' Tagged with the media-type combo so the TextChanged handler can find which media
                ' type the arguments belong to. The initial text is the DTV arguments.
                .Name = "text_cmdlineargs"
                .Tag = cbox_streams
                .Location = New Point(getScaledWidth(4), 92 * scaleY)
                .Size = New Size(getScaledWidth(210), 16 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                .Text = altCmdlineArgs.Item(cbox_streams.SelectedIndex).ToString
                AddHandler .TextChanged, AddressOf textEntered
                If scaleX = 2 Then .Visible = False
            End With
            'add controls to stream panel
            _streamPanel.Controls.Add(_text)

            ''''''''''''''''''
            ' STREAM COMBOBOX   
            ''''''''''''''''''
            _combo = New ComboBox
            ' This combo holds a single fixed entry. It is disabled and always hidden, whatever
            ' the screen scale.
            With _combo
                .Name = "combo_access"
                .Tag = cbox_streams
                .Location = New Point(getScaledWidth(4), 116 * scaleY)
                .Size = New Size(getScaledWidth(211), 16 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)

                .Items.Add("Stream access is auto assigned")
                .SelectedIndex = 0
                .Enabled = False
                AddHandler .SelectedIndexChanged, AddressOf selectedIndexChanged
                .Visible = False
            End With

            'add controls to stream panel
            _streamPanel.Controls.Add(_combo)

            ''''''''''''''''''''''''''''''''
            ' ADDITIONAL VGA CONTROLS
            Dim _index As Integer = 0
            ' The VGA layout replaces the hidden combos with text boxes styled as drop-downs. Each
            ' one carries its option list in Tag and is surrounded by clickable picture boxes.
            If scaleX = 2 Then

                'load image resources
                Dim rm As New System.Resources.ResourceManager(Me.Name & ".Images", Reflection.Assembly.Load(_assemblyName))
                Dim _vgaText As TextBox
                Dim _pbox As PictureBox
                Dim _size As Integer

                'add invisible text box to suppress data entry
                _vgaText = New TextBox
                With _vgaText
                    .Name = "invisibletext_VGA"
                    .BorderStyle = BorderStyle.None
                    .HideSelection = True
                    .BackColor = Color.FromArgb(&HD3, &HD3, &HD3)
                    .ForeColor = Color.FromArgb(&HD3, &HD3, &HD3)
                    .Location = New Point(-10, 0)
                    .Text = ""
                End With
                _streamPanel.Controls.Add(_vgaText)
                _invisibleTextBox = _vgaText

                'implement the combo box replacement

                'stream types
                Dim content As New ArrayList
                content.Add("Digital TV (DTV)")
                content.Add("TV Streams (DTV low)")
                content.Add("Radio Streams")

                _vgaText = New TextBox
                With _vgaText
                    .Name = "combo_type_VGA"
                    .BorderStyle = BorderStyle.None
                    .HideSelection = True
                    .BackColor = Color.DimGray
                    .ForeColor = Color.Silver
                    .Text = "Digital TV (DTV)"
                    ' Example: with fontSize 8 the drop-down text is 12 pt on a form whose name
                    ' contains "PPC", and 16 pt otherwise.
                    _size = fontSize + 4
                    If Not Me.Name.IndexOf("PPC") > -1 Then _size += 4
                    .Font = New Font("Tahoma", _size, FontStyle.Bold)
                    .TextAlign = HorizontalAlignment.Center
                    .Location = New Point(getScaledWidth(4), 36 * scaleY)
                    .Size = New Size(getScaledWidth(206), 20 * scaleY)
                    .Multiline = True
                    .Tag = content
                    ' Forms whose name contains "PPC" open the option list on GotFocus. Other
                    ' forms use Click.
                    If Not Me.Name.IndexOf("PPC") > -1 Then
                        AddHandler .Click, AddressOf optionClick
                    Else
                        AddHandler .GotFocus, AddressOf optionClick
                    End If
                End With
                _streamPanel.Controls.Add(_vgaText)
                _vgaText.BringToFront()

                ' The strip above (y 26–36), the text box (36–56) and the strip below (56–66)
                ' together make a 40-unit-tall target, all scaled by scaleY. The arrow image on
                ' the right spans the same 26–66. Each piece's Tag points to the text box and each
                ' routes clicks to optionClick.
                _pbox = New PictureBox
                With _pbox
                    .Location = New Point(getScaledWidth(4), 26 * scaleY)
                    .Size = New Size(getScaledWidth(206), 10 * scaleY)
                    .BackColor = Color.DimGray
                    .Tag = _vgaText
                    AddHandler .Click, AddressOf optionClick
                End With
                _streamPanel.Controls.Add(_pbox)

                _pbox = New PictureBox
                With _pbox
                    .Location = New Point(getScaledWidth(208), 26 * scaleY)
                    .Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then .Image = rm.GetObject("dropdown") Else .Image = rm.GetObject("dropdown_small")
                    .Tag = _vgaText
                    AddHandler .Click, AddressOf optionClick
                End With
                _streamPanel.Controls.Add(_pbox)

                _pbox = New PictureBox
                With _pbox
                    .Location = New Point(getScaledWidth(4), 56 * scaleY)
                    .Size = New Size(getScaledWidth(206), 10 * scaleY)
                    .BackColor = Color.DimGray
                    .Tag = _vgaText
                    AddHandler .Click, AddressOf optionClick
                End With
                _streamPanel.Controls.Add(_pbox)

                'cmdline path
                content = New ArrayList
                content.Add("\Program Files\CorePlayer\player.exe")
                content.Add("\Windows\StreamingPlayer.exe")
                content.Add("\Program Files\Adobe\Flashlite\appzone.exe")
                content.Add("\Windows\asplayer.exe [Samsung]")
                content.Add("\Windows\wmplayer.exe [WM 6.5]")
                content.Add(" Other ...")
                _vgaText = New TextBox
                With _vgaText
                    .Name = "combo_cmdline_VGA"
                    .BorderStyle = BorderStyle.None
                    .HideSelection = True
                    .BackColor = Color.DimGray
                    .ForeColor = Color.Silver
                    .Font = New Font("Tahoma", _size, FontStyle.Bold)
                    ' _cmdline already holds the bracketed label for the Samsung/WM 6.5 paths, so
                    ' those match here. Any other unlisted path shows " Other ...".
                    If content.Contains(_cmdline) Then .Text = formatOptionTextBox(_cmdline) Else .Text = " Other ..."
                    .TextAlign = HorizontalAlignment.Left
                    .Location = New Point(getScaledWidth(4), 74 * scaleY)
                    .Size = New Size(getScaledWidth(206), 40 * scaleY)
                    .Multiline = True
                    .Tag = content
                    If Not Me.Name.IndexOf("PPC") > -1 Then
                        AddHandler .Click, AddressOf optionClick
                    Else
                        AddHandler .GotFocus, AddressOf optionClick
                    End If
                End With
                _streamPanel.Controls.Add(_vgaText)
                _vgaText.BringToFront()

                _pbox = New PictureBox
                With _pbox
                    .Location = New Point(getScaledWidth(208), 74 * scaleY)
                    .Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then .Image = rm.GetObject("dropdown") Else .Image = rm.GetObject("dropdown_small")
                    .Tag = _vgaText
                    AddHandler .Click, AddressOf optionClick
                End With
                _streamPanel.Controls.Add(_pbox)

                'text label
                _vgaText = New TextBox
                With _vgaText
                    .Name = "label_badpath"
                    .BorderStyle = BorderStyle.None
                    .HideSelection = True
                    .BackColor = Color.LightGray
                    .ForeColor = Color.Black
                    .Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                    ' Strips the bracketed suffix so the existence check uses the real path. For
                    ' example, "\Windows\asplayer.exe [Samsung]" becomes "\Windows\asplayer.exe".
                    If _cmdline.IndexOf(" [") > -1 Then _cmdline = _cmdline.Substring(0, _cmdline.IndexOf(" ["))
                    .Text = "Application not found with path:" & vbCrLf & _cmdline & vbCrLf & vbCrLf & "Please select an alternative media player or select ""Other ..."" to search your device"
                    .Location = New Point(getScaledWidth(10), 262 * scaleY)
                    .Size = New Size(getScaledWidth(220), 80 * scaleY)
                    .Multiline = True
                    ' The warning text box is shown only when the configured player file is
                    ' missing.
                    .Visible = Not File.Exists(_cmdline)
                End With
                _streamPanel.Controls.Add(_vgaText)

                'push remaining controls down
                _pbox = New PictureBox
                With _pbox
                    .Name = "pbox_swf_VGA"
                    .Location = New Point(getScaledWidth(208), 122 * scaleY)
                    .Size = New Size(20 * scaleX, 40 * scaleY)
                    If scaleX = 2 Then .Image = rm.GetObject("dropdown") Else .Image = rm.GetObject("dropdown_small")
                    .Tag = _vgaText
                    AddHandler .Click, AddressOf optionClick
                    ' Created hidden, below the command-line drop-down at y 122.
                    .Visible = False
                End With
                _streamPanel.Controls.Add(_pbox)

                ' Pushes the summary rows down to make room for the taller VGA controls.
                _index += 28

            End If

            'account info text
            _index -= 15
            ' The net offset is -30 normally and -2 on VGA (28 - 30). The three summary rows then
            ' sit at y 129/144/159 or 157/172/187, before scaling by scaleY.
            _index -= 15
            _label = New Label
            With _label
                .Location = New Point(getScaledWidth(4), (159 + _index) * scaleY)
                .Size = New Size(getScaledWidth(38), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
                .Text = "DTV:"
            End With
            _streamPanel.Controls.Add(_label)

            _label = New Label
            _label.Name = "label_youtube"
            With _label
                .Location = New Point(getScaledWidth(42), (159 + _index) * scaleY)
                .Size = New Size(getScaledWidth(500), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
                .Text = _options.rtmp_cmdline
                ' The marker reflects the stream setting: " *" for "myplayer" and " **" for
                ' "private". Any other value adds nothing. The TV and radio rows below follow the
                ' same rule.
                If _options.rtmp_streamSetting = "myplayer" Then .Text &= " *"
                If _options.rtmp_streamSetting = "private" Then .Text &= " **"
            End With
            _streamPanel.Controls.Add(_label)

            _label = New Label
            With _label
                .Location = New Point(getScaledWidth(4), (174 + _index) * scaleY)
                .Size = New Size(getScaledWidth(38), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
                .Text = "TV:"
            End With
            _streamPanel.Controls.Add(_label)

            _label = New Label
            _label.Name = "label_tv"
            With _label
                .Location = New Point(getScaledWidth(42), (174 + _index) * scaleY)
                .Size = New Size(getScaledWidth(500), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
                .Text = _options.tv_cmdline
                If _options.tv_streamSetting = "myplayer" Then .Text &= " *"
                If _options.tv_streamSetting = "private" Then .Text &= " **"
            End With
            _streamPanel.Controls.Add(_label)

            _label = New Label
            With _label
                .Location = New Point(getScaledWidth(4), (189 + _index) * scaleY)
                .Size = New Size(getScaledWidth(38), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
                .Text = "Radio:"
            End With
            _streamPanel.Controls.Add(_label)

            _label = New Label
            _label.Name = "label_radio"
            With _label
                .Location = New Point(getScaledWidth(42), (189 + _index) * scaleY)
                .Size = New Size(getScaledWidth(500), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
                .Text = _options.radio_cmdline
                If _options.radio_streamSetting = "myplayer" Then .Text &= " *"
                If _options.radio_streamSetting = "private" Then .Text &= " **"
            End With
            _streamPanel.Controls.Add(_label)

            'add panel 
            Me.Controls.Add(_streamPanel)
            ' Docked to fill and brought to the front, so the panel covers the rest of the form.
            _streamPanel.BringToFront()
        End If

    End Sub

    ''' <summary>
    ''' TextChanged handler for the icon path box. It expects the box's Tag to be the preview
    ''' PictureBox.
    ''' </summary>
    Private Sub updateIconImage(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TypeOf sender Is TextBox Then
            Dim source As TextBox = sender
            ' The new image loads only when the typed path exists and ends with ".png". The check
            ' is case-sensitive, so "icon.PNG" is ignored.
            If Not source.Tag Is Nothing AndAlso (File.Exists(source.Text) And source.Text.EndsWith(".png")) Then
                Try
                    ' The new bitmap is assigned before the old one is disposed, so the picture
                    ' box never shows a disposed image. Load errors are swallowed and the previous
                    ' image stays.
                    Dim oldImage As Image = DirectCast(source.Tag, PictureBox).Image
                    DirectCast(source.Tag, PictureBox).Image = New Bitmap(source.Text)
                    If oldImage IsNot Nothing Then oldImage.Dispose()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores the default icon, "&lt;program path&gt;&lt;application name&gt;_icon.png". When the
    ''' form name lacks "PPC", a fixed desktop images folder is used instead of programPath.
    ''' </summary>
    Private Sub resetIconImage(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TypeOf sender Is Button Then
            With CType(sender, Button)
                If Not .Tag Is Nothing Then
                    Try
                        Dim path As String = programPath
                        If Not Me.Name.IndexOf("PPC") > -1 Then path = "C:\Projects\myPlayer\Images\"
                        If File.Exists(path & _
                            _applicationName & _
                            "_icon.png") Then
                            Dim oldImage As Image = DirectCast(.Tag, PictureBox).Image
                            DirectCast(.Tag, PictureBox).Image = New Bitmap(path & _
                                _applicationName & _
                                "_icon.png")
                            If oldImage IsNot Nothing Then oldImage.Dispose()
                            ' Writing the path into every TextBox on _streamPanel raises
                            ' updateIconImage through TextChanged. That handler loads the same
                            ' file again and disposes the bitmap set just above.
                            For Each _control As Control In _streamPanel.Controls
                                If TypeOf _control Is TextBox Then
                                    CType(_control, TextBox).Text = path & _
                                        _applicationName & _
                                        "_icon.png"
                                End If
                            Next
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds the icon picker: a path box, a 90x90 preview and a Reset button. It does nothing
    ''' while _streamPanel already holds a panel.
    ''' </summary>
    Private Sub showIconUpdate(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'If current config panel is nothing
        If _streamPanel Is Nothing Then

            'format stream panel 
            _streamPanel = New Panel
            With _streamPanel
                .Dock = DockStyle.Fill
                .BackColor = Color.LightGray
            End With

            'find existing image name
            Dim _path As String = programPath
            If Not Me.Name.IndexOf("PPC") > -1 Then _path = "C:\Projects\myPlayer\"
            Dim _icon As String = _path & _
                _applicationName & _
                "_icon.png"
            ' A Button sender with a non-Nothing Tag supplies the starting image path instead of
            ' the default.
            If TypeOf sender Is Button AndAlso Not CType(sender, Button).Tag Is Nothing Then
                _icon = CType(sender, Button).Tag.ToString
            End If

            'add headers
            Dim _label As New Label
            With _label
                .Location = New Point(getScaledWidth(4), 8 * scaleY)
                .Size = New Size(getScaledWidth(210), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                .Text = "Image Path ( png format, 90x90 pixels )"
            End With
            _streamPanel.Controls.Add(_label)

            'add textbox
            Dim _textBox As New TextBox
            With _textBox
                .Location = New Point(getScaledWidth(4), 26 * scaleY)
                .Size = New Size(getScaledWidth(210), 15 * scaleY)
                .Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                .Text = _icon
                ' Attached after Text is set, so the initial path does not fire the handler.
                AddHandler .TextChanged, AddressOf updateIconImage
            End With
            _streamPanel.Controls.Add(_textBox)

            'load image if present
            Dim _image As New PictureBox
            With _image
                .Location = New Point(getScaledWidth(6), 50 * scaleY)
                ' The preview keeps a fixed 90x90 pixel size at every screen scale and stretches
                ' the image to fit it.
                .Size = New Size(90, 90)
                .SizeMode = PictureBoxSizeMode.StretchImage
                If File.Exists(_icon) Then
                    .Image = New Bitmap(_icon)
                End If
            End With
            _streamPanel.Controls.Add(_image)
            ' The Tag is set only after the picture box exists. Until then updateIconImage's
            ' Nothing check skips loading.
            _textBox.Tag = _image

            'add button to stream panel
            Dim _button As New Button
            With _button
                .Location = New Point(getScaledWidth(164), 50 * scaleY)
                .Size = New Size(getScaledWidth(50), 24 * scaleY)
                .Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
                .Text = "Reset"
                ' Reset finds the preview picture box through this Tag.
                .Tag = _image
                AddHandler .Click, AddressOf resetIconImage
            End With
            _streamPanel.Controls.Add(_button)

            'add panel 
            Me.Controls.Add(_streamPanel)
            _streamPanel.BringToFront()

        End If

    End Sub

#End Region

#End Region
End Class
