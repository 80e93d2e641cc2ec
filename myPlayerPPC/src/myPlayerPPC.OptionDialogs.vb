' Lets the user change settings through touch-friendly text boxes. Clicking one of these text
' boxes, or a picture box whose Tag holds one, opens a TextBoxList picker filled from the text
' box's Tag list. The chosen text is then mapped back onto ComboBoxes found by Name in
' _optionsPanel, _streamPanel or _accountPanel. When the choice is an application path, an
' open-file dialog may be shown, the path is checked with File.Exists, and a text box named
' "label_badpath" is shown or hidden to match. optionClick uses the _processingOptionClick flag to
' drop re-entrant clicks and ends by moving focus to _invisibleTextBox, while formatOptionTextBox
' splits chosen paths onto two lines for display.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO


Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form



    'opens a file dialog and puts the chosen path into the options panel
    Private Sub showOpenFileDialog(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Any exception, including one raised by the dialog, is reported through showError and is
        ' not passed back to the event source.
        Try
            'build the open file dialog and configure for .exe
            Dim ofd As New OFDlg.OpenFileDialogEx.OpenFileDialogEx
            ofd.Filter = "*.exe"
            ofd.initOFDlg("Select an application", True)

            ' A cancelled dialog or an empty file name leaves every control untouched.
            If ofd.ShowDialog = DialogResult.OK AndAlso ofd.FileName <> "" Then
                'loop over all (important) elements and check which one holds the command line
                For Each c As Control In _optionsPanel.Controls
                    ' Only the first control with either name is updated, because Exit For ends
                    ' the scan in both branches.
                    If c.Name = "cmdline" Then
                        'the associated element is a textbox
                        Dim ca As TextBox = c
                        ca.Text = ofd.FileName
                        'stop the loop
                        Exit For
                    ElseIf c.Name = "cmdlinecombo_VGA" Then
                        'the associated element is the VGA field for the combobox
                        c.Text = ofd.FileName

                        ' test if the file exists
                        Dim filename As String = ofd.FileName
                        ' A second scan of the same panel finds the bad-path text box, which
                        ' becomes visible only when the chosen file does not exist.
                        For Each cc As Control In _optionsPanel.Controls
                            If TypeOf (cc) Is TextBox Then
                                Dim contrl As TextBox = cc
                                If contrl.Name = "label_badpath" Then
                                    contrl.Visible = Not IO.File.Exists(filename)
                                    ' There is no Exit For here, so every text box named
                                    ' label_badpath in the panel gets the message.
                                    contrl.Text = "Application not found with path:" + ControlChars.CrLf + filename + ControlChars.CrLf + ControlChars.CrLf + "Please select an alternative media player or select ""Other ..."" to search your device"

                                End If
                            End If
                        Next

                        'stop the loop
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    'opens a file dialog and returns the chosen path
    Private Function funcOpenFileDialog() As Object
        ' Starting at "" means that both a cancelled dialog and an exception return an empty
        ' string.
        Dim openedPath As String = ""
        Try
            'build the open file dialog and configure for .exe
            Dim ofd As New OFDlg.OpenFileDialogEx.OpenFileDialogEx
            ofd.Filter = "*.exe"
            ofd.initOFDlg("Select an application", True)

            ' Unlike showOpenFileDialog, FileName is not checked here, so a confirmed dialog with
            ' an empty name also returns "".
            If ofd.ShowDialog = DialogResult.OK Then
                openedPath = ofd.FileName
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
        Return openedPath
    End Function

    'edit field pressed - put up the selection list

    Private Sub optionClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A click that arrives while an earlier click is still being handled returns at once; the
        ' flag is reset only at the end of this method.
        If (_processingOptionClick) Then
            Return
        End If
        _processingOptionClick = True

        Dim cs As New TextBoxList
        ' The picker's title is the application name.
        cs.Text = _applicationName

        ' Starting with an empty list means a sender with no Tag list gives an empty picker with
        ' centred text.
        Dim excludes As New ArrayList

        'get the excludes list from the attached object (tag) into the arraylist named excludes
        Dim tb As TextBox = Nothing

        ' The option list always comes from the text box's Tag, either on the clicked text box or
        ' on the text box stored in a picture box's Tag; assigning Tag to excludes needs it to be
        ' an ArrayList.
        If TypeOf (sender) Is TextBox Then
            tb = CType(sender, TextBox)

            If tb.Tag IsNot Nothing Then
                excludes = tb.Tag
            End If
        ElseIf TypeOf (sender) Is PictureBox Then
            Dim pb As PictureBox = CType(sender, PictureBox)
            If pb.Tag IsNot Nothing Then
                If TypeOf (pb.Tag) Is TextBox Then

                    tb = pb.Tag
                    If tb.Tag IsNot Nothing Then
                        excludes = tb.Tag
                    End If
                End If
            End If
        End If

        ' Disabled text boxes, such as those turned off by the default-association choice, open no
        ' picker; the dispose and focus steps below still run.
        If Not tb Is Nothing AndAlso tb.Enabled Then
            'decide if the text should be LHS or center
            Dim LHS As HorizontalAlignment = HorizontalAlignment.Center
            ' When the first entry contains a backslash the list holds paths and is left aligned;
            ' for example "\Windows\x.exe" gives Left, while "Load streams ..." stays Center.
            If excludes.Count > 0 AndAlso excludes(0).ToString().IndexOf("\") > -1 Then
                LHS = HorizontalAlignment.Left
            End If
            ' fontSize, scaleX and scaleY are passed so the picker scales with the form.
            cs.initDialog(excludes, fontSize, scaleX, scaleY, _assemblyName, LHS)

            'Change the location only for the access field
            If tb.Name = "combo_access_VGA" Then
                ' Design coordinates are multiplied by the scale factors; with scaleX = scaleY = 2
                ' the picker opens at (28, 154).
                cs.Location = New Drawing.Point(14 * scaleX, 77 * scaleY)
            End If

            cs.ShowDialog()

            'if user didn't pick other update the text with what they chose
            If (cs.selectedTextValue <> " Other ..." Or tb.Name = "combo_cmdline_VGA" Or tb.Name = "cmdlinecombo_VGA") Then
                tb.Text = cs.selectedTextValue
            End If

            'update the combobox that belongs to the chosen text
            Select Case tb.Text
                ' Every other text box except the invisible focus target and the bad-path label is
                ' disabled, and playerpref is set to index 0.
                Case "Load streams with default association"
                    For Each c As Control In _optionsPanel.Controls
                        If TypeOf (c) Is TextBox Then
                            Dim ca As TextBox = c
                            If Not ca Is tb And Not ca.Name = "invisibletext_VGA" And Not ca.Name = "label_badpath" Then
                                ca.Enabled = False
                            End If
                        ElseIf c.Name = "playerpref" Then
                            Dim cc As ComboBox = c
                            cc.SelectedIndex = 0
                        End If
                    Next
                ' If the clicked box is playerpref_VGA, the other text boxes are enabled again;
                ' the stored path is read from cmdlinecombo_VGA, with the line breaks added by
                ' formatOptionTextBox removed.
                Case "Load streams with specified application"
                    Dim filename As String = ""
                    For Each c As Control In _optionsPanel.Controls
                        If TypeOf (c) Is TextBox Then
                            Dim ca As TextBox = c
                            If tb.Name = "playerpref_VGA" Then
                                If Not ca Is tb And Not ca.Name = "invisibletext_VGA" Then
                                    ca.Enabled = True
                                End If
                            End If
                            If ca.Name = "cmdlinecombo_VGA" Then
                                filename = ca.Text.Replace(ControlChars.CrLf, "")

                                If filename.IndexOf(" [") > -1 Then
                                    ' Any " [" suffix is cut off; for example "\Windows\app.exe
                                    ' [x]" becomes "\Windows\app.exe".
                                    filename = filename.Substring(0, filename.IndexOf(" ["))
                                End If

                            End If
                        ElseIf c.Name = "playerpref" Then
                            Dim cc As ComboBox = c
                            cc.SelectedIndex = 1
                        End If
                    Next
                    ' The raw pick is tested here, and " Other ..." opens the file dialog, which
                    ' writes the chosen path straight into the panel.
                    If cs.selectedTextValue = " Other ..." Then
                        'start off the selection of another application
                        showOpenFileDialog(sender, e)
                    Else
                        ' test if the file exists
                        For Each c As Control In _optionsPanel.Controls
                            If TypeOf (c) Is TextBox Then
                                Dim ca As TextBox = c
                                If ca.Name = "label_badpath" Then
                                    ' If no cmdlinecombo_VGA box exists, filename stays "",
                                    ' File.Exists returns False and the label is shown.
                                    ca.Visible = Not IO.File.Exists(filename)
                                    ca.Text = "Application not found with path:" + ControlChars.CrLf + filename + ControlChars.CrLf
                                    ' An extra blank line is added only when the label sits
                                    ' directly in _optionsPanel.
                                    If ca.Parent Is _optionsPanel Then
                                        ca.Text = ca.Text + ControlChars.CrLf
                                    End If
                                    ca.Text = ca.Text + ControlChars.CrLf + "Please select an alternative media player or select ""Other ..."" to search your device"

                                End If
                            End If
                        Next
                    End If
                ' Both access choices reset stream_setting to index 0.
                Case "Accessing the media streams directly", "Streaming via the myPlayer server"

                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "stream_setting" Then
                            Dim d As ComboBox = c
                            d.SelectedIndex = 0
                            Exit For
                        End If
                    Next
                Case "    500,000 KB (£1.00)     4 hours of iPlayer", _
                    "    750,000 KB (£1.50)     6 hours of iPlayer", _
                    "   1,000,000 KB (£1.95)   8 hours of iPlayer", _
                    "  1,500,000 KB (£2.75)   12 hours of iPlayer", _
                    "  2,000,000 KB (£3.50)   16 hours of iPlayer"
                    ' Credit entries update a combo in _accountPanel rather than the options
                    ' panel.
                    For Each c As Control In _accountPanel.Controls
                        If c.Name = "combo_credit" Then
                            Dim d As ComboBox = c
                            ' The space before each hour count keeps the tests from overlapping;
                            ' for example " 6 hours" does not match the 16-hour entry, because "1"
                            ' comes before the 6, so the order of the tests does not matter.
                            If tb.Text.IndexOf(" 4 hours of iPlayer") > -1 Then
                                d.SelectedIndex = 0
                            ElseIf tb.Text.IndexOf(" 6 hours of iPlayer") > -1 Then
                                d.SelectedIndex = 1
                            ElseIf tb.Text.IndexOf(" 8 hours of iPlayer") > -1 Then
                                d.SelectedIndex = 2
                            ElseIf tb.Text.IndexOf(" 12 hours of iPlayer") > -1 Then
                                d.SelectedIndex = 3
                            ElseIf tb.Text.IndexOf(" 16 hours of iPlayer") > -1 Then
                                d.SelectedIndex = 4
                            End If
                            Exit For
                        End If
                    Next
                ' Low quality maps to index 1 and standard quality to index 0.
                Case "Stream (direct access): Low quality", _
                    "Stream (direct access): Standard quality"
                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "StreamQuality" Then
                            Dim d As ComboBox = c
                            If tb.Text = "Stream (direct access): Low quality" Then
                                d.SelectedIndex = 1
                            Else
                                d.SelectedIndex = 0
                            End If
                            Exit For
                        End If
                    Next
                ' Low maps to 1, high to 2, and any other text, meaning standard, to 0.
                Case "  Stream (via server):  Low quality", _
                    "Stream (via server): Standard quality", _
                    "  Stream (via server):  High quality"
                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "StreamQualityServer" Then
                            Dim d As ComboBox = c
                            If tb.Text = "  Stream (via server):  Low quality" Then
                                d.SelectedIndex = 1
                            ElseIf tb.Text = "  Stream (via server):  High quality" Then
                                d.SelectedIndex = 2
                            Else
                                d.SelectedIndex = 0
                            End If
                            Exit For
                        End If
                    Next
                Case "      Live Digital TV:      High quality", _
                     "      Live Digital TV:      Low quality", _
                     "  Live Digital TV:   Standard quality"
                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "StreamQualityDTV" Then
                            Dim d As ComboBox = c
                            If tb.Text = "      Live Digital TV:      Low quality" Then
                                d.SelectedIndex = 1
                            ElseIf tb.Text = "      Live Digital TV:      High quality" Then
                                d.SelectedIndex = 2
                            Else
                                d.SelectedIndex = 0
                            End If
                            Exit For
                        End If
                    Next
                ' Thumbnail indices differ from the stream ones: standard maps to 1, high to 2,
                ' and low (the default) to 0.
                Case " Episode thumbnails:   Low quality (default)", _
                     "Episode thumbnails: Standard quality", _
                     " Episode thumbnails:  High quality"
                    For Each c As Control In _optionsPanel.Controls
                        If c.Name = "ImageQuality" Then
                            Dim d As ComboBox = c
                            If tb.Text = "Episode thumbnails: Standard quality" Then
                                d.SelectedIndex = 1
                            ElseIf tb.Text = " Episode thumbnails:  High quality" Then
                                d.SelectedIndex = 2
                            Else
                                d.SelectedIndex = 0
                            End If
                            Exit For
                        End If
                    Next
                ' Any text not listed above comes here, and the branch taken depends on which text
                ' box was clicked.
                Case Else
                    'default for different media players
                    If tb.Name = "cmdlinecombo_VGA" Then

                        For Each c As Control In _optionsPanel.Controls
                            If c.Name = "cmdlinecombo" Then
                                Dim d As ComboBox = c
                                Dim mod_option As String = ""

                                'scan for what has been chosen
                                If tb.Text.IndexOf("CorePlayer") > -1 Then
                                    ' The two named players take the fixed indices 0 and 1; the >
                                    ' 1 tests below treat any higher index as a custom path.
                                    d.SelectedIndex = 0
                                    mod_option = d.Items.Item(d.SelectedIndex)
                                ElseIf tb.Text.IndexOf("GSPlayer") > -1 Then
                                    d.SelectedIndex = 1
                                    mod_option = d.Items.Item(d.SelectedIndex)
                                ElseIf tb.Text.IndexOf("Other ...") > -1 Then
                                    ' Choosing Other selects the "Other ..." entry, without a
                                    ' leading space, and takes the path from the file dialog, so a
                                    ' cancel gives "".
                                    d.SelectedIndex = d.Items.IndexOf("Other ...")
                                    mod_option = funcOpenFileDialog()
                                Else
                                    ' Otherwise the text itself, without line breaks, is the
                                    ' entry; if it is not in the list IndexOf gives -1 and the
                                    ' selection is cleared.
                                    mod_option = tb.Text.Replace(ControlChars.CrLf, "")
                                    d.SelectedIndex = d.Items.IndexOf(mod_option)
                                End If

                                ' An empty mod_option means the file dialog was cancelled or
                                ' failed.
                                If mod_option <> "" Then
                                    Dim filename As String = mod_option

                                    If filename.IndexOf(" [") > -1 Then
                                        filename = filename.Substring(0, filename.IndexOf(" ["))
                                    End If

                                    ' test if the file exists
                                    For Each cc As Control In _optionsPanel.Controls
                                        If TypeOf (cc) Is TextBox Then
                                            Dim contrl As TextBox = cc
                                            If contrl.Name = "label_badpath" Then
                                                contrl.Visible = Not IO.File.Exists(filename)
                                                ' The message shows mod_option with any " [" suffix,
                                                ' while the existence check uses the stripped
                                                ' filename.
                                                contrl.Text = "Application not found with path:" + ControlChars.CrLf + mod_option + ControlChars.CrLf
                                                If contrl.Parent Is _optionsPanel Then
                                                    contrl.Text = contrl.Text + ControlChars.CrLf
                                                End If
                                                contrl.Text = contrl.Text + ControlChars.CrLf + "Please select an alternative media player or select ""Other ..."" to search your device"
                                                Exit For
                                            End If
                                        End If
                                    Next

                                    ' A custom path, sitting above the two built-in entries, is
                                    ' added only once because Contains blocks duplicates.
                                    If d.SelectedIndex > 1 AndAlso Not d.Items.Contains(mod_option) Then
                                        d.Items.Add(mod_option)
                                    End If

                                    'the text must be changed because the change has not effected the combobox text change - likely just a toolkit problem
                                    d.SelectedIndex = d.Items.IndexOf(mod_option)

                                    ' The display text is split over two lines; for example
                                    ' "\Program Files\X\x.exe" becomes "\Program Files", CrLf,
                                    ' "\X\x.exe".
                                    tb.Text = formatOptionTextBox(mod_option)

                                Else
                                    ' On cancel with a custom entry selected, the combo goes back
                                    ' to index 0 with its two-line default path; at index 0 or 1
                                    ' the text is left as it was.
                                    If d.SelectedIndex > 1 Then
                                        d.SelectedIndex = 0
                                        tb.Text = "\Program Files" + ControlChars.CrLf + "\CorePlayer\player.exe"
                                    End If
                                End If

                            End If
                        Next
                    ElseIf tb.Name = "combo_type_VGA" Then
                        For Each c As Control In _streamPanel.Controls
                            If c.Name = "combo_type" Then
                                Dim d As ComboBox = c
                                ' The index is found by exact text, and text not in the list gives
                                ' -1, meaning no selection.
                                d.SelectedIndex = d.Items.IndexOf(tb.Text)
                                Exit For
                            End If
                        Next
                    ElseIf tb.Name = "combo_cmdline_VGA" Then
                        ' Line breaks are removed so the value compares correctly with " Other
                        ' ..." and with the list entries.
                        Dim returnvalue As String = cs.selectedTextValue.Replace(ControlChars.CrLf, "")
                        'start off the selection of another application
                        If returnvalue = " Other ..." Then
                            returnvalue = funcOpenFileDialog()
                        End If
                        If returnvalue <> "" Then
                            Dim filename As String = returnvalue

                            If filename.IndexOf(" [") > -1 Then
                                filename = filename.Substring(0, filename.IndexOf(" ["))
                            End If

                            ' test if the file exists
                            For Each c As Control In _streamPanel.Controls
                                If TypeOf (c) Is TextBox Then
                                    Dim ca As TextBox = c
                                    If ca.Name = "label_badpath" Then
                                        ca.Visible = Not IO.File.Exists(filename)
                                        ' The check and the message work the same way as for
                                        ' cmdlinecombo_VGA, but they scan _streamPanel.
                                        ca.Text = "Application not found with path:" + ControlChars.CrLf + returnvalue + ControlChars.CrLf
                                        If ca.Parent Is _optionsPanel Then
                                            ca.Text = ca.Text + ControlChars.CrLf
                                        End If
                                        ca.Text = ca.Text + ControlChars.CrLf + "Please select an alternative media player or select ""Other ..."" to search your device"
                                    End If
                                ElseIf c.Name = "combo_cmdline" Then
                                    Dim d As ComboBox = c

                                    ' Only a path that came from the file dialog is appended; an
                                    ' existing entry is just selected.
                                    If cs.selectedTextValue = " Other ..." Then
                                        If Not d.Items.Contains(returnvalue) Then
                                            d.Items.Add(returnvalue)
                                        End If
                                    End If
                                    ' Clearing the selection first makes the next assignment a
                                    ' real change whenever the value is in the list, so
                                    ' SelectedIndexChanged fires even when the same entry is
                                    ' picked again.
                                    d.SelectedIndex = -1
                                    d.SelectedIndex = d.Items.IndexOf(returnvalue)
                                End If
                            Next
                        End If
                    ElseIf tb.Name = "combo_access_VGA" Then
                        'we have to sort out WM_MMS and CMD Combo boxes here because otherwise you can't pick it from the option dialog
                        For Each c As Control In _streamPanel.Controls
                            If c.Name = "combo_access" Then
                                Dim d As ComboBox = c
                                ' Any text containing the server-streaming phrase maps to 1, and
                                ' everything else maps to 0.
                                If tb.Text.IndexOf("Stream via the myPlayer media server") > -1 Then
                                    d.SelectedIndex = 1
                                Else
                                    d.SelectedIndex = 0
                                End If
                                Exit For
                            End If
                        Next
                    ElseIf tb.Name = "combo_swf_VGA" Then
                        For Each c As Control In _streamPanel.Controls
                            If c.Name = "combo_swf" Then
                                Dim d As ComboBox = c
                                ' Landscape maps to 1, wide landscape to 2, and any other text to
                                ' 0.
                                If tb.Text = "Flash Orientation: Landscape" Then
                                    d.SelectedIndex = 1
                                ElseIf tb.Text = "Flash Orientation: Landscape (wide)" Then
                                    d.SelectedIndex = 2
                                Else
                                    d.SelectedIndex = 0
                                End If
                                Exit For
                            End If
                        Next
                    End If
            End Select
        End If
        ' The picker is disposed on every path after the guard, including when no text box was
        ' found.
        cs.Dispose()
        'this kludge takes the focus off the VGA textbox to reduce the repeats
        If _invisibleTextBox IsNot Nothing Then
            ' Moving focus away from the clicked text box stops the same box from firing again
            ' straight away.
            _invisibleTextBox.Focus()
        End If
        ' Clearing the flag lets the next click be processed.
        _processingOptionClick = False
    End Sub

    ''' <summary>
    ''' Inserts a CrLf after the Program Files, Storage Card and Windows folder names so that a path
    ''' shows on two lines, for example "\Storage Card\Apps\p.exe" becomes "\Storage Card", CrLf,
    ''' "\Apps\p.exe". Program Files is left unsplit for the one subfolder tested below. Every
    ''' occurrence is replaced, so a path containing several of these names gets several breaks.
    ''' Callers remove CrLf before using the path, which undoes this.
    ''' </summary>
    Private Function formatOptionTextBox(ByVal mytext As String) As String
        'change the way the path is displayed once it has been chosen in the options dialog for combo_cmdline so that it is 2 lines
        If mytext.IndexOf("Program Files\Pocket Player") = -1 Then
            mytext = mytext.Replace("Program Files\", "Program Files" + ControlChars.CrLf + "\")
        End If
        mytext = mytext.Replace("Storage Card\", "Storage Card" + ControlChars.CrLf + "\")
        mytext = mytext.Replace("Windows\", "Windows" + ControlChars.CrLf + "\")
        Return mytext
    End Function


End Class
