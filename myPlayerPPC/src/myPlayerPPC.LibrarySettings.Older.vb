Imports System
Imports System.Xml
Imports System.IO

Imports System.Windows.Forms

Imports System.Drawing
Imports System.Drawing.Imaging

Imports OFDlg.OpenFileDialogEx

Imports System.Diagnostics

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Fires on every keystroke in the icon path box and previews the image as soon as the text
    ''' names an existing file ending in lower-case ".png"; the TextBox Tag must hold the preview
    ''' PictureBox, as showIconUpdate sets it.
    ''' </summary>
    Private Sub updateIconImage(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf (sender) Is TextBox Then
            Dim uText As TextBox = CType(sender, TextBox)
            If uText.Tag IsNot Nothing AndAlso (File.Exists(uText.Text) And uText.Text.EndsWith(".png")) Then
                ' A file that exists but cannot be read as a bitmap is ignored here, so the
                ' previous preview stays on screen.
                Try
                    Dim newImage As Image = New Bitmap(uText.Text)
                    Dim oldImage As Image = CType(uText.Tag, PictureBox).Image
                    CType(uText.Tag, PictureBox).Image = newImage
                    If oldImage IsNot Nothing Then oldImage.Dispose()
                Catch ex As Exception

                End Try

            End If
        End If
    End Sub


    ''' <summary>
    ''' Restores the default icon: loads it into the PictureBox held in the button's Tag, then
    ''' writes its path into the path box.
    ''' </summary>
    Private Sub resetIconImage(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf (sender) Is Button Then
            Dim oButton As Button = CType(sender, Button)
            If oButton.Tag IsNot Nothing Then
                Try
                    Dim imagePathPrefix As String = programPath 'internal, test, debug version

                    ' A form Name without "PPC" switches to a fixed folder prefix instead of
                    ' programPath.
                    If Me.Name.IndexOf("PPC") = -1 Then
                        imagePathPrefix = "C:\Projects\myPlayer\Images\"
                    End If
                    ' Example: with _applicationName "myPlayer" the default file name is
                    ' "myPlayer_icon.png", appended straight to the prefix.
                    Dim defaultIcon As String = _applicationName & "_icon.png" 'standard icon path

                    If File.Exists(imagePathPrefix & defaultIcon) Then
                        Dim newImage As Image = New Bitmap(imagePathPrefix & defaultIcon)
                        Dim oldImage As Image = CType(oButton.Tag, PictureBox).Image
                        CType(oButton.Tag, PictureBox).Image = newImage
                        If oldImage IsNot Nothing Then oldImage.Dispose()
                        ' Setting Text on the path box raises TextChanged, so updateIconImage
                        ' loads the same file a second time into the preview.
                        For Each streamControl As Control In _streamPanel.Controls
                            If TypeOf streamControl Is TextBox Then
                                CType(streamControl, TextBox).Text = imagePathPrefix & defaultIcon

                            End If
                        Next
                    End If

                Catch ex As Exception

                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the icon editor: a caption, an editable path box, a 90x90 preview and a Reset button,
    ''' all linked through their Tag properties. The whole build runs only while _streamPanel is
    ''' Nothing, so a later call adds nothing.
    ''' </summary>
    Private Sub showIconUpdate(ByVal sender As Object, ByVal e As EventArgs)
        If _streamPanel Is Nothing Then
            'this is a new panel
            _streamPanel = New Panel
            _streamPanel.Dock = DockStyle.Fill
            _streamPanel.BackColor = Color.LightGray

            Dim imagePrefix As String = programPath 'internal, test, debug version

            If Me.Name.IndexOf("PPC") = -1 Then
                imagePrefix = "C:\Projects\myPlayer\"
            End If

            Dim currentIcon As String = imagePrefix & _applicationName & "_icon.png"

            ' A Button sender can carry its own icon path in Tag, which replaces the default path
            ' built above.
            If TypeOf sender Is Button Then
                If CType(sender, Button).Tag IsNot Nothing Then
                    currentIcon = CType(sender, Button).Tag.ToString
                End If
            End If
            Dim iconName As New Label
            ' Horizontal positions and widths go through getScaledWidth, vertical ones are
            ' multiplied by scaleY; the same pattern holds for every control in this file.
            iconName.Location = New Point(getScaledWidth(4), 8 * scaleY)
            iconName.Size = New Size(getScaledWidth(210), 15 * scaleY)
            iconName.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            iconName.Text = "Image Path ( png format, 90x90 pixels )"

            _streamPanel.Controls.Add(iconName)

            Dim iconPath As New TextBox
            iconPath.Location = New Point(getScaledWidth(4), 26 * scaleY)
            iconPath.Size = New Size(getScaledWidth(210), 15 * scaleY)
            iconPath.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            ' Text is set before the TextChanged handler is attached, so the starting path does
            ' not trigger updateIconImage; the preview is loaded directly below instead.
            iconPath.Text = currentIcon

            AddHandler iconPath.TextChanged, AddressOf updateIconImage

            _streamPanel.Controls.Add(iconPath)

            Dim iconImage As New PictureBox
            iconImage.Location = New Point(getScaledWidth(6), 50 * scaleY)
            ' The preview keeps a fixed 90x90 pixel size without scaling, and StretchImage fits
            ' any image into that square, matching the size named in the caption.
            iconImage.Size = New Size(90, 90)
            iconImage.SizeMode = PictureBoxSizeMode.StretchImage

            If File.Exists(currentIcon) Then
                iconImage.Image = New Bitmap(currentIcon)
            End If

            _streamPanel.Controls.Add(iconImage)

            ' Links the path box to the preview so updateIconImage can reach it from the sender
            ' alone.
            iconPath.Tag = iconImage

            Dim resetImage As New Button
            resetImage.Location = New Point(getScaledWidth(164), 50 * scaleY)
            resetImage.Size = New Size(getScaledWidth(50), 24 * scaleY)
            resetImage.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            resetImage.Text = "Reset"

            ' The Reset button points to the same preview, which is how resetIconImage finds the
            ' image to replace.
            resetImage.Tag = iconImage

            AddHandler resetImage.Click, AddressOf resetIconImage

            _streamPanel.Controls.Add(resetImage)
            Me.Controls.Add(_streamPanel)
            _streamPanel.BringToFront()
        End If

    End Sub

    ''' <summary>
    ''' Recomputes the storage figures whenever the download folder text changes, and is also called
    ''' once directly when the settings panel is built. It finds the memory labels and the warning
    ''' box by Name in _optionsPanel; any that are absent stay Nothing and are skipped.
    ''' </summary>
    Private Sub downloadPathUpdated(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf sender Is TextBox Then
                Dim oTextBox As TextBox = CType(sender, TextBox)

                Dim oMemoryUsed As Label = Nothing
                Dim oMemoryAvailable As Label = Nothing
                Dim oMemoryWarning As TextBox = Nothing


                If Not _optionsPanel Is Nothing Then
                    For Each oControl As Control In _optionsPanel.Controls
                        If TypeOf oControl Is Label Then
                            Dim tLabel As Label = CType(oControl, Label)
                            Select Case tLabel.Name
                                Case Is = "memory_used"
                                    oMemoryUsed = tLabel
                                Case Is = "memory_available"
                                    oMemoryAvailable = tLabel
                            End Select
                        ElseIf TypeOf oControl Is TextBox Then
                            Dim tBox As TextBox = CType(oControl, TextBox)
                            Select Case tBox.Name
                                Case Is = "memory_warning"
                                    oMemoryWarning = tBox
                            End Select
                        End If
                    Next
                End If

                Dim sPath As String = oTextBox.Text
                ' All leading backslashes are removed before the path is checked, so the "\" that
                ' showLibrarySettings prepends is not part of the tested path.
                sPath = sPath.TrimStart("\"c)

                If Directory.Exists(sPath) Then
                    ' Only files directly in the folder are counted; subfolders are not searched.
                    Dim fileList As String() = Directory.GetFiles(sPath)
                    Dim lenByte As Long
                    Dim folderSize As Long = 0


                    For i As Integer = 0 To fileList.Length - 1
                        Dim fInfo As FileInfo = New FileInfo(fileList(i))
                        folderSize += fInfo.Length
                    Next

                    If oMemoryUsed IsNot Nothing Then
                        oMemoryUsed.Text = "Total memory used: " & formatKiloBytes(folderSize) & " KB"
                    End If

                    Dim lenTaken As Long = 0
                    lenByte = 0

                    ' After this call lenByte holds the figure shown as available space; lenTaken
                    ' is not used.
                    MemoryStatus.GetStorageInfo(sPath, lenTaken, lenByte)

                    If oMemoryAvailable IsNot Nothing Then
                        oMemoryAvailable.Text = "Memory available: " & formatKiloBytes(lenByte) & " KB"
                        oMemoryAvailable.Visible = True
                    End If

                    If Not oMemoryWarning Is Nothing Then
                        ' The threshold equals 300 × 1024 × 1024 bytes, the 300 MB named in the
                        ' warning text. Space already taken by the folder's own files counts
                        ' toward it: 100 MB of files plus 250 MB free gives 350 MB and hides the
                        ' warning, while 50 MB plus 200 MB gives 250 MB and shows it.
                        If (folderSize + lenByte) >= 314572800 Then
                            oMemoryWarning.Visible = False
                        Else
                            oMemoryWarning.Visible = True
                        End If

                    End If
                Else
                    ' For a path that does not exist, the used-memory label shows an error, and
                    ' the available figure and the warning are hidden so no stale values remain.
                    If oMemoryUsed IsNot Nothing Then
                        oMemoryUsed.Text = "Unable to access path specified"
                    End If
                    If oMemoryAvailable IsNot Nothing Then
                        oMemoryAvailable.Visible = False
                    End If

                    If Not oMemoryWarning Is Nothing Then
                        oMemoryWarning.Visible = False

                    End If
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shared Click handler for the four option check boxes: the box's Name selects which option
    ''' field receives its Checked state. Every click saves the options, and any exception ends the
    ''' handler silently.
    ''' </summary>
    Private Sub checkDownloadOption(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf sender Is CheckBox Then
                Dim oCheckbox As CheckBox = CType(sender, CheckBox)
                Select Case oCheckbox.Name
                    Case Is = "resume_complete"
                        _options.resumeNextOnCompletion = oCheckbox.Checked
                    Case Is = "auto_reconnect"
                        _options.autoReconnect = oCheckbox.Checked
                    Case Is = "keep_alive"
                        _options.keepAlive = oCheckbox.Checked
                    Case Is = "resume_onstart"
                        _options.resumeDownloadOnStart = oCheckbox.Checked
                End Select


                ' Only these two options affect the running download worker, so it is
                ' re-initialised only for them; the keep-awake and resume-on-start boxes only
                ' save.
                If oCheckbox.Name = "resume_complete" Or oCheckbox.Name = "auto_reconnect" Then
                    Dim i As Integer = 0
                    ' The reconnect setting reaches the worker as a number: 10 when reconnecting
                    ' is on, 0 when it is off.
                    If _options.autoReconnect Then
                        i = 10
                    End If
                    If eThread IsNot Nothing Then
                        eThread.initThread(Me, _baseURL, _options.downloadPath, _options.resumeNextOnCompletion, i, _options.debugmode)
                    End If

                End If

                saveOptionsToFile()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a new settings panel on every call, fills it from _options, places it over the form
    ''' and then fills in the storage figures. Check boxes use Click, not CheckedChanged, so setting
    ''' their starting state here never saves or re-initialises anything.
    ''' </summary>
    Private Sub showLibrarySettings(ByVal sender As Object, ByVal e As EventArgs)
        Try
            _processingMenu = True
            ' The outer panel is scrolled back to the top only when a header logo exists.
            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If
            Dim optionsPanel As New Panel
            optionsPanel.Name = "DownloadSettings"
            optionsPanel.Dock = DockStyle.Fill
            optionsPanel.BackColor = Color.LightGray
            optionsPanel.Location = New Point(0, 0)

            Dim inputLabel As Label

            inputLabel = New Label
            inputLabel.Location = New Point(getScaledWidth(4), 10 * scaleY)
            inputLabel.Size = New Size(getScaledWidth(150), 16 * scaleY)
            inputLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            inputLabel.Text = "Download Folder:"

            optionsPanel.Controls.Add(inputLabel)


            Dim sPath As New TextBox
            sPath.Name = "download_folder"
            sPath.Location = New Point(getScaledWidth(4), 28 * scaleY)
            sPath.Size = New Size(getScaledWidth(210), 16 * scaleY)
            sPath.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            sPath.Text = _options.downloadPath

            ' A leading backslash is added for display; downloadPathUpdated removes it again
            ' before checking the folder.
            If Not sPath.Text.StartsWith("\") Then
                sPath.Text = "\" & sPath.Text
            End If

            ' The handler is attached after the starting text is set, so the storage figures are
            ' filled by the explicit call at the end of this method rather than by this event.
            AddHandler sPath.TextChanged, AddressOf downloadPathUpdated

            optionsPanel.Controls.Add(sPath)

            Dim dButton As New Button
            dButton.Name = "ofdlgbutton"
            dButton.Location = New Point(getScaledWidth(183), 6 * scaleY)
            dButton.Size = New Size(getScaledWidth(31), 20 * scaleY)
            dButton.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            dButton.Text = "..."
            AddHandler dButton.Click, AddressOf showSelectFolderDialog

            optionsPanel.Controls.Add(dButton)


            inputLabel = New Label
            inputLabel.Name = "memory_used"
            inputLabel.Location = New Point(getScaledWidth(4), 54 * scaleY)
            inputLabel.Size = New Size(getScaledWidth(210), 16 * scaleY)
            inputLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)

            ' This check uses the stored option path, not the text shown in the box. When that
            ' folder is missing, the available-space label and the warning box are never created,
            ' and later edits of the path can only update the used-memory label.
            If Directory.Exists(_options.downloadPath) Then
                optionsPanel.Controls.Add(inputLabel)

                inputLabel = New Label
                inputLabel.Name = "memory_available"
                inputLabel.Location = New Point(getScaledWidth(4), 74 * scaleY)
                inputLabel.Size = New Size(getScaledWidth(210), 16 * scaleY)
                inputLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)

                optionsPanel.Controls.Add(inputLabel)

                Dim warningBox As TextBox = New TextBox
                warningBox.Name = "memory_warning"
                warningBox.Location = New Point(getScaledWidth(4), 94 * scaleY)
                warningBox.Size = New Size(getScaledWidth(210), 32 * scaleY)
                warningBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                warningBox.ForeColor = Color.DarkRed
                warningBox.BackColor = Color.LightGray
                warningBox.BorderStyle = BorderStyle.None
                warningBox.AcceptsReturn = True
                warningBox.Multiline = True
                ' Starts hidden; downloadPathUpdated shows it when the 300 MB test fails.
                warningBox.Text = "Insufficent memory available - please select a location with at least 300 MB free"
                warningBox.Visible = False

                optionsPanel.Controls.Add(warningBox)
            Else
                inputLabel.Text = "Unable to access path specified"
                optionsPanel.Controls.Add(inputLabel)
            End If

            ' Borderless multiline TextBoxes in the panel color act as wrapping labels for each
            ' check box's description.
            Dim inputText As TextBox = New TextBox
            inputText.Location = New Point(getScaledWidth(10), 134 * scaleY)
            inputText.Size = New Size(getScaledWidth(164), 32 * scaleY)
            inputText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            inputText.BackColor = Color.LightGray
            inputText.BorderStyle = BorderStyle.None
            inputText.Multiline = True
            inputText.Text = "Auto resume paused episodes when each download completes"


            optionsPanel.Controls.Add(inputText)

            Dim bStatus As CheckBox = New CheckBox
            bStatus.Name = "resume_complete"
            bStatus.Location = New Point(getScaledWidth(188), 136 * scaleY)
            bStatus.Size = New Size(getScaledWidth(24), 24 * scaleY)
            bStatus.Checked = _options.resumeNextOnCompletion

            AddHandler bStatus.Click, AddressOf checkDownloadOption

            optionsPanel.Controls.Add(bStatus)

            inputText = New TextBox
            inputText.Location = New Point(getScaledWidth(10), 170 * scaleY)
            inputText.Size = New Size(getScaledWidth(170), 32 * scaleY)
            inputText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            inputText.BackColor = Color.LightGray
            inputText.BorderStyle = BorderStyle.None
            inputText.Multiline = True
            inputText.Text = "Auto resume incomplete episodes when myPlayer application starts"


            optionsPanel.Controls.Add(inputText)


            bStatus = New CheckBox
            bStatus.Name = "resume_onstart"
            bStatus.Location = New Point(getScaledWidth(188), 172 * scaleY)
            bStatus.Size = New Size(getScaledWidth(24), 24 * scaleY)
            bStatus.Checked = _options.resumeDownloadOnStart

            AddHandler bStatus.Click, AddressOf checkDownloadOption

            optionsPanel.Controls.Add(bStatus)

            inputText = New TextBox
            inputText.Location = New Point(getScaledWidth(10), 204 * scaleY)
            inputText.Size = New Size(getScaledWidth(164), 32 * scaleY)
            inputText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            inputText.BackColor = Color.LightGray
            inputText.BorderStyle = BorderStyle.None
            inputText.Multiline = True
            inputText.Text = "Attempt to reconnect / resume download on loss of connection"


            optionsPanel.Controls.Add(inputText)


            bStatus = New CheckBox
            bStatus.Name = "auto_reconnect"
            bStatus.Location = New Point(getScaledWidth(188), 206 * scaleY)
            bStatus.Size = New Size(getScaledWidth(24), 24 * scaleY)
            bStatus.Checked = _options.autoReconnect

            AddHandler bStatus.Click, AddressOf checkDownloadOption

            optionsPanel.Controls.Add(bStatus)

            inputText = New TextBox
            inputText.Location = New Point(getScaledWidth(10), 245 * scaleY)
            inputText.Size = New Size(getScaledWidth(178), 16 * scaleY)
            inputText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            inputText.BackColor = Color.LightGray
            inputText.BorderStyle = BorderStyle.None
            inputText.Multiline = True
            inputText.Text = "Keep device 'awake' for downloads"


            optionsPanel.Controls.Add(inputText)


            bStatus = New CheckBox
            bStatus.Name = "keep_alive"
            bStatus.Location = New Point(getScaledWidth(188), 240 * scaleY)
            bStatus.Size = New Size(getScaledWidth(24), 24 * scaleY)
            bStatus.Checked = _options.keepAlive

            AddHandler bStatus.Click, AddressOf checkDownloadOption

            optionsPanel.Controls.Add(bStatus)
            ' The panel goes on the form and into _optionsPanel before downloadPathUpdated runs,
            ' because that method finds its labels through _optionsPanel.
            Me.Controls.Add(optionsPanel)
            optionsPanel.BringToFront()
            _optionsPanel = optionsPanel

            downloadPathUpdated(sPath, e)
            showMenu()
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills the episode detail controls for the selected library entry: it totals the space used
    ''' by downloads, splits the entry name into title and subtitle, finds the matching episode
    ''' descriptor, and compares the expected size with the size on disk.
    ''' </summary>
    Private Sub libraryItemSelected(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf sender Is ListBox Then
                Dim oList As ListBox = CType(sender, ListBox)

                Dim fileName As String = ""
                Dim thumbName As String = ""
                Dim showTitle As String = ""
                Dim showSubtitle As String = ""
                Dim fileSize As Long = 0
                Dim totalUsed As Long = 0
                Dim currentSize As Long = 0

                Dim downloadList As String() = Directory.GetFiles(_options.downloadPath)

                For i As Integer = 0 To downloadList.Length - 1
                    ' Counts media files plus descriptor files whose path contains "\b0" toward
                    ' the total used; other files in the folder are left out.
                    If downloadList(i).EndsWith(".mov") Or downloadList(i).EndsWith(".mp4") Or downloadList(i).EndsWith(".mp3") Or _
                     (downloadList(i).EndsWith(".xml") And downloadList(i).IndexOf("\b0") > -1) Then
                        If File.Exists(downloadList(i)) Then
                            Dim oFile As FileInfo = New FileInfo(downloadList(i))
                            totalUsed += oFile.Length
                        End If
                    End If
                Next

                If oList.SelectedIndex > -1 Then

                    fileName = oList.Items(oList.SelectedIndex).ToString

                    ' Example: "Show - Episode 3.mp4" first loses its extension, then splits at
                    ' the first " - " into title "Show" and subtitle "Episode 3"; a name without "
                    ' - " keeps an empty subtitle.
                    showTitle = fileName.Replace(".mov", "").Replace(".mp4", "").Replace(".mp3", "")
                    showSubtitle = ""

                    If showTitle.IndexOf(" - ") > -1 Then
                        showSubtitle = showTitle.Substring(showTitle.IndexOf(" - ") + 3)
                        showTitle = showTitle.Substring(0, showTitle.IndexOf(" - "))
                    End If

                    For i As Integer = 0 To downloadList.Length - 1

                        If downloadList(i).EndsWith(".xml") And downloadList(i).IndexOf("\b0") > -1 Then

                            If File.Exists(downloadList(i)) Then

                                Dim xThumbName As String = downloadList(i).Substring(downloadList(i).IndexOf("\b0") + 1)
                                xThumbName = xThumbName.Replace(".xml", "")

                                Dim configStream As StreamReader = New StreamReader(downloadList(i))
                                Dim configString As String = configStream.ReadToEnd
                                configStream.Close()

                                Dim titleText As String = ""
                                Dim subTitleText As String = ""


                                Dim xFileSize As Long = 0


                                ' Tags are read by plain text search rather than XML parsing: the
                                ' value runs from the opening tag to the next "</" in the text.
                                If configString.IndexOf("<title>") > -1 Then
                                    titleText = configString.Substring(configString.IndexOf("<title>") + 7)
                                    titleText = titleText.Substring(0, titleText.IndexOf("</"))
                                End If

                                If configString.IndexOf("<subtitle>") > -1 Then
                                    subTitleText = configString.Substring(configString.IndexOf("<subtitle>") + 10)
                                    subTitleText = subTitleText.Substring(0, subTitleText.IndexOf("</"))
                                End If

                                ' This step shortens configString itself, so it has to come after
                                ' the title and subtitle have been read from the full text.
                                If configString.IndexOf("<filesize>") > -1 Then
                                    configString = configString.Substring(configString.IndexOf("<filesize>") + 10)
                                    ' A filesize value that is not a number makes Long.Parse
                                    ' throw, and the outer Catch then ends the whole handler
                                    ' without updating the panel.
                                    xFileSize = Long.Parse(configString.Substring(0, configString.IndexOf("</")))
                                End If

                                ' Both title and subtitle must match exactly; the first match ends
                                ' the search and stores the descriptor file name, from "b0"
                                ' onward, in the list's Tag.
                                If showTitle = titleText And showSubtitle = subTitleText Then
                                    fileSize = xFileSize
                                    thumbName = xThumbName
                                    oList.Tag = downloadList(i).Substring(downloadList(i).IndexOf("\b0") + 1)
                                    Exit For

                                End If

                            End If

                        End If
                    Next

                    ' currentSize is the number of bytes on disk for the selected media file and
                    ' stays 0 if the file is missing.
                    If File.Exists(_options.downloadPath & "\" & fileName) Then

                        Dim oFile As FileInfo = New FileInfo(_options.downloadPath & "\" & fileName)
                        currentSize = oFile.Length
                    End If
                End If

                If Not _optionsPanel Is Nothing Then
                    For Each oControl As Control In _optionsPanel.Controls
                        If TypeOf oControl Is TextBox Then
                            Dim uText As TextBox = CType(oControl, TextBox)
                            Select Case uText.Name
                                Case Is = "episode_title"
                                    ' Empty values leave a control unchanged, so details from a
                                    ' previous selection can still show.
                                    If showTitle <> "" Then
                                        uText.Text = showTitle
                                        uText.Visible = True
                                    End If
                            End Select
                        ElseIf TypeOf oControl Is Label Then
                            Dim uLabel As Label = CType(oControl, Label)
                            Select Case uLabel.Name
                                Case Is = "episode_subtitle"
                                    If showSubtitle <> "" Then
                                        uLabel.Text = showSubtitle
                                        uLabel.Visible = True
                                    End If
                                Case Is = "episode_size"
                                    If fileSize > 0 Then
                                        ' Equal sizes show one figure; otherwise the label shows
                                        ' progress as "current of expected", for example 2048 of
                                        ' 4096.
                                        If currentSize = fileSize Then
                                            uLabel.Text = "File size: " & formatKiloBytes(fileSize) & " KB"
                                        Else
                                            uLabel.Text = "File size: " & formatKiloBytes(currentSize) & " of " & formatKiloBytes(fileSize) & " KB"
                                        End If

                                        uLabel.Visible = True
                                    End If
                                Case Is = "total_used"
                                    uLabel.Text = "Total memory used: " & formatKiloBytes(totalUsed) & " KB"
                                    uLabel.Visible = True
                                Case Is = "free_space"
                                    Dim lenTaken As Long = 0
                                    Dim lenByte As Long = 0

                                    MemoryStatus.GetStorageInfo(_options.downloadPath, lenTaken, lenByte)
                                    uLabel.Text = "Memory available: " & formatKiloBytes(lenByte) & " KB"
                                    uLabel.Visible = True
                            End Select
                        ElseIf TypeOf oControl Is Button Then
                            Dim uButton As Button = CType(oControl, Button)
                            ' Every Button in the panel receives the episode name without
                            ' extension, and it is shown only when the file on disk has reached
                            ' the expected size.
                            uButton.Tag = fileName.Replace(".mov", "").Replace(".mp4", "").Replace(".mp3", "")
                            If fileSize > 0 And fileSize = currentSize Then
                                uButton.Visible = File.Exists(_options.downloadPath & "\" & fileName)
                            Else
                                uButton.Visible = False
                            End If
                        ElseIf TypeOf oControl Is PictureBox Then
                            Dim uPic As PictureBox = CType(oControl, PictureBox)
                            If thumbName <> "" Then
                                ' Every PictureBox in the panel is tagged with "episode/" plus the
                                ' descriptor name without ".xml", and it is visible only when the
                                ' media file exists.
                                uPic.Tag = "episode/" & thumbName
                                uPic.Visible = File.Exists(_options.downloadPath & "\" & fileName)
                            Else
                                uPic.Visible = False
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the combo box position to a sort key: 0 is name, 1 is date, 2 is size, and any other
    ''' index keeps the current key.
    ''' </summary>
    Private Sub sortOrderChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf sender Is ComboBox Then
                Dim oChange As ComboBox = CType(sender, ComboBox)

                Select Case oChange.SelectedIndex
                    Case Is = 0
                        _options.librarySortOrder = "name"
                    Case Is = 1
                        _options.librarySortOrder = "date"
                    Case Is = 2
                        _options.librarySortOrder = "size"
                End Select

                ' The key is saved and stored in _options before the panel is cleared and
                ' showDownloadLibrary is called, so it is already set when that call runs.
                saveOptionsToFile()

                ' If _optionsPanel is Nothing, this line throws and the Catch ends the handler
                ' silently.
                _optionsPanel.Controls.Clear()
                showDownloadLibrary(Nothing, Nothing)
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
