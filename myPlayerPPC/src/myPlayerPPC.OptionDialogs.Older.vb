Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Collections


Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    '****************************************************
    ' Shows the OpenFileDialogEx control
    '****************************************************
    Private Sub showOpenFileDialog(ByVal sender As Object, ByVal e As EventArgs)
        ' Any failure in the dialog or the control updates is shown through showError with the
        ' full exception text rather than passed to the caller.
        Try
            Dim fileDialog As New OFDlg.OpenFileDialogEx.OpenFileDialogEx
            ' Only executables are offered, because the chosen file is used as the player
            ' application path.
            fileDialog.Filter = "*.exe"
            fileDialog.initOFDlg("Select an application", True)

            If fileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' An empty file name leaves every control unchanged.
                If fileDialog.FileName <> "" Then
                    ' The first of the two target controls found in the panel's control order gets
                    ' the path, and the loop ends there.
                    For Each C As Control In _optionsPanel.Controls
                        If C.Name = "cmdline" Then
                            ' Plain path box: the path is written as chosen, with no line breaking
                            ' and no check that the file exists.
                            CType(C, TextBox).Text = fileDialog.FileName
                            Exit For
                        ElseIf C.Name = "cmdlinecombo_VGA" Then
                            ' The option box gets the path unformatted, so it is not split across
                            ' lines the way formatOptionTextBox does it.
                            C.Text = fileDialog.FileName

                            Dim myControl As Control
                            Dim currentPath As String = fileDialog.FileName

                            For Each myControl In _optionsPanel.Controls
                                If TypeOf myControl Is TextBox Then
                                    Dim myTextBox As TextBox = CType(myControl, TextBox)
                                    If myTextBox.Name = "label_badpath" Then
                                        ' The warning is shown only when no file exists at the
                                        ' chosen path, so a path just picked from the dialog
                                        ' normally hides it.
                                        myTextBox.Visible = Not IO.File.Exists(currentPath)
                                        myTextBox.Text = "Application not found with path:" & Chr(13) & Chr(10) & currentPath & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Please select an alternative media player or select ""Other ..."" to search your device"
                                    End If
                                End If
                            Next
                            ' Stops after the first option box so a later "cmdline" control is not
                            ' also overwritten.
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    '****************************************************
    ' Shows the OpenFileDialogEx control
    '****************************************************
    Private Function funcOpenFileDialog()
        ' Starts empty so that a cancelled dialog or a caught error returns "", which callers
        ' treat as "nothing chosen".
        Dim myApp As String = ""
        Try
            Dim fileDialog As New OFDlg.OpenFileDialogEx.OpenFileDialogEx
            fileDialog.Filter = "*.exe"
            fileDialog.initOFDlg("Select an application", True)

            If fileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                myApp = fileDialog.FileName
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try
        Return myApp
    End Function

    ''' <summary>
    ''' Handles a click on an option text box, or on a PictureBox whose Tag points to one. It shows
    ''' the box's choice list, writes the choice into the box, then copies it into the matching
    ''' hidden combo box on the options, account or stream panel, choosing the combo by the option
    ''' text or by the box name. Player path choices also update the "label_badpath" warning and may
    ''' open the file dialog.
    ''' </summary>
    Private Sub optionClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Clicks that arrive while a click is still being handled are ignored, including those
        ' raised while the modal list or file dialog is open.
        If Not _processingOptionClick Then
            _processingOptionClick = True
            Dim myTextBoxList As New TextBoxList
            ' A new list dialog is built for every click, so no selection carries over between
            ' clicks.
            myTextBoxList.Text = _applicationName

            Dim values As New ArrayList
            Dim myOptionTextBox As TextBox = Nothing
            If TypeOf sender Is TextBox Then
                myOptionTextBox = DirectCast(sender, TextBox)
                ' The option box's Tag holds the ArrayList of choices; a box without a Tag shows
                ' an empty list.
                If myOptionTextBox.Tag IsNot Nothing Then values = CType(myOptionTextBox.Tag, ArrayList)
            ElseIf TypeOf sender Is PictureBox Then
                Dim p As PictureBox = CType(sender, PictureBox)
                If p.Tag IsNot Nothing Then
                    ' A PictureBox only acts when its Tag is a TextBox; it then behaves exactly
                    ' like a click on that box.
                    If TypeOf p.Tag Is TextBox Then
                        myOptionTextBox = CType(p.Tag, TextBox)
                        If myOptionTextBox.Tag IsNot Nothing Then values = CType(myOptionTextBox.Tag, ArrayList)
                    End If
                End If
            End If

            ' Disabled option boxes, and senders of any other type, skip straight to the focus
            ' step.
            If myOptionTextBox IsNot Nothing AndAlso myOptionTextBox.Enabled Then
                Dim alignment As HorizontalAlignment = HorizontalAlignment.Center
                ' Lists of paths are left-aligned and other lists centred, judged only by whether
                ' the first value has a backslash.
                If values.Count > 0 AndAlso values(0).ToString.IndexOf("\") > -1 Then alignment = HorizontalAlignment.Left
                myTextBoxList.initDialog(values, fontSize, scaleX, scaleY, _assemblyName, alignment)

                ' Only the access option has a fixed dialog position, scaled by the form factors;
                ' e.g. with scaleX = scaleY = 2 the dialog opens at (28, 154).
                If myOptionTextBox.Name = "combo_access_VGA" Then myTextBoxList.Location = New System.Drawing.Point(14 * scaleX, 77 * scaleY)

                myTextBoxList.ShowDialog()
                ' The " Other ..." entry, with its leading space, is copied into the box only for
                ' the two command-line boxes; any other box keeps its old text, so the Select Case
                ' below still matches that old value.
                If myTextBoxList.selectedTextValue <> " Other ..." Or myOptionTextBox.Name = "combo_cmdline_VGA" Or myOptionTextBox.Name = "cmdlinecombo_VGA" Then
                    myOptionTextBox.Text = myTextBoxList.selectedTextValue
                End If
                ' Case labels must match list entries character for character, including their
                ' leading and inner spaces, or the choice falls to Case Else.
                Select Case myOptionTextBox.Text
                    Case "Load streams with default association"
                        For Each C As Control In _optionsPanel.Controls
                            If TypeOf C Is TextBox Then
                                Dim myTextBox As TextBox = CType(C, TextBox)
                                ' Choosing the default association disables every other option box
                                ' on the panel except the invisible focus box and the path
                                ' warning.
                                If myTextBox IsNot myOptionTextBox And myTextBox.Name <> "invisibletext_VGA" And myTextBox.Name <> "label_badpath" Then myTextBox.Enabled = False
                            ElseIf C.Name = "playerpref" Then
                                ' The hidden player preference is index 0 for the default
                                ' association and 1 for a specified application.
                                CType(C, ComboBox).SelectedIndex = 0
                            End If
                        Next
                    Case "Load streams with specified application"
                        Dim myCmdline As String = ""
                        For Each C As Control In _optionsPanel.Controls
                            If TypeOf C Is TextBox Then
                                Dim myTextBox As TextBox = CType(C, TextBox)
                                ' Other boxes are re-enabled only when the choice came from the
                                ' "playerpref_VGA" box.
                                If myOptionTextBox.Name = "playerpref_VGA" AndAlso myTextBox IsNot myOptionTextBox AndAlso myTextBox.Name <> "invisibletext_VGA" Then myTextBox.Enabled = True
                                If myTextBox.Name = "cmdlinecombo_VGA" Then
                                    ' Rebuilds the single-line path from the option box, e.g.
                                    ' "\Windows" + CRLF + "\app.exe [-x]" becomes
                                    ' "\Windows\app.exe [-x]", then drops everything from " [",
                                    ' leaving "\Windows\app.exe".
                                    myCmdline = myTextBox.Text.Replace(Chr(13) & Chr(10), "")
                                    If myCmdline.IndexOf(" [") > -1 Then
                                        myCmdline = myCmdline.Substring(0, myCmdline.IndexOf(" ["))
                                    End If
                                End If
                            ElseIf C.Name = "playerpref" Then
                                CType(C, ComboBox).SelectedIndex = 1
                            End If
                        Next
                        ' Reached with " Other ..." only because the box kept its old text at the
                        ' copy step; the browse dialog then writes the new path itself.
                        If myTextBoxList.selectedTextValue = " Other ..." Then
                            showOpenFileDialog(sender, e)
                        Else
                            For Each C As Control In _optionsPanel.Controls
                                If TypeOf C Is TextBox Then
                                    Dim myTextBox As TextBox = CType(C, TextBox)
                                    If myTextBox.Name = "label_badpath" Then
                                        ' The warning's visibility tracks whether the current
                                        ' player path exists on the device.
                                        myTextBox.Visible = Not IO.File.Exists(myCmdline)
                                        myTextBox.Text = "Application not found with path:" & Chr(13) & Chr(10) & myCmdline & Chr(13) & Chr(10)
                                        ' The warning has one extra blank line only when it sits
                                        ' directly on the options panel.
                                        If myTextBox.Parent Is _optionsPanel Then myTextBox.Text += Chr(13) & Chr(10)
                                        myTextBox.Text += "Please select an alternative media player or select ""Other ..."" to search your device"
                                    End If
                                End If
                            Next
                        End If
                    ' The stream setting is 0 for direct access and 1 for the server.
                    Case "Accessing the media streams directly", "Streaming via the myPlayer server"
                        For Each C As Control In _optionsPanel.Controls
                            If C.Name = "stream_setting" Then
                                Dim myCombo As ComboBox = CType(C, ComboBox)
                                If myOptionTextBox.Text = "Accessing the media streams directly" Then
                                    myCombo.SelectedIndex = 0
                                Else
                                    myCombo.SelectedIndex = 1
                                End If
                                Exit For
                            End If
                        Next
                    ' Each credit option maps to the account panel's combo in list order, 0 to 4.
                    Case "    500,000 KB (£1.00)     4 hours of iPlayer", "    750,000 KB (£1.50)     6 hours of iPlayer", "   1,000,000 KB (£1.95)   8 hours of iPlayer", "  1,500,000 KB (£2.75)   12 hours of iPlayer", "  2,000,000 KB (£3.50)   16 hours of iPlayer"
                        For Each C As Control In _accountPanel.Controls
                            If C.Name = "combo_credit" Then
                                Dim myCombo As ComboBox = CType(C, ComboBox)
                                ' The leading space in each hours test keeps e.g. " 16 hours" from
                                ' matching " 6 hours", since in "16" the 6 follows a 1, not a
                                ' space.
                                If myOptionTextBox.Text.IndexOf(" 4 hours of iPlayer") > -1 Then
                                    myCombo.SelectedIndex = 0
                                ElseIf myOptionTextBox.Text.IndexOf(" 6 hours of iPlayer") > -1 Then
                                    myCombo.SelectedIndex = 1
                                ElseIf myOptionTextBox.Text.IndexOf(" 8 hours of iPlayer") > -1 Then
                                    myCombo.SelectedIndex = 2
                                ElseIf myOptionTextBox.Text.IndexOf(" 12 hours of iPlayer") > -1 Then
                                    myCombo.SelectedIndex = 3
                                ElseIf myOptionTextBox.Text.IndexOf(" 16 hours of iPlayer") > -1 Then
                                    myCombo.SelectedIndex = 4
                                End If
                                Exit For
                            End If
                        Next
                    ' For direct streams Low is index 1 and Standard is index 0, unlike the list
                    ' order.
                    Case "Stream (direct access): Low quality", "Stream (direct access): Standard quality"
                        For Each C As Control In _optionsPanel.Controls
                            If C.Name = "StreamQuality" Then
                                Dim myCombo As ComboBox = CType(C, ComboBox)
                                If myOptionTextBox.Text = "Stream (direct access): Low quality" Then
                                    myCombo.SelectedIndex = 1
                                Else
                                    myCombo.SelectedIndex = 0
                                End If
                                Exit For
                            End If
                        Next
                    ' Via server: Low is 1, High is 2, and Standard is 0.
                    Case "  Stream (via server):  Low quality", "Stream (via server): Standard quality", "  Stream (via server):  High quality"
                        For Each C As Control In _optionsPanel.Controls
                            If C.Name = "StreamQualityServer" Then
                                Dim myCombo As ComboBox = CType(C, ComboBox)
                                If myOptionTextBox.Text = "  Stream (via server):  Low quality" Then
                                    myCombo.SelectedIndex = 1
                                ElseIf myOptionTextBox.Text = "  Stream (via server):  High quality" Then
                                    myCombo.SelectedIndex = 2
                                Else
                                    myCombo.SelectedIndex = 0
                                End If
                                Exit For
                            End If
                        Next
                    ' The live TV quality combo uses the same 0/1/2 mapping as the server stream
                    ' quality.
                    Case "      Live Digital TV:      Low quality", "  Live Digital TV:   Standard quality", "      Live Digital TV:      High quality"
                        For Each C As Control In _optionsPanel.Controls
                            If C.Name = "StreamQualityDTV" Then
                                Dim myCombo As ComboBox = CType(C, ComboBox)
                                If myOptionTextBox.Text = "      Live Digital TV:      Low quality" Then
                                    myCombo.SelectedIndex = 1
                                ElseIf myOptionTextBox.Text = "      Live Digital TV:      High quality" Then
                                    myCombo.SelectedIndex = 2
                                Else
                                    myCombo.SelectedIndex = 0
                                End If
                                Exit For
                            End If
                        Next
                    ' Thumbnail indexes follow list order: Low (the default) is 0, Standard 1,
                    ' High 2.
                    Case " Episode thumbnails:   Low quality (default)", "Episode thumbnails: Standard quality", " Episode thumbnails:  High quality"
                        For Each C As Control In _optionsPanel.Controls
                            If C.Name = "ImageQuality" Then
                                Dim myCombo As ComboBox = CType(C, ComboBox)
                                If myOptionTextBox.Text = "Episode thumbnails: Standard quality" Then
                                    myCombo.SelectedIndex = 1
                                ElseIf myOptionTextBox.Text = " Episode thumbnails:  High quality" Then
                                    myCombo.SelectedIndex = 2
                                Else
                                    myCombo.SelectedIndex = 0
                                End If
                                Exit For
                            End If
                        Next
                    Case Else
                        ' Values not matched above are handled by which option box was clicked
                        ' rather than by the text chosen.
                        If myOptionTextBox.Name = "cmdlinecombo_VGA" Then
                            For Each C As Control In _optionsPanel.Controls
                                If C.Name = "cmdlinecombo" Then
                                    Dim myCombo As ComboBox = CType(C, ComboBox)
                                    Dim myCmdline As String = ""
                                    If myOptionTextBox.Text.IndexOf("CorePlayer") > -1 Then
                                        myCombo.SelectedIndex = 0
                                        ' The first two combo items are fixed entries; the path is
                                        ' taken from the combo item rather than from the text
                                        ' shown.
                                        myCmdline = myCombo.Items.Item(myCombo.SelectedIndex)
                                    ElseIf myOptionTextBox.Text.IndexOf("GSPlayer") > -1 Then
                                        myCombo.SelectedIndex = 1
                                        myCmdline = myCombo.Items.Item(myCombo.SelectedIndex)
                                    ElseIf myOptionTextBox.Text.IndexOf("Other ...") > -1 Then
                                        myCombo.SelectedIndex = myCombo.Items.IndexOf("Other ...")
                                        ' The browse dialog returns "" when cancelled or on error,
                                        ' which leads to the else branch below.
                                        myCmdline = funcOpenFileDialog()
                                    Else
                                        ' Any other text is a line-broken path; removing the line
                                        ' breaks recovers the combo item, e.g. "\Windows" + CRLF +
                                        ' "\app.exe" becomes "\Windows\app.exe". If no item
                                        ' matches, the selection becomes -1.
                                        myCmdline = myOptionTextBox.Text.Replace(Chr(13) & Chr(10), "")
                                        myCombo.SelectedIndex = myCombo.Items.IndexOf(myCmdline)
                                    End If
                                    If myCmdline <> "" Then
                                        Dim path As String = myCmdline
                                        ' The existence check uses only the part before " [", but
                                        ' the warning text shows the full command line.
                                        If path.IndexOf(" [") > -1 Then
                                            path = path.Substring(0, path.IndexOf(" ["))
                                        End If

                                        Dim myControl As Control
                                        For Each myControl In _optionsPanel.Controls
                                            If TypeOf myControl Is TextBox Then
                                                Dim myTextBox As TextBox = CType(myControl, TextBox)
                                                If myTextBox.Name = "label_badpath" Then
                                                    myTextBox.Visible = Not IO.File.Exists(path)
                                                    myTextBox.Text = "Application not found with path:" & Chr(13) & Chr(10) & myCmdline & Chr(13) & Chr(10)
                                                    If myTextBox.Parent Is _optionsPanel Then myTextBox.Text += Chr(13) & Chr(10)
                                                    myTextBox.Text += "Please select an alternative media player or select ""Other ..."" to search your device"
                                                    Exit For
                                                End If
                                            End If
                                        Next

                                        ' A path is added to the combo only when the current index
                                        ' is past the two fixed entries and the path is not
                                        ' already an item; it is then selected, and the box shows
                                        ' it split across lines.
                                        If myCombo.SelectedIndex > 1 AndAlso Not myCombo.Items.Contains(myCmdline) Then myCombo.Items.Add(myCmdline)
                                        myCombo.SelectedIndex = myCombo.Items.IndexOf(myCmdline)
                                        myOptionTextBox.Text = formatOptionTextBox(myCmdline)
                                    Else
                                        ' A cancelled browse with a custom selection falls back to
                                        ' the first entry and its fixed default path text.
                                        If myCombo.SelectedIndex > 1 Then
                                            myCombo.SelectedIndex = 0
                                            myOptionTextBox.Text = "\Program Files" & Chr(13) & Chr(10) & "\CorePlayer\player.exe"
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf myOptionTextBox.Name = "combo_type_VGA" Then
                            For Each C As Control In _streamPanel.Controls
                                If C.Name = "combo_type" Then
                                    Dim myCombo As ComboBox = CType(C, ComboBox)
                                    ' The combo is selected by exact item text; text not in its
                                    ' items gives -1, which clears the selection.
                                    myCombo.SelectedIndex = myCombo.Items.IndexOf(myOptionTextBox.Text)
                                    Exit For
                                End If
                            Next
                        ElseIf myOptionTextBox.Name = "combo_cmdline_VGA" Then
                            ' Taken from the list choice rather than the box text, because for
                            ' this box the two are the same after the copy step.
                            Dim myCmdline As String = myTextBoxList.selectedTextValue.Replace(Chr(13) & Chr(10), "")
                            If myCmdline = " Other ..." Then myCmdline = funcOpenFileDialog()

                            If myCmdline <> "" Then
                                Dim path As String = myCmdline
                                If path.IndexOf(" [") > -1 Then
                                    path = path.Substring(0, path.IndexOf(" ["))
                                End If

                                For Each C As Control In _streamPanel.Controls
                                    If TypeOf C Is TextBox Then
                                        Dim myTextBox As TextBox = CType(C, TextBox)
                                        If myTextBox.Name = "label_badpath" Then
                                            myTextBox.Visible = Not IO.File.Exists(path)
                                            myTextBox.Text = "Application not found with path:" & Chr(13) & Chr(10) & myCmdline & Chr(13) & Chr(10)
                                            ' The warning is on the stream panel here, so this
                                            ' extra line break is added only when the same control
                                            ' also belongs to the options panel.
                                            If myTextBox.Parent Is _optionsPanel Then myTextBox.Text += Chr(13) & Chr(10)
                                            myTextBox.Text += "Please select an alternative media player or select ""Other ..."" to search your device"

                                        End If
                                    ElseIf C.Name = "combo_cmdline" Then
                                        Dim myCombo As ComboBox = CType(C, ComboBox)
                                        ' Only a browsed path is added as a new item; picked
                                        ' entries are expected to exist already.
                                        If myTextBoxList.selectedTextValue = " Other ..." AndAlso Not myCombo.Items.Contains(myCmdline) Then myCombo.Items.Add(myCmdline)
                                        ' Clearing first makes the next assignment a real change
                                        ' even when the index is the same, so the combo's
                                        ' SelectedIndexChanged handlers still run.
                                        myCombo.SelectedIndex = -1
                                        myCombo.SelectedIndex = myCombo.Items.IndexOf(myCmdline)
                                    End If
                                Next
                            End If
                        ElseIf myOptionTextBox.Name = "combo_access_VGA" Then
                            For Each C As Control In _streamPanel.Controls
                                If C.Name = "combo_access" Then
                                    Dim myCombo As ComboBox = CType(C, ComboBox)
                                    ' Matched by substring, so any text containing the server
                                    ' phrase gives index 1 and everything else gives 0.
                                    If myOptionTextBox.Text.IndexOf("Stream via the myPlayer media server") > -1 Then
                                        myCombo.SelectedIndex = 1
                                    Else
                                        myCombo.SelectedIndex = 0
                                    End If
                                    Exit For
                                End If
                            Next
                        ElseIf myOptionTextBox.Name = "combo_swf_VGA" Then
                            For Each C As Control In _streamPanel.Controls
                                If C.Name = "combo_swf" Then
                                    Dim myCombo As ComboBox = CType(C, ComboBox)
                                    ' Orientation: "Landscape" is 1, "Landscape (wide)" is 2, and
                                    ' any other text, including portrait, is 0.
                                    If myOptionTextBox.Text = "Flash Orientation: Landscape" Then
                                        myCombo.SelectedIndex = 1
                                    ElseIf myOptionTextBox.Text = "Flash Orientation: Landscape (wide)" Then
                                        myCombo.SelectedIndex = 2
                                    Else
                                        myCombo.SelectedIndex = 0
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                End Select
            End If
            myTextBoxList.Dispose()
            ' Focus moves to the invisible box after every click, whether or not anything changed.
            If _invisibleTextBox IsNot Nothing Then _invisibleTextBox.Focus()
            ' Cleared only here; an exception thrown earlier in this handler would leave the flag
            ' set and block later clicks.
            _processingOptionClick = False
        End If
    End Sub


    '****************************************************
    ' Formats the specified path by breaking it onto separate lines
    '****************************************************
    Private Function formatOptionTextBox(ByVal mytext As String) As String
        ' Adds a line break after the known top-level folder names so long paths fit the option
        ' box, e.g. "\Windows\app.exe" becomes "\Windows" + CRLF + "\app.exe". Program Files paths
        ' are left unsplit when they contain the folder named in the check; optionClick undoes
        ' this by removing CRLF.
        If mytext.IndexOf("Program Files\Pocket Player") = -1 Then mytext = mytext.Replace("Program Files\", "Program Files" & Chr(13) & Chr(10) & "\")
        mytext = mytext.Replace("Storage Card\", "Storage Card" & Chr(13) & Chr(10) & "\")
        mytext = mytext.Replace("Windows\", "Windows" & Chr(13) & Chr(10) & "\")
        Return mytext
    End Function

End Class
