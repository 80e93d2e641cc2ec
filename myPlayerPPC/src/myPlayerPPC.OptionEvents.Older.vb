Imports System.IO
Imports System.Runtime.InteropServices
Imports dvcmpt

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared handler for list boxes and combo boxes on the options and stream panels: it branches
    ''' on the sender's type, then on the combo's Name. clickUpdateCredit and this method's own tail
    ''' also call it directly with e set to Nothing. That is how a credit refresh is requested: the
    ''' credit labels are only fetched and rewritten when e is Nothing, so an ordinary user
    ''' selection never triggers getCredit.
    ''' </summary>
    Private Sub selectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            Dim c As Windows.Forms.Control
            Dim specialComboFlash As ComboBox = Nothing
            Dim credit_value As String = ""
            Dim sessioncredit_value As String = ""

            ' Selecting an item in one list box clears the selection in every other list box on
            ' the options panel, so at most one list has a selection. If the cleared boxes raise
            ' this handler again, their index is then -1, so this branch does nothing further.
            If TypeOf sender Is ListBox Then

                If CType(sender, ListBox).SelectedIndex > -1 Then
                    For Each c In _optionsPanel.Controls
                        ' VB's And evaluates both sides; both are plain type and reference tests,
                        ' so nothing depends on short-circuiting here.
                        If TypeOf c Is ListBox And Not c Is sender Then
                            CType(c, ListBox).SelectedIndex = -1
                        End If
                    Next
                End If

            ElseIf TypeOf sender Is ComboBox Then

                Dim cbox As ComboBox = CType(sender, ComboBox)

                ' For stream_setting, index 1 is remembered in specialComboFlash for the credit
                ' retry at the end of the method. Only index 1 together with a direct call (e
                ' Nothing) fetches fresh credit values.
                If cbox.Name = "stream_setting" Then

                    If cbox.SelectedIndex = 1 Then specialComboFlash = cbox

                    If cbox.SelectedIndex = 1 And e Is Nothing Then

                        ' update credit value
                        Dim temp_kb_string As String = getCredit("", False)
                        ' A reply containing "unavailable" puts that word in both labels.
                        ' Otherwise the text is split at the first "|": for "1500|200", "1500" and
                        ' "200" each pass through formatKiloBytes and get " KB" appended. A reply
                        ' with no "|" leaves both values empty, so the direct call blanks the two
                        ' labels.
                        If temp_kb_string.IndexOf("unavailable") = -1 Then
                            If temp_kb_string.IndexOf("|") > -1 Then
                                credit_value = formatKiloBytes(temp_kb_string.Substring(0, temp_kb_string.IndexOf("|"))) & " KB"
                                sessioncredit_value = formatKiloBytes(temp_kb_string.Substring(temp_kb_string.IndexOf("|") + 1)) & " KB"
                            End If
                        Else
                            credit_value = "unavailable"
                            sessioncredit_value = "unavailable"
                        End If

                    End If

                    ' Only controls with a Tag are touched, and the Tag decides at which
                    ' stream_setting index the control shows. A Label tag shows it at index 2. A
                    ' ComboBox tag shows it at index 1 and always re-enables it. The string "vlc"
                    ' shows it at index 2. Any other string is parsed as the index at which the
                    ' control is visible.
                    For Each c In _optionsPanel.Controls
                        If Not c.Tag Is Nothing Then
                            ' Credit labels are rewritten only on a direct call. A user-driven
                            ' change leaves whatever they held, including the "[updating ...]"
                            ' placeholder that the retry check below looks for.
                            If TypeOf c Is Label And e Is Nothing Then
                                If c.Name = "credit_remaining" Then
                                    c.Text = credit_value
                                End If
                                If c.Name = "session_credit" Then
                                    c.Text = sessioncredit_value
                                End If
                            End If

                            If TypeOf c.Tag Is Label Then
                                If cbox.SelectedIndex = 2 Then
                                    c.Visible = True
                                Else
                                    c.Visible = False
                                End If
                            ElseIf TypeOf c.Tag Is ComboBox Then
                                If cbox.SelectedIndex = 1 Then
                                    c.Visible = True
                                Else
                                    c.Visible = False
                                End If
                                c.Enabled = True
                            ElseIf TypeOf c.Tag Is String Then
                                If c.Tag.ToString = "vlc" Then
                                    If cbox.SelectedIndex = 2 Then
                                        c.Visible = True
                                    Else
                                        c.Visible = False
                                    End If
                                ElseIf cbox.SelectedIndex = Integer.Parse(c.Tag.ToString) Then
                                    c.Visible = True
                                Else
                                    c.Visible = False
                                End If
                            End If
                        End If
                    Next

                    ' Re-enables the combo, which clickUpdateCredit and the retry path disable
                    ' before the blocking credit fetch.
                    cbox.Enabled = True

                ElseIf cbox.Name = "playerpref" And scaleX = 1 Then

                    ' At index 1 with _applicationName "myPlayer", the command line boxes, the
                    ' command line combo and the args label are hidden and the manage button is
                    ' shown. At index 1 with any other application name, those inputs are shown
                    ' and enabled. Any other index shows them disabled and hides the manage
                    ' button.
                    Dim playerCombo As ComboBox = Nothing
                    For Each c In _optionsPanel.Controls
                        If c.Name = "cmdline" Or c.Name = "cmdlineArgs" Then
                            If cbox.SelectedIndex = 1 Then
                                If _applicationName = "myPlayer" Then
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
                            playerCombo = CType(c, ComboBox)
                            If cbox.SelectedIndex = 1 Then
                                If _applicationName = "myPlayer" Then
                                    playerCombo.Visible = False
                                Else
                                    playerCombo.Enabled = True
                                    playerCombo.Visible = True
                                End If
                            Else
                                playerCombo.Enabled = False
                                playerCombo.Visible = True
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

                    ' Brought forward after the loop so the combo sits on top in the z-order. The
                    ' cmdlinecombo branch below brings the text box forward instead when "Other
                    ' ..." is picked.
                    If Not playerCombo Is Nothing Then playerCombo.BringToFront()

                ElseIf cbox.Name = "cmdlinecombo" Then

                    ' The combo's Tag holds its companion TextBox. "Other ..." clears, shows and
                    ' focuses the box for free typing. Any other item is copied into the
                    ' now-hidden box, so the box always holds the chosen command line.
                    Dim cmdTextBox As TextBox = CType(cbox.Tag, TextBox)
                    If cbox.SelectedItem = "Other ..." Then
                        cmdTextBox.Text = ""
                        cmdTextBox.Visible = True
                        cmdTextBox.BringToFront()
                        cmdTextBox.Focus()
                    Else
                        cmdTextBox.Text = cbox.SelectedItem
                        cmdTextBox.Visible = False
                    End If
                    ' The "ofdlgbutton" button's visibility follows the text box, so it appears
                    ' only while a custom command line is being typed. The loop stops at the first
                    ' control with that name.
                    For Each c In _optionsPanel.Controls
                        If c.Name = "ofdlgbutton" Then
                            CType(c, Button).Visible = cmdTextBox.Visible
                            If cmdTextBox.Visible Then CType(c, Button).BringToFront()
                            Exit For
                        End If
                    Next

                ElseIf cbox.Name = "combo_type" Then

                    ' The type combo's Tag is an ArrayList of three parallel ArrayLists, indexed
                    ' by the type's SelectedIndex. List 0 holds the command line, list 1 the
                    ' arguments and list 2 the access mode ("direct", "myplayer" or "private").
                    ' This branch copies the selected type's three values into the stream panel's
                    ' editors. A SelectedIndex of -1 makes these lookups throw, which the outer
                    ' Catch reports.
                    If Not cbox.Tag Is Nothing Then

                        Dim _arrayList As ArrayList = cbox.Tag
                        Dim text_cmdline As String = CType(_arrayList(0), ArrayList)(cbox.SelectedIndex).ToString
                        Dim text_cmdlineargs As String = CType(_arrayList(1), ArrayList)(cbox.SelectedIndex).ToString
                        Dim text_access As String = CType(_arrayList(2), ArrayList)(cbox.SelectedIndex).ToString

                        For Each c In _streamPanel.Controls

                            If c.Name = "combo_cmdline" Then

                                Dim combo As ComboBox = c
                                Dim compareLine As String = text_cmdline
                                ' Stored entries may carry a " [" suffix, which is cut off before
                                ' prefix-matching against the combo's items. For example,
                                ' "player.exe [x]" becomes "player.exe" and selects the first item
                                ' starting with it. If nothing matches, the selection is left as
                                ' it was.
                                If compareLine.IndexOf(" [") > -1 Then compareLine = compareLine.Substring(0, compareLine.IndexOf(" ["))
                                For i As Integer = 0 To combo.Items.Count - 1
                                    If combo.Items(i).ToString.StartsWith(compareLine) Then
                                        combo.SelectedIndex = i
                                        Exit For
                                    End If
                                Next

                            ElseIf c.Name = "combo_cmdline_VGA" Then

                                CType(c, TextBox).Text = formatOptionTextBox(text_cmdline)

                            ElseIf c.Name = "text_cmdlineargs" Then

                                CType(c, TextBox).Text = text_cmdlineargs

                            ElseIf c.Name = "combo_access" Then

                                ' The access string maps to combo index 0, 1 or 2. Any other value
                                ' leaves the combo's selection unchanged.
                                Select Case text_access
                                    Case "direct"
                                        CType(c, ComboBox).SelectedIndex = 0
                                    Case "myplayer"
                                        CType(c, ComboBox).SelectedIndex = 1
                                    Case "private"
                                        CType(c, ComboBox).SelectedIndex = 2
                                End Select

                            ElseIf c.Name = "combo_access_VGA" Then

                                ' The text-box variant has no separate "private" case, so
                                ' "private" and any unknown value both display the auto-assigned
                                ' wording.
                                Select Case text_access
                                    Case "direct"
                                        CType(c, TextBox).Text = "Access streams of this type directly"
                                    Case "myplayer"
                                        CType(c, TextBox).Text = "Stream via the myPlayer media server *"
                                    Case Else
                                        CType(c, TextBox).Text = "Stream access is auto assigned"
                                End Select

                            ElseIf c.Name = "combo_swf" And scaleX = 1 _
                                Or (c.Name = "combo_swf_VGA" Or c.Name = "pbox_swf_VGA") And scaleX = 2 Then

                                Dim visible As Boolean = False
                                If cbox.SelectedIndex > -1 Then visible = cbox.Items(cbox.SelectedIndex).ToString.StartsWith("Flash")

                                If TypeOf c Is ComboBox Then
                                    CType(c, ComboBox).Visible = visible
                                    If visible Then CType(c, ComboBox).BringToFront()
                                ElseIf TypeOf c Is TextBox Then
                                    CType(c, TextBox).Visible = visible
                                    If visible Then CType(c, TextBox).BringToFront()
                                ElseIf TypeOf c Is PictureBox Then
                                    CType(c, PictureBox).Visible = visible
                                    If visible Then CType(c, PictureBox).BringToFront()
                                End If
                            End If

                        Next

                    End If

                ElseIf cbox.Name = "combo_cmdline" Then

                    ' The combo's Tag is the type combo, whose own Tag is the three-list
                    ' ArrayList. Both must be set, or the change is ignored.
                    If Not cbox.Tag Is Nothing Then

                        Dim combo As ComboBox = CType(cbox.Tag, ComboBox)
                        If Not combo.Tag Is Nothing Then

                            Dim _arrayList As ArrayList = CType(combo.Tag, ArrayList)
                            Dim selected_cmdline As String = cbox.SelectedItem
                            ' "Other ..." asks funcOpenFileDialog for a path. An empty result
                            ' skips every update below, so the stored command line, the option and
                            ' the label stay as they were.
                            If selected_cmdline = "Other ..." Then selected_cmdline = CType(funcOpenFileDialog(), String)
                            If selected_cmdline <> "" Then

                                ' The " [" suffix is stripped before saving, so list 0, the option
                                ' and the label hold only the bare command line.
                                If selected_cmdline.IndexOf(" [") > -1 Then selected_cmdline = selected_cmdline.Substring(0, selected_cmdline.IndexOf(" ["))
                                CType(_arrayList(0), ArrayList)(combo.SelectedIndex) = selected_cmdline

                                ' update options
                                Dim cbtype As String = ""
                                ' The type indexes are fixed as 0 bbc, 1 youtube, 2 rtmp, 3 flash,
                                ' 4 tv, 5 radio and 6 download. The combo_access branch and
                                ' textEntered use the same order, so the type combo's items must
                                ' keep it. An index outside 0 to 6 updates only the ArrayList and
                                ' leaves cbtype empty.
                                Select Case combo.SelectedIndex
                                    Case 0
                                        _options.bbc_cmdline = selected_cmdline
                                        cbtype = "label_bbc"
                                    Case 1
                                        _options.youtube_cmdline = selected_cmdline
                                        cbtype = "label_youtube"
                                    Case 2
                                        _options.rtmp_cmdline = selected_cmdline
                                        cbtype = "label_rtmp"
                                    Case 3
                                        _options.flash_cmdline = selected_cmdline
                                        cbtype = "label_flash"
                                    Case 4
                                        _options.tv_cmdline = selected_cmdline
                                        cbtype = "label_tv"
                                    Case 5
                                        _options.radio_cmdline = selected_cmdline
                                        cbtype = "label_radio"
                                    Case 6
                                        _options.download_cmdline = selected_cmdline
                                        cbtype = "label_download"
                                End Select

                                ' update labels
                                Dim label_postscript As String = ""
                                ' The label marker comes from the type's stored access mode: " *"
                                ' for myplayer, " **" for private and nothing for direct. For
                                ' example, "player.exe" with private shows as "player.exe **".
                                If CType(_arrayList(2), ArrayList)(combo.SelectedIndex).ToString = "myplayer" Then label_postscript = " *"
                                If CType(_arrayList(2), ArrayList)(combo.SelectedIndex).ToString = "private" Then label_postscript = " **"
                                For Each c In _streamPanel.Controls
                                    If c.Name = cbtype Then CType(c, Label).Text = selected_cmdline & label_postscript
                                Next

                            End If

                        End If

                    End If

                ElseIf cbox.Name = "combo_access" Then

                    If Not cbox.Tag Is Nothing Then

                        Dim combo As ComboBox = CType(cbox.Tag, ComboBox)
                        If Not combo.Tag Is Nothing Then

                            Dim _arrayList As ArrayList = CType(combo.Tag, ArrayList)
                            Dim access As String = ""
                            Dim labelText As String = ""
                            ' Index 0 maps to direct with no marker, 1 to myplayer with " *", and
                            ' 2 to private with " **". Index -1 leaves access empty, and that
                            ' empty string is then stored in list 2 and in the option.
                            Select Case cbox.SelectedIndex
                                Case 0
                                    access = "direct"
                                Case 1
                                    access = "myplayer"
                                    labelText = " *"
                                Case 2
                                    access = "private"
                                    labelText = " **"
                            End Select

                            ' update labels
                            CType(_arrayList.Item(2), ArrayList)(combo.SelectedIndex) = access
                            Dim _cbtype As String = ""
                            ' The label text comes from the type's stored command line in list 0,
                            ' not from any combo's text, with the " [" suffix removed before the
                            ' marker is appended.
                            Dim label_labelText As String = CStr(CType(_arrayList.Item(0), ArrayList)(combo.SelectedIndex))
                            If label_labelText.IndexOf(" [") > -1 Then label_labelText = label_labelText.Substring(0, label_labelText.IndexOf(" ["))
                            Select Case combo.SelectedIndex
                                Case 0
                                    _options.bbc_streamSetting = access
                                    _cbtype = "label_bbc"
                                Case 1
                                    _options.youtube_streamSetting = access
                                    _cbtype = "label_youtube"
                                Case 2
                                    _options.rtmp_streamSetting = access
                                    _cbtype = "label_rtmp"
                                Case 3
                                    _options.flash_streamSetting = access
                                    _cbtype = "label_flash"
                                Case 4
                                    _options.tv_streamSetting = access
                                    _cbtype = "label_tv"
                                Case 5
                                    _options.radio_streamSetting = access
                                    _cbtype = "label_radio"
                                Case 6
                                    _options.download_streamSetting = access
                                    _cbtype = "label_download"
                            End Select
                            For Each c In _streamPanel.Controls
                                If c.Name = _cbtype Then CType(c, Label).Text = label_labelText & labelText
                            Next

                        End If

                    End If

                ElseIf cbox.Name = "combo_swf" Then

                    ' Index 2 stores "400_240" and index 1 stores "320_240". Every other index,
                    ' including 0 and -1, stores "180_240".
                    Select Case cbox.SelectedIndex
                        Case 2
                            _options.flash_swf = "400_240"
                        Case 1
                            _options.flash_swf = "320_240"
                        Case Else
                            _options.flash_swf = "180_240"
                    End Select


                End If

            End If

            ' Retry path: after a real user event that left stream_setting at index 1, if any
            ' options-panel control still reads "[updating ...]", the combo is disabled and
            ' pending messages are pumped so it repaints. The method then calls itself directly to
            ' fetch credit, and that pass re-enables the combo. Because the nested call has e
            ' Nothing, it cannot trigger this block again.
            If Not specialComboFlash Is Nothing And Not e Is Nothing Then
                Dim repeatEnabled As Boolean = False
                For Each c In _optionsPanel.Controls
                    If c.Text = "[updating ...]" Then
                        repeatEnabled = True
                        Exit For
                    End If
                Next
                If repeatEnabled Then
                    specialComboFlash.Enabled = False
                    Application.DoEvents()
                    selectedIndexChanged(specialComboFlash, Nothing)
                End If
            End If

        Catch ex As Exception
            ' Any exception from any branch is shown through showError and swallowed, so the rest
            ' of that pass is skipped without reaching the caller.
            showError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the edited arguments for the type selected in the combo held in the text box's Tag.
    ''' The text goes into list 1 of the type combo's ArrayList and into the matching _options
    ''' field, using the same 0 to 6 type order as the command line and access handlers. No Try
    ''' block wraps this method, and a non-TextBox sender fails at the cast.
    ''' </summary>
    Private Sub textEntered(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim tb As TextBox = CType(sender, TextBox)
        If tb.Name = "text_cmdlineargs" Then
            If Not tb.Tag Is Nothing Then
                Dim combo As ComboBox = CType(tb.Tag, ComboBox)
                If Not combo.Tag Is Nothing Then

                    Dim _arrayList As ArrayList = CType(combo.Tag, ArrayList)
                    CType(_arrayList.Item(1), ArrayList)(combo.SelectedIndex) = tb.Text

                    ' update options
                    Select Case combo.SelectedIndex
                        Case 0
                            _options.bbc_cmdlineArgs = tb.Text
                        Case 1
                            _options.youtube_cmdlineArgs = tb.Text
                        Case 2
                            _options.rtmp_cmdlineArgs = tb.Text
                        Case 3
                            _options.flash_cmdlineArgs = tb.Text
                        Case 4
                            _options.tv_cmdlineArgs = tb.Text
                        Case 5
                            _options.radio_cmdlineArgs = tb.Text
                        Case 6
                            _options.download_cmdlineArgs = tb.Text
                    End Select

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The button's Tag holds the stream_setting combo. Both are disabled and both credit labels
    ''' show "[updating ...]". DoEvents lets that placeholder paint before the direct call, which
    ''' blocks in getCredit. The button is itself tagged with a ComboBox, so when it is in the
    ''' options panel, the tagged-control loop in selectedIndexChanged re-enables it.
    ''' </summary>
    Private Sub clickUpdateCredit(ByVal sender As Object, ByVal e As System.EventArgs)

        If TypeOf sender Is Button Then
            Dim bt As Button = CType(sender, Button)
            If Not bt.Tag Is Nothing Then
                If TypeOf bt.Tag Is ComboBox Then
                    Dim combo As ComboBox = CType(bt.Tag, ComboBox)
                    combo.Enabled = False
                    CType(sender, Button).Enabled = False
                    For Each c As Windows.Forms.Control In _optionsPanel.Controls
                        If c.Name = "credit_remaining" Then c.Text = "[updating ...]"
                        If c.Name = "session_credit" Then c.Text = "[updating ...]"
                    Next
                    Application.DoEvents()
                    selectedIndexChanged(combo, Nothing)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens links and runs update actions depending on what was clicked. Whatever the sender,
    ''' aThread's terminate flag is set first when that object exists.
    ''' </summary>
    Private Sub clickAboutLink(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            If Not aThread Is Nothing Then aThread.terminate = True

            If TypeOf sender Is TextBox Then

                hideFocus(sender, e)
                Dim tb As TextBox = CType(sender, TextBox)
                ' The Tag string is passed to the shell, which opens it with its associated
                ' handler. An empty Tag does nothing. A Tag of Nothing throws at ToString, and the
                ' Catch below reports it.
                If tb.Tag.ToString <> "" Then
                    Dim aProcess As New Process
                    aProcess.StartInfo.UseShellExecute = True
                    aProcess.StartInfo.FileName = tb.Tag.ToString
                    aProcess.Start()
                End If

            ElseIf TypeOf sender Is PictureBox Then

                Dim pb As PictureBox = CType(sender, PictureBox)
                If pb.Tag.ToString <> "" Then
                    Dim aProcess As New Process
                    aProcess.StartInfo.UseShellExecute = True
                    aProcess.StartInfo.FileName = pb.Tag.ToString
                    aProcess.Start()
                End If

            ElseIf TypeOf sender Is MenuItem Then

                Dim MenuItem As MenuItem = CType(sender, MenuItem)
                ' Only the menu item captioned exactly "Help" does anything. It opens the support
                ' page with the application name and version appended as query values.
                If MenuItem.Text = "Help" Then
                    Dim aProcess As New Process
                    aProcess.StartInfo.UseShellExecute = True
                    aProcess.StartInfo.FileName = "http://www.vendor.example/myPlayer/support.aspx?app=" + _applicationName + "&ver=" + _version
                    aProcess.Start()
                End If


            ElseIf TypeOf sender Is Button Then

                Dim bt As Button = CType(sender, Button)
                Dim aProcess As New Process
                aProcess.StartInfo.UseShellExecute = True
                Select Case bt.Text
                    ' The case is compared against a caption built from _applicationName and
                    ' _latestVersion at click time. The button's text must equal that composed
                    ' string exactly, or no download happens.
                    Case "Download " + _applicationName + " " + _latestVersion
                        Dim wr As Net.HttpWebRequest = Nothing
                        Dim wresp As Net.HttpWebResponse = Nothing
                        Dim strm As Stream = Nothing
                        Dim fstream As FileStream = Nothing
                        Dim originalButtonText As String = bt.Text
                        Try
                            ' The package is streamed to a file named after the application with a
                            ' ".cab" extension, and the file is created or overwritten. The button
                            ' caption shows progress while the transfer runs.
                            wr = CType(Net.WebRequest.Create("http://www.vendor.example/myPlayer/" + _applicationName + ".cab"), Net.HttpWebRequest)
                            wresp = CType(wr.GetResponse(), Net.HttpWebResponse)
                            strm = wresp.GetResponseStream()
                            fstream = New FileStream(_applicationName & ".cab", FileMode.Create, FileAccess.Write)
                            ' The VB array bound is the upper index, so this buffer holds
                            ' 2,000,001 bytes. bytesPerRead never changes, so the loop ends only
                            ' when Read returns 0.
                            Dim Buffer As Byte() = New Byte(2000000) {}  ' read up to 2MB at a time
                            Dim bytesPerRead As Integer = Buffer.Length, byteReceivedCounter As Integer = 0, read As Integer
                            While bytesPerRead > 0
                                read = strm.Read(Buffer, 0, bytesPerRead)
                                If read = 0 Then Exit While
                                fstream.Write(Buffer, 0, read)
                                byteReceivedCounter = byteReceivedCounter + read
                                ' Percent is the running byte count over ContentLength, rounded
                                ' up. For example, 500,000 of 1,200,000 bytes gives 41.67, shown
                                ' as "Downloading ... 42%". When the server gives no positive
                                ' length, the caption stays as it was until the final 100%.
                                ' DoEvents repaints the button and processes other pending input
                                ' while the download runs.
                                If wresp.ContentLength > 0 Then bt.Text = "Downloading ... " & CStr(Math.Ceiling(CDbl(byteReceivedCounter) / CDbl(wresp.ContentLength) * 100)) & "%"
                                bt.Invalidate()
                                Application.DoEvents()
                            End While
                            bt.Text = "Downloading ... 100%"
                            bt.Invalidate()
                            Application.DoEvents()
                            strm.Close()
                            wresp.Close()
                            fstream.Close()
                            ' The file name is set only after the whole transfer succeeds. On an
                            ' exception it stays empty, so nothing is launched and the form stays
                            ' open.
                            aProcess.StartInfo.FileName = _applicationName & ".cab"
                        Catch ex As Exception
                            showError(ex.ToString)
                        Finally
                            ' The streams may already have been closed in the Try block; closing
                            ' them again here covers the failure path. The original caption is
                            ' restored either way.
                            If Not fstream Is Nothing Then fstream.Close()
                            If Not strm Is Nothing Then strm.Close()
                            If Not wresp Is Nothing Then wresp.Close()
                            bt.Text = originalButtonText
                        End Try
                    Case "Update with AppToDate"
                        ' The updater executable in the Windows folder is launched only if it
                        ' exists there. Otherwise this click does nothing.
                        If System.IO.File.Exists("\Windows\AppToDate.exe") Then
                            aProcess.StartInfo.FileName = "\Windows\AppToDate.exe"
                        End If
                End Select

                ' A process starts only when one of the button cases set a file name. After
                ' launching either the downloaded cab or the updater, the form closes itself.
                If aProcess.StartInfo.FileName <> "" Then
                    aProcess.Start()
                    If aProcess.StartInfo.FileName = "\Windows\AppToDate.exe" _
                        Or aProcess.StartInfo.FileName = _applicationName & ".cab" Then
                        Me.Close()
                    End If
                End If

            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

    Private Sub showSelectFolderDialog(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            ' The folder picker is an OpenFileDialogEx configured by its Filter and by initOFDlg,
            ' with the title "Select a folder".
            Dim ofdialogex As New OFDlg.OpenFileDialogEx.OpenFileDialogEx
            ofdialogex.Filter = "_hide.files_"
            ofdialogex.initOFDlg("Select a folder", False)

            If ofdialogex.ShowDialog = DialogResult.OK Then
                ' The selection is copied into the first options-panel control named
                ' "download_folder" only on OK and only when the name is longer than one
                ' character. This excludes empty and single-character results such as a bare "\".
                If ofdialogex.FileName.Length > 1 Then
                    For Each c As Windows.Forms.Control In _optionsPanel.Controls
                        If c.Name = "download_folder" Then
                            CType(c, TextBox).Text = ofdialogex.FileName
                            Exit For
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

End Class
