Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.IO
Imports OFDlg.OpenFileDialogEx
Imports System.Net

Partial Public Class myPlayerPPC : Inherits System.Windows.Forms.Form


#Region "options"
#End Region

    
#Region "options menu"

#End Region

    ''' <summary>
    ''' Handles every option checkbox and branches on the checkbox Name. A few named boxes write one
    ''' setting to _options and save at once. check_notification marks the current notification as
    ''' read. Any other checkbox enables or disables the controls beside it in the same Panel. Any
    ''' exception is passed to showError rather than raised.
    ''' </summary>
    Private Sub checkChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim check As CheckBox = CType(sender, CheckBox)

            ' Each named case ends with Exit Sub, so the sibling loop further down runs only for
            ' checkboxes not matched by name here.
            If check.Name = "check_update" Then
                _options.autoUpdate = check.Checked
                saveOptionsToFile()
                Exit Sub
            End If

            ' Only ticking has an effect. The URL is added once, so ticking again does not put a
            ' duplicate into _notesRead. Unlike the other named boxes, nothing is saved to the
            ' options file here.
            If check.Name = "check_notification" Then
                If check.Checked Then
                    If Not _notesRead.Contains(_notificationURL) Then
                        _notesRead.Add(_notificationURL)
                    End If
                    dismissNotification()
                End If
                Exit Sub
            End If

            If check.Name = "check_showBBC" Then
                _options.showBBCLiveTV = check.Checked
                saveOptionsToFile()
                Exit Sub
            End If

            If check.Name = "check_limitfeeds" Then
                _options.limitTVFeeds = check.Checked
                saveOptionsToFile()
                Exit Sub
            End If


            ' check_info changes nothing itself, and the sibling loop below also leaves it out
            ' when other checkboxes toggle their neighbours.
            If check.Name = "check_info" Then
                Exit Sub
            End If

            ' The parent is cast to Panel, so a checkbox in any other kind of container throws and
            ' the error goes to showError. A TextBox is paired with the checkbox when its Tag
            ' equals the checkbox name without "check_". For example, check_abc drives the TextBox
            ' tagged "abc".
            For Each c As Control In CType(check.Parent, Panel).Controls

                'handle text boxes
                If TypeOf c Is TextBox Then
                    Dim tbox As TextBox = CType(c, TextBox)
                    If tbox.Tag = check.Name.Replace("check_", "") Then
                        ' The rule is reversed by name. If the checkbox name contains "vlc",
                        ' ticking enables the text box. For every other checkbox, ticking disables
                        ' it.
                        If check.Name.IndexOf("vlc") > -1 Then
                            tbox.Enabled = check.Checked
                        Else
                            tbox.Enabled = Not check.Checked
                        End If
                    End If
                    'handle combo boxes
                ElseIf TypeOf c Is ComboBox Then
                    Dim cbox As ComboBox = CType(c, ComboBox)
                    ' Only the combo named cmdline follows the checkbox, and it uses the reversed
                    ' rule; other combos are left alone.
                    If cbox.Name = "cmdline" Then
                        cbox.Enabled = Not check.Checked
                    End If

                ElseIf TypeOf c Is CheckBox And Not c Is sender Then
                    If CType(c, CheckBox).Name <> "check_info" Then
                        CType(c, CheckBox).Enabled = check.Checked
                    End If

                ElseIf TypeOf c Is Button And Me.Name.IndexOf("PPC") > -1 Then 'don't disable buttons in VGA
                    CType(c, Button).Enabled = check.Checked
                End If
            Next
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shared selection handler for list boxes and combo boxes, branching on sender type and combo
    ''' Name. It is also called directly with e = Nothing, both by clickUpdateCredit and by itself
    ''' further down. A Nothing e is the only signal that credit should be fetched and the credit
    ''' labels rewritten.
    ''' </summary>
    Private Sub selectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            'handle listboxes

            Dim cboxnew As ComboBox = Nothing
            Dim bandwidthRemainingNew, sessionRemainingNew As String

            ' Both start empty, so if the credit reply has no "|" the credit labels end up blank.
            bandwidthRemainingNew = ""
            sessionRemainingNew = ""

            'what type of list box?
            If TypeOf sender Is ListBox Then
                Dim lbox As ListBox = CType(sender, ListBox)

                Dim selectedIndex As Integer = lbox.SelectedIndex
                ' A real selection clears the selection in every other list box of the options
                ' panel, leaving at most one list selected. When those lists drop to -1 they skip
                ' this block. Exit Sub also skips the credit-refresh check at the end of the
                ' method.
                If selectedIndex > -1 Then
                    For Each c As Control In _optionsPanel.Controls
                        If TypeOf c Is ListBox And Not c Is sender Then
                            CType(c, ListBox).SelectedIndex = -1
                        End If
                    Next

                    Exit Sub
                End If
                'handle combo boxes
            ElseIf TypeOf sender Is ComboBox Then
                Dim cbox As ComboBox = CType(sender, ComboBox)
                If cbox.Name = "stream_setting" Then 'change Go Private txt

                    ' Index 0 is remembered in cboxnew so the refresh check at the end can act on
                    ' a user choice of that entry.
                    If cbox.SelectedIndex = 0 Then
                        cboxnew = cbox
                    End If

                    ' getCredit is only called on a direct call with index 0, never on an ordinary
                    ' user selection. If the reply contains "unavailable", both labels say so.
                    ' Otherwise it is split at the first "|": for example "1200|300" gives
                    ' formatKiloBytes("1200") & " KB" and formatKiloBytes("300") & " KB".
                    If cbox.SelectedIndex = 0 And e Is Nothing Then
                        Dim cred As String = getCredit("", False)
                        If cred.IndexOf("unavailable") = -1 Then
                            If cred.IndexOf("|") > -1 Then
                                bandwidthRemainingNew = formatKiloBytes(cred.Substring(0, cred.IndexOf("|"))) & " KB"
                                sessionRemainingNew = formatKiloBytes(cred.Substring(cred.IndexOf("|") + 1)) & " KB"
                            End If
                        Else
                            bandwidthRemainingNew = "unavailable"
                            sessionRemainingNew = "unavailable"
                        End If

                    End If

                    ' Only controls with a Tag are visited, and the Tag's type picks the rule. A
                    ' Label tag shows the control at index 2. A ComboBox tag shows it at index 0
                    ' and always enables it. The string "vlc" shows it at index 2. Any other
                    ' string is parsed as an index and shows the control when it equals the
                    ' selection; a non-numeric tag makes Integer.Parse throw.
                    For Each c As Control In _optionsPanel.Controls
                        If c.Tag IsNot Nothing Then
                            ' The credit labels are rewritten only on direct calls, and only if
                            ' they also carry a Tag, because the outer If filters on Tag.
                            If TypeOf c Is Label And e Is Nothing Then
                                If c.Name = "credit_remaining" Then : c.Text = bandwidthRemainingNew : End If
                                If c.Name = "session_credit" Then : c.Text = sessionRemainingNew : End If
                            End If
                            If TypeOf c.Tag Is Label Then
                                If cbox.SelectedIndex = 2 Then
                                    c.Visible = True
                                Else
                                    c.Visible = False
                                End If
                            ElseIf TypeOf c.Tag Is ComboBox Then
                                If cbox.SelectedIndex = 0 Then
                                    c.Visible = True
                                Else
                                    c.Visible = False
                                End If
                                c.Enabled = True
                            ElseIf TypeOf c.Tag Is String Then
                                If CStr(c.Tag.ToString) = "vlc" Then
                                    If cbox.SelectedIndex = 2 Then
                                        c.Visible = True
                                    Else
                                        c.Visible = False
                                    End If
                                Else
                                    If cbox.SelectedIndex = Integer.Parse(c.Tag.ToString) Then
                                        c.Visible = True
                                    Else
                                        c.Visible = False
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' This re-enables the combo that clickUpdateCredit or the refresh block below
                    ' disabled while credit was being fetched.
                    cbox.Enabled = True

                ElseIf cbox.Name = "playerpref" And scaleX = 1 Then
                    Dim combo As ComboBox = Nothing
                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "cmdline" Or c.Name = "cmdlineArgs" Then
                            If cbox.SelectedIndex = 1 Then
                                If _applicationName = "myPlayer" Then
                                    ' Controls named cmdline or cmdlineArgs are cast to TextBox
                                    ' here, so a control of another type with either name throws
                                    ' and goes to showError.
                                    CType(c, TextBox).Visible = False
                                Else
                                    CType(c, TextBox).Enabled = True
                                    CType(c, TextBox).Visible = True
                                End If
                            Else
                                CType(c, TextBox).Enabled = False
                                CType(c, TextBox).Visible = True
                            End If
                        ElseIf c.Name = "cmdlinecombo" Then
                            combo = CType(c, ComboBox)
                            If cbox.SelectedIndex = 1 Then
                                If _applicationName = "myPlayer" Then
                                    combo.Visible = False
                                Else
                                    combo.Enabled = True
                                    combo.Visible = True
                                End If
                            Else
                                combo.Enabled = False
                                combo.Visible = True
                            End If
                        ElseIf c.Name = "label_args" Then
                            If cbox.SelectedIndex = 1 And _applicationName = "myPlayer" Then
                                CType(c, Label).Visible = False
                            Else
                                CType(c, Label).Visible = True
                            End If
                        ElseIf c.Name = "managebutton" Then
                            If cbox.SelectedIndex = 1 And _applicationName = "myPlayer" Then
                                CType(c, Button).Visible = True
                            Else
                                CType(c, Button).Visible = False
                            End If
                        End If
                    Next
                    ' The combo is raised after the loop so that a text box in the same spot
                    ' cannot cover it.
                    If Not combo Is Nothing Then
                        combo.BringToFront()
                    End If


                ElseIf cbox.Name = "cmdlinecombo" Then
                    ' The Tag must hold the companion TextBox. "Other ..." clears and shows it for
                    ' free entry. Any other item is copied into it and it is hidden, so the text
                    ' box always holds the current value. The ofdlgbutton then copies the text
                    ' box's visibility, and the loop stops at that button.
                    Dim tbox As TextBox = CType(cbox.Tag, TextBox)
                    If cbox.SelectedItem = "Other ..." Then
                        tbox.Text = ""
                        tbox.Visible = True
                        tbox.BringToFront()
                        tbox.Focus()
                    Else
                        tbox.Text = CStr(cbox.SelectedItem)
                        tbox.Visible = False
                    End If
                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "ofdlgbutton" Then
                            CType(c, Button).Visible = tbox.Visible
                            If tbox.Visible Then : c.BringToFront() : End If
                            Exit For
                        End If
                    Next
                ElseIf cbox.Name = "combo_type" Then
                    If Not cbox.Tag Is Nothing Then

                        ' The Tag holds three parallel ArrayLists: index 0 holds command lines, 1
                        ' holds arguments and 2 holds access modes. Each is indexed by this
                        ' combo's SelectedIndex. A selection of -1 makes Item throw, and the error
                        ' goes to showError.
                        Dim myList As ArrayList = CType(cbox.Tag, ArrayList)

                        Dim cmdline As String = CType(myList(0), ArrayList).Item(cbox.SelectedIndex).ToString
                        Dim cmdlineargs As String = CType(myList(1), ArrayList).Item(cbox.SelectedIndex).ToString
                        Dim access As String = CType(myList(2), ArrayList).Item(cbox.SelectedIndex).ToString


                        For Each c As Control In _streamPanel.Controls

                            If c.Name = "combo_cmdline" Then
                                Dim options As ComboBox = CType(c, ComboBox)
                                Dim cmd As String = cmdline
                                ' A stored command line may end in a " [" suffix. Only the part
                                ' before it is compared, and the first item starting with that
                                ' text is selected. For example, "prog [x]" matches the first item
                                ' beginning "prog".
                                If cmd.IndexOf(" [") > -1 Then : cmd = cmd.Substring(0, cmd.IndexOf(" [")) : End If

                                For i As Integer = 0 To options.Items.Count - 1
                                    If options.Items(i).ToString.StartsWith(cmd) Then
                                        options.SelectedIndex = i
                                        Exit For
                                    End If
                                Next


                            ElseIf c.Name = "combo_cmdline_VGA" Then
                                CType(c, TextBox).Text = formatOptionTextBox(cmdline)
                            ElseIf c.Name = "text_cmdlineargs" Then
                                CType(c, TextBox).Text = cmdlineargs
                            ElseIf c.Name = "combo_access" Then
                                ' Access strings map to indexes 0, 1 and 2. Any other string
                                ' leaves the access combo's selection unchanged.
                                Select Case access
                                    Case "direct" : CType(c, ComboBox).SelectedIndex = 0
                                    Case "myplayer" : CType(c, ComboBox).SelectedIndex = 1
                                    Case "private" : CType(c, ComboBox).SelectedIndex = 2
                                End Select
                            ElseIf c.Name = "combo_access_VGA" Then
                                CType(c, TextBox).Text = "Stream access is auto assigned"
                            ElseIf (c.Name = "combo_swf" And scaleX = 1) Or ((c.Name = "combo_swf_VGA" Or c.Name = "pbox_swf_VGA") And scaleX = 2) Then
                                Dim streamsetting As Boolean = False
                                If cbox.SelectedIndex > -1 Then
                                    streamsetting = cbox.Items(cbox.SelectedIndex).ToString.StartsWith("Flash")
                                End If


                                If TypeOf c Is ComboBox Then
                                    CType(c, ComboBox).Visible = streamsetting
                                    If streamsetting Then : CType(c, ComboBox).BringToFront() : End If
                                ElseIf TypeOf c Is TextBox Then
                                    CType(c, TextBox).Visible = streamsetting
                                    If streamsetting Then : CType(c, TextBox).BringToFront() : End If
                                ElseIf TypeOf c Is PictureBox Then
                                    CType(c, PictureBox).Visible = streamsetting
                                    If streamsetting Then : CType(c, PictureBox).BringToFront() : End If
                                End If
                                
                            End If
                        Next

                    End If

                ElseIf cbox.Name = "combo_cmdline" Then
                    ' This combo's Tag is the type combo, and that combo's Tag holds the three
                    ' lists. An empty value, for example an empty result from funcOpenFileDialog
                    ' after "Other ...", changes nothing.
                    If Not cbox.Tag Is Nothing Then
                        Dim combo As ComboBox = CType(cbox.Tag, ComboBox)
                        If Not combo.Tag Is Nothing Then
                            Dim myList As ArrayList = CType(combo.Tag, ArrayList)

                            Dim value As String = CStr(cbox.SelectedItem)

                            If value = "Other ..." Then
                                value = funcOpenFileDialog()
                            End If

                            If value <> "" Then
                                If value.IndexOf(" [") > -1 Then
                                    value = value.Substring(0, value.IndexOf(" ["))
                                End If
                                ' The trimmed value goes into list 0 at the type index and into
                                ' the matching _options field: 0 is rtmp, 1 is tv and 2 is radio.
                                ' A type index above 2 updates only the list, and no label is
                                ' rewritten. Nothing is saved to file here.
                                CType(myList(0), ArrayList)(combo.SelectedIndex) = value
                                Dim labelName As String = ""
                                Select Case combo.SelectedIndex
                                    Case 0 : _options.rtmp_cmdline = value : labelName = "label_youtube"
                                    Case 1 : _options.tv_cmdline = value : labelName = "label_tv"
                                    Case 2 : _options.radio_cmdline = value : labelName = "label_radio"
                                End Select
                                Dim accessTag As String = ""
                                ' The label gets a marker from the access mode: " *" for myplayer,
                                ' " **" for private, none for direct. For example, value "prog"
                                ' with private access shows "prog **".
                                If CType(myList(2), ArrayList).Item(combo.SelectedIndex).ToString = "myplayer" Then : accessTag = " *" : End If
                                If CType(myList(2), ArrayList).Item(combo.SelectedIndex).ToString = "private" Then : accessTag = " **" : End If

                                For Each c As Control In _streamPanel.Controls
                                    If c.Name = labelName Then : CType(c, Label).Text = value & accessTag : End If
                                Next

                            End If

                        End If
                    End If

                ElseIf cbox.Name = "combo_access" Then
                    ' The access index becomes "direct", "myplayer" or "private"; any other index
                    ' stores "". The string goes into list 2 and the matching _options stream
                    ' setting. The type's label is rebuilt from its stored command line, trimmed
                    ' at " [", plus the same marker, so both combos keep the label in one format.
                    If Not cbox.Tag Is Nothing Then
                        Dim combo As ComboBox = CType(cbox.Tag, ComboBox)
                        If Not combo.Tag Is Nothing Then
                            Dim myList As ArrayList = CType(combo.Tag, ArrayList)

                            Dim value As String = ""
                            Dim accessTag As String = ""

                            Select Case cbox.SelectedIndex
                                Case 0 : value = "direct"
                                Case 1 : value = "myplayer" : accessTag = " *"
                                Case 2 : value = "private" : accessTag = " **"
                            End Select

                            CType(myList(2), ArrayList)(combo.SelectedIndex) = value

                            Dim deleteTypeTag As String = ""
                            Dim streamName As String = CStr(CType(myList(0), ArrayList).Item(combo.SelectedIndex))
                            If streamName.IndexOf(" [") > -1 Then : streamName = streamName.Substring(0, streamName.IndexOf(" [")) : End If

                            Select Case combo.SelectedIndex
                                Case 0 : _options.rtmp_streamSetting = value : deleteTypeTag = "label_youtube"
                                Case 1 : _options.tv_streamSetting = value : deleteTypeTag = "label_tv"
                                Case 2 : _options.radio_streamSetting = value : deleteTypeTag = "label_radio"
                            End Select

                            For Each c As Control In _streamPanel.Controls
                                If c.Name = deleteTypeTag Then : CType(c, Label).Text = streamName & accessTag : End If
                            Next

                        End If

                    End If
                End If
            End If
            'handle click on update credit link
            If Not cboxnew Is Nothing And Not e Is Nothing Then
                ' Runs only after a user selection of stream_setting index 0. If some options
                ' control still shows the "[updating ...]" text that clickUpdateCredit writes, the
                ' combo is disabled. DoEvents then lets the screen repaint, and the handler calls
                ' itself with e = Nothing so the credit is fetched and the combo is re-enabled.
                Dim foundValue As Boolean = False

                For Each c As Control In _optionsPanel.Controls
                    If c.Text = "[updating ...]" Then : foundValue = True : Exit For : End If
                Next
                If foundValue Then
                    cboxnew.Enabled = False
                    Application.DoEvents()
                    selectedIndexChanged(cboxnew, Nothing)
                End If
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub


