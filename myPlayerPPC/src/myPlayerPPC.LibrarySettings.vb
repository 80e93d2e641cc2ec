' Builds and drives the download-settings and library screens of the player form.
' showLibrarySettings creates a full-size panel with the cache folder box, a folder-picker button
' and storage labels, stores it in _optionsPanel, and then runs downloadPathUpdated once to fill
' those labels. The other handlers find their target controls by name inside _optionsPanel, so
' they depend on that field pointing at the panel currently shown. Checkbox and sort-order changes
' write into _options and call saveOptionsToFile, while libraryItemSelected matches a chosen media
' file to its metadata XML and shows its size and download progress.
#Region "Imports"
Imports System
Imports System.IO
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Net.Sockets
Imports OFDlg
#End Region

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "Fields"
#End Region

#Region "Events"

    ''' <summary>
    ''' Runs on each edit of the folder box and once when the settings panel is built. It looks up
    ''' the storage labels and the warning box by name in _optionsPanel, and skips any that are
    ''' missing. That matters because the available-space label and the warning are only created
    ''' when the saved path existed at build time. Any exception is caught and ignored, so a bad
    ''' path never interrupts typing.
    ''' </summary>
    Private Sub downloadPathUpdated(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            If TypeOf sender Is TextBox Then
                Dim _textBox As TextBox = DirectCast(sender, TextBox)
                Dim _memory_available As Label = Nothing
                Dim _memory_used As Label = Nothing
                Dim _warningMessage As TextBox = Nothing

                If Not _optionsPanel Is Nothing Then
                    For Each cntrl As Control In _optionsPanel.Controls
                        If TypeOf cntrl Is Label Then
                            Dim _lbl As Label = DirectCast(cntrl, Label)

                            Select Case _lbl.Name
                                Case "memory_used"
                                    _memory_used = _lbl
                                Case "memory_available"
                                    _memory_available = _lbl
                            End Select
                        ElseIf TypeOf cntrl Is TextBox Then
                            Dim _txtbox As TextBox = DirectCast(cntrl, TextBox)

                            Select Case _txtbox.Name
                                Case "memory_warning"
                                    _warningMessage = _txtbox
                            End Select

                        End If
                    Next
                End If


                Dim _folderPath As String = _textBox.Text
                ' The panel shows the path with a leading backslash, so every leading backslash is
                ' stripped before the existence check; for example, "\Storage\Cache" is tested as
                ' "Storage\Cache".
                _folderPath = _folderPath.TrimStart("\"c)
                If Directory.Exists(_folderPath) Then
                    ' Only files directly in the folder are counted, because GetFiles does not
                    ' descend into subfolders.
                    Dim _files() As String = Directory.GetFiles(_folderPath)
                    Dim _fileInfo As FileInfo
                    Dim _fileSize As Long = 0
                    For i As Integer = 0 To _files.Length - 1
                        _fileInfo = New FileInfo(_files(i))
                        _fileSize += _fileInfo.Length
                    Next

                    If Not _memory_used Is Nothing Then
                        _memory_used.Text = "Total memory used: " & formatKiloBytes(_fileSize) & " KB"
                    End If


                    Dim _totalSize As Long = 0
                    Dim _availSpace As Long = 0


                    ' The free-space figure comes back in _availSpace and is shown below; the
                    ' total is not used here.
                    OpenFileDialogEx.MemoryStatus.GetStorageInfo(_folderPath, _totalSize, _availSpace)


                    If Not _memory_available Is Nothing Then
                        _memory_available.Text = "Memory available: " & formatKiloBytes(_availSpace) & " KB"
                        _memory_available.Visible = True
                    End If

                    If Not _warningMessage Is Nothing Then
                        ' Files already in the cache count toward the 300 MB (314,572,800 bytes)
                        ' target. For example, 200 MB used plus 120 MB free makes 320 MB, so the
                        ' warning stays hidden, while 50 MB used plus 200 MB free shows it.
                        If _fileSize + _availSpace >= 300 * 1024 * 1024 Then
                            _warningMessage.Visible = False
                        Else
                            _warningMessage.Visible = True
                        End If
                    End If
                Else
                    ' When the folder can't be found, the used label carries the error text and
                    ' the other two are hidden, so no stale figures remain.
                    If Not _memory_used Is Nothing Then
                        _memory_used.Text = "Unable to access path specified"
                    End If

                    If Not _memory_available Is Nothing Then
                        _memory_available.Visible = False
                    End If

                    If Not _warningMessage Is Nothing Then
                        _warningMessage.Visible = False
                    End If


                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shared handler for the download option checkboxes, which are told apart by Name. Each known
    ''' name copies Checked into its _options flag. An unknown name changes nothing but still
    ''' reaches the save.
    ''' </summary>
    Private Sub checkDownloadOption(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            If TypeOf sender Is CheckBox Then
                Dim _checkBox As CheckBox = DirectCast(sender, CheckBox)
                Select Case _checkBox.Name
                    Case "resume_complete"
                        _options.resumeNextOnCompletion = _checkBox.Checked

                    Case "auto_reconnect"
                        _options.autoReconnect = _checkBox.Checked

                    Case "keep_alive"
                        _options.keepAlive = _checkBox.Checked

                    Case "resume_onstart"
                        _options.resumeDownloadOnStart = _checkBox.Checked


                End Select

                ' Only the completion-resume and reconnect options affect the download thread, so
                ' only they reinitialise eThread. They pass a retry count of 10 when
                ' auto-reconnect is on and 0 otherwise. keep_alive and resume_onstart are just
                ' saved, and the step is skipped when eThread is Nothing.
                If _checkBox.Name = "resume_complete" Or _checkBox.Name = "auto_reconnect" Then
                    Dim _rCount As Integer = 0
                    If _options.autoReconnect Then
                        _rCount = 10
                    End If
                    If Not eThread Is Nothing Then
                        eThread.initThread(Me, _baseURL, _options.downloadPath, _options.resumeNextOnCompletion, _rCount, _options.debugmode)
                    End If

                End If


                ' Settings are written after every click, including clicks that changed nothing.
                saveOptionsToFile()

            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Builds the download settings screen on top of the form. _processingMenu stays raised for the
    ''' whole build and is cleared in Finally, even when an error is shown.
    ''' </summary>
    Private Sub showLibrarySettings(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            _processingMenu = True
            ' The main panel's scroll position and _scrollOffset are reset only when a header logo
            ' exists.
            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

            Dim _menuPanel As New Panel
            _menuPanel.Name = "DownloadSettings"
            _menuPanel.Dock = DockStyle.Fill
            _menuPanel.BackColor = Color.LightGray
            _menuPanel.Location = New Point(0, 0)

            Dim _lbl As New Label
            ' Horizontal positions go through getScaledWidth, while vertical ones are multiplied
            ' by scaleY; for example, with scaleY at 2 the folder box sits at y 56 instead of 28.
            _lbl.Location = New Point(getScaledWidth(4), 10 * scaleY)
            _lbl.Size = New Drawing.Size(getScaledWidth(150), 16 * scaleY)
            _lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            _lbl.Text = "Download / Cache Folder:"
            _menuPanel.Controls.Add(_lbl)

            Dim _textBox As New TextBox
            _textBox.Name = "download_folder"
            _textBox.Location = New Point(getScaledWidth(4), 28 * scaleY)
            _textBox.Size = New Drawing.Size(getScaledWidth(210), 16 * scaleY)
            _textBox.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            _textBox.Text = _options.downloadPath
            ' The stored path is shown with a leading backslash added if it is absent, and
            ' downloadPathUpdated strips it again before use.
            If Not _textBox.Text.StartsWith("\") Then
                _textBox.Text = "\" + _textBox.Text
            End If
            ' The handler is attached after Text is set, so filling the box does not fire it; the
            ' first update is the explicit call further down.
            AddHandler _textBox.TextChanged, AddressOf downloadPathUpdated
            _menuPanel.Controls.Add(_textBox)

            Dim _Button As New Button
            _Button.Name = "ofdlgbutton"
            _Button.Location = New Point(getScaledWidth(183), 6 * scaleY)
            _Button.Size = New Drawing.Size(getScaledWidth(31), 20 * scaleY)
            _Button.Font = New Font("Tahoma", fontSize - 1, FontStyle.Regular)
            _Button.Text = "..."
            AddHandler _Button.Click, AddressOf showSelectFolderDialog
            _menuPanel.Controls.Add(_Button)


            _lbl = New Label
            _lbl.Name = "memory_used"
            _lbl.Location = New Point(getScaledWidth(4), 54 * scaleY)
            _lbl.Size = New Drawing.Size(getScaledWidth(210), 16 * scaleY)
            _lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)

            ' This check uses the stored path unchanged. When it fails, only the used label is
            ' added, holding the error text. The available-space label and the warning box are
            ' then never created for this panel, even if a valid path is typed later.
            If Directory.Exists(_options.downloadPath) Then
                _menuPanel.Controls.Add(_lbl)

                _lbl = New Label
                _lbl.Name = "memory_available"
                _lbl.Location = New Point(getScaledWidth(4), 74 * scaleY)
                _lbl.Size = New Drawing.Size(getScaledWidth(210), 16 * scaleY)
                _lbl.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                _menuPanel.Controls.Add(_lbl)

                Dim _memoryMessage As New TextBox
                _memoryMessage.Name = "memory_warning"
                _memoryMessage.Location = New Point(getScaledWidth(4), 94 * scaleY)
                _memoryMessage.Size = New Drawing.Size(getScaledWidth(210), 32 * scaleY)
                _memoryMessage.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                _memoryMessage.ForeColor = Color.DarkRed
                _memoryMessage.BackColor = Color.LightGray
                _memoryMessage.BorderStyle = BorderStyle.None
                _memoryMessage.AcceptsReturn = True
                _memoryMessage.Multiline = True

                _memoryMessage.Text = "Insufficent memory available - please select a location with at least 300 MB free"
                ' The warning starts hidden, and downloadPathUpdated decides its visibility from
                ' the measured space.
                _memoryMessage.Visible = False
                _menuPanel.Controls.Add(_memoryMessage)

            Else
                _lbl.Text = "Unable to access path specified"
                _menuPanel.Controls.Add(_lbl)
            End If

            Me.Controls.Add(_menuPanel)
            _menuPanel.BringToFront()
            ' _optionsPanel must point at the new panel before the next call, because
            ' downloadPathUpdated searches it for the labels to fill.
            _optionsPanel = _menuPanel

            ' Passing the folder box as sender makes this manual call behave like an edit, so used
            ' and free space appear right away.
            downloadPathUpdated(_textBox, e)

            showMenu()
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try

    End Sub

    ''' <summary>
    ''' Handler for the library list. It first sums the sizes of files from getFolderFiles. For the
    ''' selected item it then finds the metadata XML, the expected size and the size of the file now
    ''' on disk. Finally it pushes these into named controls in _optionsPanel, and exceptions are
    ''' swallowed.
    ''' </summary>
    Private Sub libraryItemSelected(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            If TypeOf sender Is ListBox Then
                Dim _listBox As ListBox = DirectCast(sender, ListBox)
                Dim _fileName As String = ""
                Dim _imsiCachePath As String = ""
                Dim _imsiName As String = ""
                Dim _imsiSubtitle As String = ""
                Dim _fileSize As Long = 0
                Dim _totalSize As Long = 0
                Dim _currentSize As Long = 0
                Dim _files() As String = getFolderFiles(_options.downloadPath)
                Dim _fileInfo As System.IO.FileInfo
                For i As Integer = 0 To _files.Length - 1
                    ' And binds tighter than Or, so this counts every .mov, .mp4 or .mp3 file,
                    ' plus only those .xml files whose path contains "\b0".
                    If _files(i).EndsWith(".mov") Or _files(i).EndsWith(".mp4") Or _files(i).EndsWith(".mp3") Or _files(i).EndsWith(".xml") And _files(i).IndexOf("\b0") > -1 Then
                        If System.IO.File.Exists(_files(i)) Then
                            _fileInfo = New System.IO.FileInfo(_files(i))
                            _totalSize += _fileInfo.Length
                        End If
                    End If
                Next
                If _listBox.SelectedIndex > -1 Then
                    _fileName = _listBox.Items.Item(_listBox.SelectedIndex).ToString
                    ' The extensions are removed wherever they occur, and the rest is split at the
                    ' first " - "; for example, "News - Morning.mp4" gives name "News" and
                    ' subtitle "Morning".
                    _imsiName = _fileName.Replace(".mov", "").Replace(".mp4", "").Replace(".mp3", "")
                    _imsiSubtitle = ""
                    If _imsiName.IndexOf(" - ") > -1 Then
                        _imsiSubtitle = _imsiName.Substring(_imsiName.IndexOf(" - ") + 3)
                        _imsiName = _imsiName.Substring(0, _imsiName.IndexOf(" - "))
                    End If
                    For i As Integer = 0 To _files.Length - 1
                        ' Metadata files are recognised by a .xml name containing "\b0", and each
                        ' is read as plain text rather than parsed as XML.
                        If _files(i).EndsWith(".xml") And _files(i).IndexOf("\b0") > -1 Then
                            If System.IO.File.Exists(_files(i)) Then
                                Try
                                    Dim _streamxml As New StreamReader(_files(i))
                                    Dim _xmlData As String = _streamxml.ReadToEnd
                                    _streamxml.Close()
                                    Dim _dataValue As String = ""
                                    Dim _dataValue2 As String = ""
                                    Dim _dataSize As Long = 0

                                    ' Each value is the text after the first opening tag up to the
                                    ' next "</"; a missing tag leaves the value empty.
                                    If _xmlData.IndexOf("<title>") > -1 Then
                                        _dataValue = _xmlData.Substring(_xmlData.IndexOf("<title>") + 7)
                                        _dataValue = _dataValue.Substring(0, _dataValue.IndexOf("</"))
                                    End If

                                    If _xmlData.IndexOf("<subtitle>") > -1 Then
                                        _dataValue2 = _xmlData.Substring(_xmlData.IndexOf("<subtitle>") + 10)
                                        _dataValue2 = _dataValue2.Substring(0, _dataValue2.IndexOf("</"))
                                    End If

                                    If _xmlData.IndexOf("<filesize>") > -1 Then
                                        ' _xmlData is cut down here, so this step has to come
                                        ' after the title and subtitle lookups.
                                        _xmlData = _xmlData.Substring(_xmlData.IndexOf("<filesize>") + 10)
                                        ' A non-numeric size throws here, and this metadata file
                                        ' is then skipped.
                                        _dataSize = Long.Parse(_xmlData.Substring(0, _xmlData.IndexOf("</")))

                                    End If
                                    ' The first file whose title and subtitle both match wins. Its
                                    ' name after the backslash, without ".xml", becomes the cache
                                    ' path; for example, "\cache\b0abc.xml" gives "b0abc", while
                                    ' the list's Tag keeps "b0abc.xml".
                                    If _imsiName = _dataValue And _imsiSubtitle = _dataValue2 Then
                                        _fileSize = _dataSize
                                        _imsiCachePath = _files(i).Substring(_files(i).IndexOf("\b0") + 1)
                                        _imsiCachePath = _imsiCachePath.Replace(".xml", "")
                                        _listBox.Tag = _files(i).Substring(_files(i).IndexOf("\b0") + 1)

                                        Exit For
                                    End If
                                Catch xmlEx As Exception
                                End Try

                            End If
                        End If
                    Next

                    ' _currentSize is what is on disk now, and comparing it with the metadata size
                    ' tells a complete download from a partial one.
                    If File.Exists(_options.downloadPath & "\" & _fileName) Then
                        Dim _fInfo As New FileInfo(_options.downloadPath & "\" & _fileName)
                        _currentSize = _fInfo.Length

                    End If

                End If

                ' Text boxes and labels are matched by name, but every Button and PictureBox in
                ' the panel is updated alike.
                If Not _optionsPanel Is Nothing Then
                    For Each cntrl As Control In _optionsPanel.Controls
                        If TypeOf cntrl Is TextBox Then
                            Dim _txtbox As TextBox = DirectCast(cntrl, TextBox)
                            Select Case _txtbox.Name
                                Case "episode_title"
                                    ' Title, subtitle and size are only overwritten when there is
                                    ' something to show, so a selection without metadata leaves
                                    ' the previous values on screen.
                                    If _imsiName <> "" Then
                                        _txtbox.Text = _imsiName
                                        _txtbox.Visible = True
                                    End If

                            End Select
                        ElseIf TypeOf cntrl Is Label Then
                            Dim _lbl As Label = DirectCast(cntrl, Label)
                            Select Case _lbl.Name
                                Case "episode_subtitle"
                                    If _imsiSubtitle <> "" Then
                                        _lbl.Text = _imsiSubtitle
                                        _lbl.Visible = True
                                    End If

                                Case "episode_size"
                                    If _fileSize > 0 Then

                                        ' A finished download shows one size, while a partial one
                                        ' shows the amount on disk against the expected total.
                                        If _currentSize = _fileSize Then
                                            _lbl.Text = "File size: " & formatKiloBytes(_fileSize) & " KB"
                                        Else
                                            _lbl.Text = "File size: " & formatKiloBytes(_currentSize) & " of " & formatKiloBytes(_fileSize) & " KB"

                                        End If

                                        _lbl.Visible = True
                                    End If
                                Case "total_used"

                                    _lbl.Text = "Total memory used: " & formatKiloBytes(_totalSize) & " KB"
                                    _lbl.Visible = True

                                Case "free_space"
                                    Dim _totalSpace As Long = 0
                                    Dim _availSpace As Long = 0


                                    OpenFileDialogEx.MemoryStatus.GetStorageInfo(_options.downloadPath, _totalSpace, _availSpace)
                                    _lbl.Text = "Memory available: " & formatKiloBytes(_availSpace) & " KB"
                                    _lbl.Visible = True
                            End Select
                        ElseIf TypeOf cntrl Is Button Then
                            Dim _btn As Button = DirectCast(cntrl, Button)
                            _btn.Tag = _fileName.Replace(".mov", "").Replace(".mp4", "").Replace(".mp3", "")
                            ' A button is shown only when metadata gave a size and the file on
                            ' disk matches it exactly; its Tag carries the file name without
                            ' extension.
                            If _fileSize > 0 And _fileSize = _currentSize Then
                                _btn.Visible = File.Exists(_options.downloadPath & "\" & _fileName)
                            Else
                                _btn.Visible = False
                            End If
                        ElseIf TypeOf cntrl Is PictureBox Then
                            Dim _pic As PictureBox = DirectCast(cntrl, PictureBox)
                            ' A picture box is shown only when matching metadata was found and the
                            ' media file exists; its Tag is "episode/" followed by the cache path.
                            If _imsiCachePath <> "" Then
                                _pic.Tag = "episode/" & _imsiCachePath
                                _pic.Visible = File.Exists(_options.downloadPath & "\" & _fileName)
                            Else
                                _pic.Visible = False
                            End If
                        End If
                    Next
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Handler for the sort order box. Indexes 0, 1 and 2 select name, date and size, and any other
    ''' index keeps the current order but still saves. The panel's controls are then cleared and
    ''' showDownloadLibrary rebuilds the library view, so the combo box raising this event is itself
    ''' replaced. Errors are ignored.
    ''' </summary>
    Private Sub sortOrderChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            If TypeOf sender Is ComboBox Then
                Dim _cmbo As ComboBox = DirectCast(sender, ComboBox)
                Select Case _cmbo.SelectedIndex
                    Case 0
                        _options.librarySortOrder = "name"
                    Case 1
                        _options.librarySortOrder = "date"
                    Case 2
                        _options.librarySortOrder = "size"
                End Select


                saveOptionsToFile()

                _optionsPanel.Controls.Clear()
                showDownloadLibrary(Nothing, Nothing)
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
