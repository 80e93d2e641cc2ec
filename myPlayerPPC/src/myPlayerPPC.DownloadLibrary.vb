' Builds the form's full-screen option panels: a download library that lists the .mov, .mp4 and
' .mp3 files in the download folder in a chosen order, and a Spotify account panel with a separate
' layout when scaleX is 2. Each panel builder sets the terminate flag on any current aThread,
' raises _processingMenu while it works and clears it in Finally, then adds the panel to the form,
' brings it to the front, stores it in _optionsPanel and calls showMenu. Positions come from
' getScaledWidth for x and base units multiplied by scaleY for y. Two small helpers select a text
' box's text on click or paste into a text box named by a picture box's Tag.
Imports System.IO
Imports dvcmpt

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form



#Region " download library settings "

    ''' <summary>
    ''' Builds the library panel. If the download folder is missing it shows the library settings
    ''' panel instead and returns before _processingMenu is raised. The list is filled in the order
    ''' chosen by _options.librarySortOrder, and the detail controls below it start hidden.
    ''' libraryItemSelected is invoked with the list at the end.
    ''' </summary>
    Private Sub showDownloadLibrary(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Sets the terminate flag on any current aThread before the panel is rebuilt.
            If Not Me.aThread Is Nothing Then
                Me.aThread.terminate = True
            End If

            ' Checks the path as stored, before any leading backslash is trimmed.
            If Not Directory.Exists(_options.downloadPath) Then
                'do not have access to the download directory, so cannot load the library
                Me.showLibrarySettings(sender, e)
                Return
            End If

            Me._processingMenu = True
            If Not Me._headerLogo Is Nothing Then
                'move logo back to top of scroll panel
                Me.mypanel.AutoScrollPosition = New Point(0, 0)
                ' Keeps the stored scroll offset in step with the scroll position reset above.
                Me._scrollOffset = 0
            End If


            Dim optionpanel As Panel
            ' With no sender, the controls go onto the panel already held in _optionsPanel. Any
            ' other sender gets a fresh panel.
            If sender Is Nothing Then
                optionpanel = Me._optionsPanel
            Else
                optionpanel = New Panel
            End If
            optionpanel.Name = "DownloadLibrary"
            optionpanel.Dock = DockStyle.Fill
            optionpanel.BackColor = Color.LightGray
            optionpanel.Location = New Point(0, 0)

            Dim lbl As New Label
            lbl.Location = New Point(getScaledWidth(4), 10 * Me.scaleY)
            lbl.Size = New Size(getScaledWidth(128), 16 * Me.scaleY)
            lbl.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            lbl.Text = "Download Library:"
            optionpanel.Controls.Add(lbl)

            Dim myCombo As New ComboBox
            myCombo.Location = New Point(getScaledWidth(140), 6 * Me.scaleY)
            myCombo.Size = New Size(getScaledWidth(90), 16 * Me.scaleY)
            myCombo.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            myCombo.Items.Add("Sort by Name")
            myCombo.Items.Add("Sort by Date")
            myCombo.Items.Add("Sort by Size")
            ' A sort order other than name, date or size leaves SelectedIndex at -1. The loop
            ' below then records no sort keys, so every file takes the first branch and is
            ' appended in name order.
            Select Case _options.librarySortOrder
                Case "name"
                    myCombo.SelectedIndex = 0
                Case "date"
                    myCombo.SelectedIndex = 1
                Case "size"
                    myCombo.SelectedIndex = 2
            End Select
            ' The handler is attached only after the initial selection is set, so setting it here
            ' does not raise sortOrderChanged.
            AddHandler myCombo.SelectedIndexChanged, AddressOf sortOrderChanged
            optionpanel.Controls.Add(myCombo)

            Dim mylist As New ListBox
            mylist.Name = "download_list"
            mylist.Location = New Point(getScaledWidth(4), 28 * Me.scaleY)
            mylist.Size = New Size(getScaledWidth(226), 126 * Me.scaleY)
            mylist.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)

            ' Leading backslashes are removed before the path is passed to getFolderFiles.
            Dim path As String = _options.downloadPath.TrimStart("\"c)
            Dim files As String() = getFolderFiles(path)
            ' In name order.
            Array.Sort(files)
            Dim itemList As New ArrayList
            Dim sortList As New ArrayList
            ' Builds two parallel lists: itemList holds display names and sortList holds the
            ' matching sort key at the same index. Inserts into one are always mirrored in the
            ' other.
            For i = 0 To files.Length - 1
                ' The extension test is case-sensitive, so a file named CLIP.MP4 is not listed.
                If files(i).EndsWith(".mov") Or files(i).EndsWith(".mp4") Or files(i).EndsWith(".mp3") Then
                    'sort the video clip into position in the listbox
                    If sortList.Count = 0 Or myCombo.SelectedIndex = 0 Then
                        ' Takes the text after the last backslash. With no backslash, LastIndexOf
                        ' returns -1 and the whole string is kept. In name order every file lands
                        ' here, because the array is already sorted by name and each one is
                        ' appended.
                        itemList.Add(files(i).Substring(files(i).LastIndexOf("\") + 1))
                        If myCombo.SelectedIndex = 0 Then
                            'name
                            sortList.Add(files(i).Substring(files(i).LastIndexOf("\") + 1))
                        ElseIf myCombo.SelectedIndex = 1 Then
                            'date
                            sortList.Add(New FileInfo(files(i)).LastWriteTime)
                        ElseIf myCombo.SelectedIndex = 2 Then
                            'size
                            sortList.Add(New FileInfo(files(i)).Length)
                        End If
                    Else
                        ' Date and size orders insert each new file before the first entry whose
                        ' key is smaller. The list therefore ends up largest first, and files with
                        ' equal keys keep their name order.
                        Dim info As New FileInfo(files(i))
                        Dim fileAdded As Boolean = False
                        If myCombo.SelectedIndex = 0 Then
                            'name
                            Dim index As Integer
                            For index = 0 To sortList.Count - 1
                                If files(i).Substring(files(i).LastIndexOf("\") + 1) > sortList(index).ToString Then
                                    itemList.Insert(index, files(i).Substring(files(i).LastIndexOf("\") + 1))
                                    sortList.Insert(index, files(i).Substring(files(i).LastIndexOf("\") + 1))
                                    fileAdded = True
                                    Exit For
                                End If
                            Next
                            If Not fileAdded Then
                                'append to the list
                                itemList.Add(files(i).Substring(files(i).LastIndexOf("\") + 1))
                                sortList.Add(New FileInfo(files(i)).LastWriteTime)
                            End If
                        ElseIf myCombo.SelectedIndex = 1 Then
                            'date
                            Dim index As Integer
                            For index = 0 To sortList.Count - 1
                                ' Newest first. Example: times 10:00, 12:00 and 11:00 arrive in
                                ' name order. 10:00 gives [10:00]; 12:00 is later than 10:00 and
                                ' goes in at 0, giving [12:00, 10:00]; 11:00 is not later than
                                ' 12:00 but is later than 10:00, giving [12:00, 11:00, 10:00].
                                If info.LastWriteTime > CType(sortList(index), Date) Then
                                    itemList.Insert(index, files(i).Substring(files(i).LastIndexOf("\") + 1))
                                    sortList.Insert(index, New FileInfo(files(i)).LastWriteTime)
                                    fileAdded = True
                                    Exit For
                                End If
                            Next
                            ' A file not newer than any entry is appended, so the oldest file ends
                            ' up last.
                            If Not fileAdded Then
                                'append to the list
                                itemList.Add(files(i).Substring(files(i).LastIndexOf("\") + 1))
                                sortList.Add(New FileInfo(files(i)).LastWriteTime)
                            End If
                        ElseIf myCombo.SelectedIndex = 2 Then
                            'size
                            Dim index As Integer
                            For index = 0 To sortList.Count - 1
                                ' The key is stored as a Long and read back through its string
                                ' form. Example: sizes 5, 20 and 8 in name order give [5], then
                                ' [20, 5], then [20, 8, 5].
                                If info.Length > Long.Parse(sortList(index).ToString) Then
                                    itemList.Insert(index, files(i).Substring(files(i).LastIndexOf("\") + 1))
                                    sortList.Insert(index, New FileInfo(files(i)).Length)
                                    fileAdded = True
                                    Exit For
                                End If
                            Next
                            If Not fileAdded Then
                                'append to the list
                                itemList.Add(files(i).Substring(files(i).LastIndexOf("\") + 1))
                                sortList.Add(New FileInfo(files(i)).Length)
                            End If
                        End If
                    End If
                End If
            Next

            ' Copies the ordered names into the ListBox only after ordering is finished, so the
            ' box is filled in one pass.
            For i = 0 To itemList.Count - 1
                mylist.Items.Add(itemList(i).ToString)
            Next
            ' The handler is attached before the first item is selected below, so that selection
            ' raises libraryItemSelected.
            AddHandler mylist.SelectedIndexChanged, AddressOf libraryItemSelected
            optionpanel.Controls.Add(mylist)

            ' The title box, info button, View Now button and the four labels below all start
            ' hidden with placeholder text. They are found later by the names set on them.
            Dim myText As New TextBox
            myText.Name = "episode_title"
            myText.BorderStyle = BorderStyle.None
            myText.BackColor = Color.FromArgb(228, 228, 228)
            myText.HideSelection = True
            myText.Multiline = True
            myText.AcceptsReturn = True
            myText.Location = New Point(getScaledWidth(4), 154 * Me.scaleY)
            myText.Size = New Size(getScaledWidth(132), 28 * Me.scaleY)
            myText.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            myText.Text = "[episode title]"
            myText.Visible = False
            optionpanel.Controls.Add(myText)

            Dim pbox As New PictureBox
            pbox.Name = "info_button"

            Dim rm As System.Resources.ResourceManager
            ' Loads images from the "<form name>.Images" resources in the assembly named by
            ' _assemblyName.
            rm = New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))
            ' Screens with scaleX above 1 get the 32-pixel icon; others get the 16-pixel one. Both
            ' are placed at the same scaled point.
            If Me.scaleX > 1 Then
                pbox.Size = New Size(32, 32)
                ' The resource image is copied into a new Bitmap owned by the picture box.
                pbox.Image = New Bitmap(CType(rm.GetObject("info32"), Image))
                pbox.Location = New Point(getScaledWidth(142), 158 * Me.scaleY)
            Else
                pbox.Size = New Size(16, 16)
                pbox.Image = New Bitmap(CType(rm.GetObject("info"), Image))
                pbox.Location = New Point(getScaledWidth(142), 158 * Me.scaleY)
            End If
            ' The info button, like the View Now button, is wired to its handler now, while still
            ' hidden.
            AddHandler pbox.Click, AddressOf clickInfo
            pbox.Visible = False
            optionpanel.Controls.Add(pbox)

            Dim bButton As New Button
            bButton.Name = "view_button"
            bButton.Location = New Point(getScaledWidth(162), 155 * Me.scaleY)
            bButton.Size = New Size(getScaledWidth(68), 22 * Me.scaleY)
            bButton.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            bButton.Text = "View Now"
            AddHandler bButton.Click, AddressOf viewEpisodeFromDevice
            bButton.Visible = False
            optionpanel.Controls.Add(bButton)

            Dim mysubtitle As New Label
            mysubtitle.Name = "episode_subtitle"
            mysubtitle.Location = New Point(getScaledWidth(4), 184 * Me.scaleY)
            mysubtitle.Size = New Size(getScaledWidth(220), 16 * Me.scaleY)
            mysubtitle.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            mysubtitle.Text = "[episode subtitle]"
            mysubtitle.Visible = False
            optionpanel.Controls.Add(mysubtitle)

            mysubtitle = New Label
            mysubtitle.Name = "episode_size"
            mysubtitle.Location = New Point(getScaledWidth(4), 202 * Me.scaleY)
            mysubtitle.Size = New Size(getScaledWidth(228), 16 * Me.scaleY)
            mysubtitle.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            mysubtitle.Text = "[episode size]"
            mysubtitle.Visible = False
            optionpanel.Controls.Add(mysubtitle)

            mysubtitle = New Label
            mysubtitle.Name = "total_used"
            mysubtitle.Location = New Point(getScaledWidth(4), 220 * Me.scaleY)
            mysubtitle.Size = New Size(getScaledWidth(220), 16 * Me.scaleY)
            mysubtitle.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            mysubtitle.Text = "[total used]"
            mysubtitle.Visible = False
            optionpanel.Controls.Add(mysubtitle)

            mysubtitle = New Label
            mysubtitle.Name = "free_space"
            mysubtitle.Location = New Point(getScaledWidth(4), 238 * Me.scaleY)
            mysubtitle.Size = New Size(getScaledWidth(220), 16 * Me.scaleY)
            mysubtitle.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            mysubtitle.Text = "[free space]"
            mysubtitle.Visible = False
            optionpanel.Controls.Add(mysubtitle)

            ' Selecting the first item raises SelectedIndexChanged, so libraryItemSelected runs
            ' here, before the panel is on the form. An empty list skips this step.
            If mylist.Items.Count > 0 Then
                mylist.SelectedIndex = 0
            End If
            ' The panel goes onto the form and in front of the earlier panels, then replaces the
            ' reference in _optionsPanel.
            Me.Controls.Add(optionpanel)
            optionpanel.BringToFront()
            Me._optionsPanel = optionpanel
            Me.showMenu()
            ' Called directly as well, so the detail area is processed even when the list is empty
            ' and no selection event fired.
            Me.libraryItemSelected(mylist, e)
        Catch ex As Exception
            ' Any failure while building the panel is reported with the full exception text, not
            ' thrown to the caller.
            showError(ex.ToString)
        Finally
            ' Runs even after an error, so _processingMenu never stays raised.
            Me._processingMenu = False
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shared click handler for the Spotify text boxes. Senders that are not text boxes are
    ''' ignored.
    ''' </summary>
    Private Sub selectAllText(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender Is TextBox Then
            Dim txt As TextBox = CType(sender, TextBox)
            txt.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Builds the Spotify panel, which is always a new panel. The user name, password and
    ''' album-artwork option are filled from _options. The max-results choice is a ComboBox, except
    ''' when scaleX is 2, where a text box framed by picture boxes takes its place.
    ''' </summary>
    Private Sub showSpotifySettings(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Not Me.aThread Is Nothing Then
                Me.aThread.terminate = True
            End If

            Me._processingMenu = True
            If Not Me._headerLogo Is Nothing Then
                'move logo back to top of scroll panel
                Me.mypanel.AutoScrollPosition = New Point(0, 0)
                Me._scrollOffset = 0
            End If

            Dim optionpanel As New Panel
            optionpanel.Name = "SpotifySettings"
            optionpanel.Dock = DockStyle.Fill
            optionpanel.BackColor = Color.LightGray
            optionpanel.Location = New Point(0, 0)

            Dim lbl As New Label
            lbl.Location = New Point(getScaledWidth(4), 10 * Me.scaleY)
            lbl.Size = New Size(getScaledWidth(150), 16 * Me.scaleY)
            lbl.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            lbl.Text = "Spotify Account"
            optionpanel.Controls.Add(lbl)

            lbl = New Label
            lbl.Location = New Point(getScaledWidth(4), 36 * Me.scaleY)
            lbl.Size = New Size(getScaledWidth(68), 16 * Me.scaleY)
            lbl.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            lbl.Text = "User Name:"
            optionpanel.Controls.Add(lbl)

            Dim txt As New TextBox
            txt.Name = "spotify_user"
            txt.Location = New Point(getScaledWidth(72), 33 * Me.scaleY)
            txt.Size = New Size(getScaledWidth(140), 16 * Me.scaleY)
            txt.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            ' Both account fields select all their text on click, so typing replaces the stored
            ' value.
            txt.Text = Me._options.spotifyUser
            AddHandler txt.Click, AddressOf selectAllText
            optionpanel.Controls.Add(txt)
            txt.BringToFront()

            lbl = New Label
            lbl.Location = New Point(getScaledWidth(4), 60 * Me.scaleY)
            lbl.Size = New Size(getScaledWidth(68), 16 * Me.scaleY)
            lbl.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            lbl.Text = "Password:"
            optionpanel.Controls.Add(lbl)

            txt = New TextBox
            txt.Name = "spotify_pwd"
            txt.Location = New Point(getScaledWidth(72), 57 * Me.scaleY)
            txt.Size = New Size(getScaledWidth(140), 16 * Me.scaleY)
            txt.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            txt.PasswordChar = "*"c
            txt.Text = Me._options.spotifyPwd
            AddHandler txt.Click, AddressOf selectAllText
            optionpanel.Controls.Add(txt)
            txt.BringToFront()

            lbl = New Label
            lbl.Location = New Point(getScaledWidth(4), 95 * Me.scaleY)
            lbl.Size = New Size(getScaledWidth(108), 16 * Me.scaleY)
            lbl.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
            lbl.Text = "Show album artwork"
            optionpanel.Controls.Add(lbl)

            Dim myCheckBox As New CheckBox
            myCheckBox.Name = "album_artwork"
            Dim offset As Integer = 0
            ' On screens with scaleX of 2 the check box is raised by two base units. With scaleY
            ' of 2 its top sits at 178 instead of 182.
            If Me.scaleX = 2 Then
                offset = -2
            End If
            myCheckBox.Location = New Point(getScaledWidth(112), (91 + offset) * Me.scaleY)
            myCheckBox.Size = New Size(getScaledWidth(24), 24 * Me.scaleY)
            myCheckBox.Checked = Me._options.showAlbumCovers
            ' The check box uses Click rather than CheckedChanged, so setting Checked above raises
            ' no handler.
            AddHandler myCheckBox.Click, AddressOf checkDownloadOption
            optionpanel.Controls.Add(myCheckBox)

            Dim rm As System.Resources.ResourceManager
            If Me.scaleX = 2 Then
                'for some reason the combo box on VGA device does not display properly
                'it is an unselectable box which display blank
                rm = New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))

                'create a textbox to add the focus too
                txt = New TextBox
                ' The colour matches LightGray (211, 211, 211), the panel background, and the box
                ' starts left of the panel's edge. It is kept in _invisibleTextBox.
                txt.Name = "invisibletext_VGA"
                txt.BorderStyle = BorderStyle.None
                txt.HideSelection = True
                txt.BackColor = Color.FromArgb(211, 211, 211)
                txt.ForeColor = Color.FromArgb(211, 211, 211)
                txt.Location = New Point(-10, 0)
                txt.Text = ""
                optionpanel.Controls.Add(txt)
                Me._invisibleTextBox = txt

                'add a custom drop down selector for maxResults
                Dim myList As New ArrayList
                ' These four strings travel in the text box's Tag as the choices for optionClick.
                myList.Add("Max results returned: 5")
                myList.Add("Max results returned: 10")
                myList.Add("Max results returned: 15")
                myList.Add("Max results returned: 20")

                txt = New TextBox
                txt.Name = "maxresults_VGA"
                txt.BorderStyle = BorderStyle.None
                txt.HideSelection = True
                txt.BackColor = Color.DimGray
                txt.ForeColor = Color.Silver
                ' The font is four points above fontSize, plus four more when the form name lacks
                ' "PPC". With fontSize 8 that gives 12 on a form named with PPC and 16 otherwise.
                Dim mFontSize = Me.fontSize + 4
                If Not Me.Name.IndexOf("PPC") > -1 Then mFontSize = mFontSize + 4
                txt.Font = New Font("Tahoma", mFontSize, FontStyle.Bold)
                ' Shows the stored count inside the same wording used by the choice list.
                txt.Text = "Max results returned: " & Me._options.maxSpotifyResults
                txt.TextAlign = HorizontalAlignment.Center
                txt.Location = New Point(getScaledWidth(6), 134 * Me.scaleY)
                txt.Size = New Size(getScaledWidth(206), 20 * Me.scaleY)
                txt.Multiline = True
                txt.Tag = myList
                ' On forms whose name has no "PPC" a click opens the choices. On PPC forms gaining
                ' focus does.
                If Not Me.Name.IndexOf("PPC") > -1 Then
                    AddHandler txt.Click, AddressOf optionClick
                Else
                    AddHandler txt.GotFocus, AddressOf optionClick
                End If
                optionpanel.Controls.Add(txt)
                txt.BringToFront()

                ' This strip above the text box, the dropdown image and the strip below together
                ' frame the 20-unit-high text box. Each one's Tag points at the text box, so a
                ' click on any part goes to optionClick with the same target.
                Dim pb As New PictureBox
                pb.Location = New Point(getScaledWidth(6), 124 * Me.scaleY)
                pb.Size = New Size(getScaledWidth(206), 10 * Me.scaleY)
                pb.BackColor = Color.DimGray
                pb.Tag = txt
                AddHandler pb.Click, AddressOf optionClick
                optionpanel.Controls.Add(pb)

                pb = New PictureBox
                pb.Location = New Point(getScaledWidth(210), 124 * Me.scaleY)
                ' This is the only size here scaled directly by scaleX rather than through
                ' getScaledWidth.
                pb.Size = New Size(20 * Me.scaleX, 40 * Me.scaleY)
                If Me.scaleX = 2 Then
                    pb.Image = CType(rm.GetObject("dropdown"), Image)
                Else
                    pb.Image = CType(rm.GetObject("dropdown_small"), Image)
                End If
                pb.Tag = txt
                AddHandler pb.Click, AddressOf optionClick
                optionpanel.Controls.Add(pb)

                pb = New PictureBox
                pb.Location = New Point(getScaledWidth(6), 154 * Me.scaleY)
                pb.Size = New Size(getScaledWidth(206), 10 * Me.scaleY)
                pb.BackColor = Color.DimGray
                pb.Tag = txt
                AddHandler pb.Click, AddressOf optionClick
                optionpanel.Controls.Add(pb)

            Else
                lbl = New Label
                lbl.Location = New Point(getScaledWidth(4), 127 * Me.scaleY)
                lbl.Size = New Size(getScaledWidth(116), 16 * Me.scaleY)
                lbl.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
                lbl.Text = "Max results per query"
                optionpanel.Controls.Add(lbl)

                Dim box As New ComboBox
                box.Name = "maxresults"
                box.Location = New Point(getScaledWidth(120), 124 * Me.scaleY)
                box.Size = New Size(getScaledWidth(36), 16 * Me.scaleY)
                box.Font = New Font("Tahoma", Me.fontSize, FontStyle.Regular)
                box.Items.Add("5")
                box.Items.Add("10")
                box.Items.Add("15")
                box.Items.Add("20")
                ' A stored count other than 5, 10, 15 or 20 shows as 5.
                Select Case Me._options.maxSpotifyResults
                    Case 5
                        box.SelectedIndex = 0
                    Case 10
                        box.SelectedIndex = 1
                    Case 15
                        box.SelectedIndex = 2
                    Case 20
                        box.SelectedIndex = 3
                    Case Else
                        box.SelectedIndex = 0
                End Select
                ' No change handler is attached to this box.
                optionpanel.Controls.Add(box)
                box.BringToFront()
            End If

            ' Same ending as the library panel: add, bring to front, store in _optionsPanel, then
            ' showMenu.
            Me.Controls.Add(optionpanel)
            optionpanel.BringToFront()
            Me._optionsPanel = optionpanel
            Me.showMenu()
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            Me._processingMenu = False
        End Try
    End Sub

    ''' <summary>
    ''' Removes any open info panel before the Spotify panel is built.
    ''' </summary>
    Private Sub showSpotifySettingsFromInfoPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not Me._infoPanel Is Nothing Then
            Me._infoPanel.Dispose()
            Me._infoPanel = Nothing
            ' Lets pending window messages run after the info panel is disposed and before the
            ' settings panel is built.
            Application.DoEvents()
        End If
        ' The original sender is passed on unchanged.
        Me.showSpotifySettings(sender, e)
    End Sub

    ''' <summary>
    ''' Handles a picture box whose Tag holds a TextBox by pasting the clipboard into that box. It
    ''' does this by sending a synthetic Ctrl+V key sequence rather than setting Text directly.
    ''' </summary>
    Private Sub pasteRegKey(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If TypeOf sender Is PictureBox Then
                Dim pbox As PictureBox = CType(sender, PictureBox)
                If Not pbox.Tag Is Nothing AndAlso TypeOf pbox.Tag Is TextBox Then
                    Dim txt As TextBox = CType(pbox.Tag, TextBox)
                    ' The box must have focus first, because the synthetic keystrokes go to the
                    ' focused control. Selecting all makes the paste replace the whole contents.
                    txt.Focus()
                    txt.SelectAll()
                    keybd_event(&H11, 0, 0, 0)      ' Ctrl down
                    keybd_event(&H56, 0, 0, 0)      ' V down
                    ' The flag &H2 marks a key release; the V key is released before Ctrl.
                    keybd_event(&H56, 0, &H2, 0)    ' V up
                    keybd_event(&H11, 0, &H2, 0)    ' Ctrl up
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