#Region "Button Click"

    ''' <summary>
    ''' Only text_cmdlineargs is handled. Its Tag is the type combo, whose Tag holds the lists. The
    ''' text goes into list 1 and the args field for type 0, 1 or 2. There is no Try, so exceptions
    ''' here reach the caller.
    ''' </summary>
    Private Sub textEntered(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim b As TextBox = CType(sender, TextBox)
        If b.Name = "text_cmdlineargs" Then
            If Not b.Tag Is Nothing Then
                Dim combo As ComboBox = CType(b.Tag, ComboBox)
                If Not combo.Tag Is Nothing Then
                    Dim myList As ArrayList = CType(combo.Tag, ArrayList)
                    CType(myList(1), ArrayList)(combo.SelectedIndex) = b.Text
                    Select Case combo.SelectedIndex
                        Case 0 : _options.rtmp_cmdlineArgs = b.Text
                        Case 1 : _options.tv_cmdlineArgs = b.Text
                        Case 2 : _options.radio_cmdlineArgs = b.Text
                    End Select
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' The button's Tag must be the stream_setting combo. Both the combo and the button are
    ''' disabled, and the credit labels show a placeholder. DoEvents lets the placeholder paint
    ''' before the blocking getCredit call made by the direct selectedIndexChanged call. Only the
    ''' combo is re-enabled afterwards; the button stays disabled.
    ''' </summary>
    Private Sub clickUpdateCredit(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TypeOf sender Is Button Then
            Dim b As Button = CType(sender, Button)
            If Not b.Tag Is Nothing Then
                If TypeOf b.Tag Is ComboBox Then
                    Dim cbox As ComboBox = CType(b.Tag, ComboBox)
                    cbox.Enabled = False
                    CType(sender, Button).Enabled = False
                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "credit_remaining" Then : c.Text = "[updating ...]" : End If
                        If c.Name = "session_credit" Then : c.Text = "[updating ...]" : End If
                    Next
                    Application.DoEvents()
                    selectedIndexChanged(cbox, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens targets through the shell, depending on the sender. Text boxes and picture boxes open
    ''' the string in their Tag. The Help menu item opens a support page with the application name
    ''' and version in the query. Buttons either download the install package or launch the external
    ''' updater, and then close the form.
    ''' </summary>
    Private Sub clickAboutLink(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            If Not aThread Is Nothing Then : aThread.terminate = True : End If

            If TypeOf sender Is TextBox Then
                hideFocus(sender, e)
                Dim tbox As TextBox = CType(sender, TextBox)
                ' An empty Tag does nothing, but a Tag of Nothing throws on ToString, and the
                ' error goes to showError.
                If tbox.Tag.ToString <> "" Then
                    Dim p As New System.Diagnostics.Process
                    p.StartInfo.UseShellExecute = True
                    p.StartInfo.FileName = tbox.Tag.ToString
                    p.Start()
                End If

            ElseIf TypeOf sender Is PictureBox Then
                Dim pbox As PictureBox = CType(sender, PictureBox)
                If pbox.Tag.ToString <> "" Then
                    Dim p As New System.Diagnostics.Process
                    p.StartInfo.UseShellExecute = True
                    p.StartInfo.FileName = pbox.Tag.ToString
                    p.Start()
                End If

            ElseIf TypeOf sender Is MenuItem Then
                Dim m As MenuItem = CType(sender, MenuItem)
                If m.Text = "Help" Then
                    Dim p As New System.Diagnostics.Process
                    p.StartInfo.UseShellExecute = True
                    p.StartInfo.FileName = "http://www.player-site.example/myPlayer/support.aspx?app=" & _applicationName & "&ver=" & _version
                    p.Start()
                End If

            ElseIf TypeOf sender Is Button Then
                Dim b As Button = CType(sender, Button)

                Dim p As New System.Diagnostics.Process
                p.StartInfo.UseShellExecute = True

                ' The cases match the button caption. The download case only matches while the
                ' caption equals "Download " plus the name and the current _latestVersion.
                Select Case b.Text
                    Case "Download " & _applicationName & " " & _latestVersion

                        Dim RQ As HttpWebRequest = Nothing
                        Dim RP As HttpWebResponse = Nothing
                        Dim respStream As Stream = Nothing
                        Dim fs As FileStream = Nothing

                        Dim oldText As String = b.Text

                        Try
                            'Create the request
                            RQ = CType(WebRequest.Create("http://www.player-site.example/myPlayer/" & _applicationName & ".cab"), HttpWebRequest)
                            'Get response *download begins*
                            RP = CType(RQ.GetResponse(), HttpWebResponse)
                            'Open stream from response
                            respStream = RP.GetResponseStream()

                            ' The package is written to a relative path named after the
                            ' application, and any existing file is replaced. New Byte(2000000)
                            ' has 2000001 elements because the bound is inclusive. b3 never
                            ' changes, so the loop ends only when Read returns 0 or throws.
                            fs = New FileStream(_applicationName & ".cab", FileMode.Create, FileAccess.Write)

                            Dim b2 As Byte() = New Byte(2000000) {} 'buffer (2MB)
                            Dim nB As Integer
                            Dim b3 As Integer = b2.Length() 'bytes to read per pass
                            Dim rB As Integer = 0 'bytes downloaded
                            Dim total As Long = RP.ContentLength

                            'Track bytes read, give it the stream, amount of bytes to read, the stream, the offset.
                            While b3 > 0 'continue until finished
                                'Read into stream
                                Dim readFromStream As Integer = respStream.Read(b2, 0, b3)

                                'exit out if we finished downloading
                                If readFromStream = 0 Then : Exit While : End If

                                fs.Write(b2, 0, readFromStream)
                                rB += readFromStream

                                'update text & progress bar
                                If total > 0 Then : b.Text = "Downloading ... " & Math.Ceiling(rB / total * 100) & "%" : End If
                                b.Invalidate()
                                Application.DoEvents()
                            End While

                            b.Text = "Downloading ... 100%"
                            b.Invalidate()
                            Application.DoEvents()


                            ' These streams are closed again in Finally. Calling Close a second
                            ' time on a stream does not fail, so the success path is unaffected.
                            respStream.Close()
                            RP.Close()
                            fs.Close()

                            'Good exit
                            p.StartInfo.FileName = _applicationName & ".cab"
                        Catch ex As Exception
                            'Error exit
                            showError(ex.ToString)
                        Finally
                            ' Restoring the caption is needed because the Select Case matches on
                            ' the caption. The package file name is set only after a complete
                            ' download, so a failed download starts nothing.
                            If Not fs Is Nothing Then : fs.Close() : End If
                            If Not respStream Is Nothing Then : respStream.Close() : End If
                            If Not RP Is Nothing Then : RP.Close() : End If
                            b.Text = oldText
                        End Try

                    Case "Update with AppToDate"
                        ' The updater is launched only if that executable exists; otherwise
                        ' FileName stays empty and nothing starts.
                        If File.Exists("\Windows\AppToDate.exe") Then : p.StartInfo.FileName = "\Windows\AppToDate.exe" : End If
                End Select

                ' Other button captions leave FileName empty and start nothing. After the package
                ' or the updater is started, the form is closed; Close is bracketed because it is
                ' also a keyword.
                If p.StartInfo.FileName <> "" Then
                    p.Start()
                    If p.StartInfo.FileName = "\Windows\AppToDate.exe" Or p.StartInfo.FileName = _applicationName & ".cab" Then : [Close]()
                    End If
                End If
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' OpenFileDialogEx is used as a folder picker, with a filter meant to hide files. The chosen
    ''' path goes into the download_folder text box, and the loop stops at that box. A length of 1
    ''' or less, such as a bare "\", is ignored. Nothing is written to _options here.
    ''' </summary>
    Private Sub showSelectFolderDialog(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim ofd As New OpenFileDialogEx

            ofd.Filter = "_hide.files_"
            ofd.initOFDlg("Select a folder", False)

            If ofd.ShowDialog = Windows.Forms.DialogResult.OK AndAlso ofd.FileName.Length > 1 Then
                For Each c As Control In _optionsPanel.Controls
                    If c.Name = "download_folder" Then : CType(c, TextBox).Text = ofd.FileName : Exit For : End If
                Next
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

#End Region

End Class
