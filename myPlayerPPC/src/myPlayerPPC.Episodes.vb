' Handles the form's episode actions: starting or pausing a download, playing a downloaded file,
' deleting one, and resuming unfinished downloads at start-up. downloadEpisode reads the episode's
' state and sizes from named controls in _infoPanel or _optionsPanel. It checks free disk space
' and, on some paths, server credit, then authenticates and hands the stream to eThread.
' viewEpisodeFromDevice and deleteEpisodeFromDevice find the media file in _options.downloadPath
' by trying .mov, then .mp4, then .mp3. After a confirmed delete, initDownloadEpisode resets the
' download state. resumeDownloadsOnStart compares each .xml record's size with the partial media
' file and queues incomplete episodes through the same initDownloadEpisode.
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Resources
Imports Microsoft.Win32

Imports SMA = System.Media

Imports System.Web
Imports System.Xml

Imports System.Runtime.InteropServices

Imports OFDlg.OpenFileDialogEx
Imports Scroller

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region " My Code "

    ''' <summary>
    ''' Click handler for a PictureBox named "download_button" or "pause_button" whose Tag holds the
    ''' stream id. A download click first decides whether the episode is already complete. It then
    ''' parses the sizes shown in the status label, checks disk space and possibly credit, and
    ''' authenticates before eThread resumes the transfer. Any exception is shown in full through
    ''' showError.
    ''' </summary>
    Private Sub downloadEpisode(ByVal sender As Object, ByVal e As EventArgs)

        Try
            ' The stream setting is read once so that the credit check and the later source update
            ' use the same value.
            Dim streamSetting As String = getStreamSetting(True)
            ' A missing download folder goes straight to downloadLocationUnavailable, before any
            ' dialog or control inspection.
            If Not Directory.Exists(_options.downloadPath) Then
                downloadLocationUnavailable(sender, e)

            Else
                ' One ConfirmDialog is set up with the form's font and scaling and then used for
                ' whichever single notice this click needs (already downloaded or not enough
                ' space).
                Dim cDialog As New ConfirmDialog()
                cDialog.Text = _applicationName
                cDialog.fontSize = fontSize
                cDialog.screenHeight = screenHeight
                cDialog.screenWidth = screenWidth
                cDialog.scaleX = scaleX
                cDialog.scaleY = scaleY
                If TypeOf (sender) Is PictureBox Then
                    Dim pb As PictureBox = CType(sender, PictureBox)
                    If Not pb.Tag Is Nothing Then
                        Dim downloaded As Boolean = False
                        ' When the download library panel is showing, the visibility of its
                        ' view_button is taken as the already-downloaded flag; only the first such
                        ' button is read.
                        If _optionsPanel.Controls.Count > 0 AndAlso _optionsPanel.Name = "DownloadLibrary" Then
                            For Each ctrl As Control In _optionsPanel.Controls
                                If TypeOf (ctrl) Is Button Then
                                    Dim btn As Button = CType(ctrl, Button)
                                    If btn.Name = "view_button" Then
                                        downloaded = btn.Visible
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        Dim title_label As Label = Nothing
                        Dim subtitle_label As Label = Nothing
                        Dim download_label As Label = Nothing
                        Dim download_status As Label = Nothing
                        Dim delete_label As LinkLabel = Nothing

                        ' Otherwise the info panel's inner panels are scanned. view_label
                        ' visibility gives the downloaded flag, and the other named labels are
                        ' captured for size parsing and progress text. Any label not found stays
                        ' Nothing, and each later use checks for that.
                        If Not downloaded Then
                            For Each ctrl As Control In _infoPanel.Controls
                                If TypeOf (ctrl) Is Panel Then
                                    Dim innerpanel As Panel = CType(ctrl, Panel)
                                    For Each innercontrol As Control In innerpanel.Controls
                                        ' LinkLabel inherits from Label, so this test must come
                                        ' before the Label test; otherwise the view and delete
                                        ' links would fall into the plain-label branch and never
                                        ' be matched.
                                        If TypeOf (innercontrol) Is LinkLabel Then
                                            Dim vlabel As LinkLabel = CType(innercontrol, LinkLabel)
                                            If vlabel.Name = "view_label" Then
                                                downloaded = vlabel.Visible
                                            ElseIf vlabel.Name = "delete_label" Then
                                                delete_label = vlabel

                                            End If
                                        ElseIf TypeOf (innercontrol) Is Label Then
                                            Dim dlabel As Label = CType(innercontrol, Label)
                                            If dlabel.Name = "title_label" Then
                                                title_label = dlabel
                                            ElseIf dlabel.Name = "subtitle_label" Then
                                                subtitle_label = dlabel
                                            ElseIf dlabel.Name = "download_label" Then
                                                download_label = dlabel
                                            ElseIf dlabel.Name = "download_status" Then
                                                download_status = dlabel

                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If

                        If downloaded Then
                            cDialog.QueryTitle.Text = "Download Complete"
                            cDialog.QueryText.Text = "This episode has previously been downloaded in full." + Chr(13) + Chr(10) + "Please delete the data if you want to download it again."
                            cDialog.YesButton.Text = "OK"
                            ' With NoButton hidden, YesButton is relabelled OK and moved right so
                            ' the dialog acts as a one-button notice.
                            cDialog.YesButton.Location = New Point(cDialog.YesButton.Location.X + 38, cDialog.YesButton.Location.Y)
                            cDialog.NoButton.Visible = False
                            cDialog.ShowDialog()

                        Else
                            Dim rm As New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))

                            If pb.Name = "download_button" Then
                                ' A Tag such as "episode/abc" becomes "abc"; Replace drops the
                                ' prefix wherever it occurs.
                                Dim streamID As String = pb.Tag.ToString
                                streamID = streamID.Replace("episode/", "")

                                Dim streamSize As Int64 = 0
                                Dim requestedSize As Int64 = 0
                                ' streamSize is the number of bytes still to fetch and
                                ' requestedSize the whole episode. Both stay 0 if the status label
                                ' is missing or matches neither format, and then the space and
                                ' credit comparisons below pass.
                                If download_status IsNot Nothing Then
                                    Dim stream_size_text As String = download_status.Text
                                    ' Partial format example: "File size: 1,200 of 5,000 KB" is
                                    ' stripped to "1200 of 5000 ", giving downloaded 1200 and
                                    ' total 5000. So streamSize = 3,800 × 1000 = 3,800,000 and
                                    ' requestedSize = 5,000,000. Long.Parse throws on any leftover
                                    ' non-digit text, which lands in the outer Catch.
                                    If stream_size_text.IndexOf(" of ") > -1 Then
                                        stream_size_text = stream_size_text.Replace("File size: ", "").Replace("KB", "").Replace(",", "")
                                        Dim downloadedSize As Int64 = Long.Parse(stream_size_text.Substring(0, stream_size_text.IndexOf(" of ")).Trim(" "c))
                                        Dim totalSize As Int64 = Long.Parse(stream_size_text.Substring(stream_size_text.IndexOf(" of ") + 4).Trim(" "c))
                                        streamSize = (totalSize - downloadedSize) * 1000
                                        requestedSize = totalSize * 1000
                                    ElseIf stream_size_text.IndexOf("File size: ") > -1 Then
                                        Dim totalStream As String = stream_size_text.Replace("File size: ", "").Replace("KB", "").Replace(",", "")
                                        streamSize = Long.Parse(totalStream.Trim(" "c))
                                        streamSize = streamSize * 1000
                                        requestedSize = streamSize
                                    End If
                                End If

                                Dim totalBytes As Int64 = 0
                                Dim availableBytes As Int64 = 0
                                ' totalBytes and availableBytes start at 0 and are read back after
                                ' GetStorageInfo for the download path.
                                MemoryStatus.GetStorageInfo(_options.downloadPath, totalBytes, availableBytes)

                                ' Free space is compared with the remaining bytes, not the full
                                ' size, so a partly downloaded episode only needs room for what is
                                ' left.
                                If (availableBytes < streamSize) And Me.Name <> _applicationName Then
                                    cDialog.QueryTitle.Text = "Insufficient Memory"
                                    cDialog.QueryText.Text = "The location specified does not have sufficient free memory for this download."
                                    cDialog.YesButton.Text = "OK"
                                    cDialog.YesButton.Location = New Point(cDialog.YesButton.Location.X + 38, cDialog.YesButton.Location.Y)
                                    cDialog.NoButton.Visible = False
                                    cDialog.ShowDialog()

                                Else
                                    ' Only the credit check sets this flag; a disk-space failure
                                    ' is handled by the branch above and never reaches the
                                    ' download code.
                                    Dim terminate_download As Boolean = False
                                    ' Credit is checked when the stream setting is the
                                    ' server-routed value that also triggers
                                    ' requestDownloadViaSQL, or when _IPCountry, lower-cased, does
                                    ' not contain "united kingdom". Otherwise the episode goes
                                    ' straight to authentication.
                                    If streamSetting = "myplayer" Or _IPCountry.ToLower.IndexOf("united kingdom") = -1 Then

                                        ' The reply is parsed as "remaining|used". It may also
                                        ' carry a "[prev]" marker, or contain "unavailable" when
                                        ' the device could not be authenticated.
                                        Dim userCredit As String = getCredit(streamID, True)
                                        Dim previouslyDownloaded As Boolean = False
                                        ' A "[prev]" marker means a credit shortfall does not
                                        ' block the download; the marker is stripped before the
                                        ' numbers are parsed.
                                        If userCredit.IndexOf("[prev]") > -1 Then
                                            previouslyDownloaded = True
                                            userCredit = userCredit.Replace("[prev]", "")
                                        End If

                                        Dim remainingCredit As Int64 = 0
                                        Dim usedCredit As Int64 = 0

                                        ' Example: "5000000|1200000" gives 5,000,000 − 1,200,000 =
                                        ' 3,800,000 of credit left. Without a "|", or with
                                        ' "unavailable", both values stay 0, so any positive
                                        ' streamSize fails the check below.
                                        If userCredit.IndexOf("|") > -1 And userCredit.IndexOf("unavailable") = -1 Then
                                            remainingCredit = Long.Parse(userCredit.Substring(0, userCredit.IndexOf("|")))
                                            usedCredit = Long.Parse(userCredit.Substring(userCredit.IndexOf("|") + 1))
                                        End If

                                        remainingCredit = remainingCredit - usedCredit

                                        ' Like the disk check, this compares against the remaining
                                        ' bytes. With streamSize 0 and credit 0 it passes, because
                                        ' 0 < 0 is false.
                                        If (remainingCredit < streamSize And Not previouslyDownloaded) Then
                                            terminate_download = True

                                            Dim insufficient_memory_title As String = ""
                                            ' The shortfall shows one of two messages: an
                                            ' authentication failure when the reply said
                                            ' "unavailable", otherwise a credit summary in KB.
                                            If userCredit.IndexOf("unavailable") > -1 Then
                                                insufficient_memory_title = "Your device could not be successfully authenticated on the server." + Chr(13) + Chr(10) + Chr(13) + Chr(10) + "Please contact support@mediaapp.example for assistance if this problem persists."
                                                ' The device GUID is added as a reference only when
                                                ' one was actually obtained.
                                                If _deviceGuid <> "[unobtainable]" And _deviceGuid <> "" Then
                                                    insufficient_memory_title = insufficient_memory_title + " quoting the reference number:" + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _deviceGuid
                                                Else
                                                    insufficient_memory_title = insufficient_memory_title + "."
                                                End If
                                                showInfo(insufficient_memory_title, "Authentication Failure")
                                            Else
                                                insufficient_memory_title = "You do not have sufficient credit to download this iPlayer episode via the myPlayer server." + Chr(13) + Chr(10) + Chr(13) + Chr(10)
                                                ' When the stream size is unknown (0), a blank line
                                                ' takes the place of the size line.
                                                If streamSize > 0 Then
                                                    insufficient_memory_title = insufficient_memory_title + "Stream size: " + formatKiloBytes(streamSize) + " KB" + Chr(13) + Chr(10)
                                                Else
                                                    insufficient_memory_title = insufficient_memory_title + Chr(13) + Chr(10)
                                                End If
                                                insufficient_memory_title = insufficient_memory_title + "Credit remaining: " + formatKiloBytes(remainingCredit) + " KB"
                                                insufficient_memory_title = insufficient_memory_title + Chr(13) + Chr(10) + _
                                                                                                       Chr(13) + Chr(10) + _
                                                                                                       Chr(13) + Chr(10) + _
                                                                                                       Chr(13) + Chr(10) + Chr(13) + Chr(10)
                                                ' The two paid application types are told how much
                                                ' credit they reset to; every other type gets an
                                                ' upgrade note instead.
                                                If _applicationType = "Pro" Or _applicationType = "Premium" Then
                                                    Dim creditRefresh As String = "500,000"
                                                    If _applicationType = "Premium" Then
                                                        creditRefresh = "2,000,000"
                                                    End If
                                                    Dim refreshMonth As Integer = Date.Now.Month
                                                    Dim refreshYear As Integer = Date.Now.Year
                                                    ' The next month is worked out by hand with year
                                                    ' rollover. For example, December 2024 becomes month
                                                    ' 13, which wraps to January of 2025; parseMonth
                                                    ' turns the number into its display name.
                                                    refreshMonth = refreshMonth + 1
                                                    If refreshMonth = 13 Then
                                                        refreshMonth = 1
                                                        refreshYear = refreshYear + 1
                                                    End If
                                                    insufficient_memory_title = insufficient_memory_title + "Your credit will reset to " + creditRefresh + " KB on the 1st " + parseMonth(refreshMonth) + " " + refreshYear.ToString + "."
                                                Else
                                                    insufficient_memory_title = insufficient_memory_title + "Upgrade to myPlayer Pro / Premium for a monthly credit refresh: www.mediaapp.example/upgrade"
                                                End If
                                                showInfo(insufficient_memory_title, "Insufficient Credit")
                                            End If

                                        End If
                                    End If

                                    ' This point is reached after the disk check passed and the
                                    ' credit check either passed or was skipped.
                                    If Not terminate_download Then

                                        ' The delete link is hidden while the transfer starts.
                                        If Not delete_label Is Nothing Then
                                            delete_label.Visible = False
                                        End If

                                        If Not download_label Is Nothing Then
                                            download_label.Text = "Contacting download server .."
                                            download_label.Invalidate()
                                            ' Invalidate followed by DoEvents lets the status text
                                            ' paint on the UI thread before the authentication and
                                            ' server calls that follow.
                                            System.Windows.Forms.Application.DoEvents()
                                        End If

                                        Dim pid As String = ""
                                        ' authenticateDownload is given the full episode size, not
                                        ' the remaining bytes. On failure the method returns with
                                        ' the delete link still hidden.
                                        If authenticateDownload(streamID, requestedSize) Then
                                            If streamSetting = "myplayer" Then
                                                Dim srTitle As String = ""
                                                Dim srSubtitle As String = ""
                                                If title_label IsNot Nothing Then
                                                    ' Titles pass through removeNonFileCompliant, and a
                                                    ' subtitle identical to the title is cleared so the
                                                    ' request does not repeat it.
                                                    srTitle = removeNonFileCompliant(title_label.Text)
                                                End If
                                                If subtitle_label IsNot Nothing Then
                                                    srSubtitle = removeNonFileCompliant(subtitle_label.Text)
                                                End If
                                                If srSubtitle = srTitle Then srSubtitle = ""
                                                ' requestDownloadViaSQL returns the pid that becomes
                                                ' the episode's source. An empty pid abandons the
                                                ' download, leaving the "Contacting download server"
                                                ' text in place.
                                                pid = requestDownloadViaSQL(streamID, srTitle, srSubtitle, requestedSize)
                                                If pid = "" Then Exit Sub
                                            End If
                                        Else
                                            'unable to authenticate download
                                            Exit Sub
                                        End If

                                        ' eThread performs the transfer. On the server route it
                                        ' first receives the new pid and full size, and then
                                        ' resumeDownload starts or continues the stream. If
                                        ' eThread is Nothing, nothing is started.
                                        If Not eThread Is Nothing Then
                                            If streamSetting = "myplayer" Then
                                                eThread.updateEpisodeSource(streamID, pid, requestedSize)
                                            End If
                                            eThread.resumeDownload(streamID)
                                        End If

                                    End If
                                End If

                            ElseIf pb.Name = "pause_button" Then
                                pb.SendToBack()
                                If Not eThread Is Nothing Then
                                    eThread.pauseDownload(True)
                                End If

                            End If

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' The full exception text, stack trace included, is shown to the user.
            showError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Plays a downloaded episode whose base file name is the sender's Tag; the sender can be a
    ''' LinkLabel or a Button. The first existing file among .mov, .mp4 and .mp3 is passed to
    ''' processStream with its path wrapped in double quotes. If none exists, an info message shows
    ''' the expected path. Any other sender, or one with no Tag, does nothing.
    ''' </summary>
    Private Sub viewEpisodeFromDevice(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf (sender) Is LinkLabel Then
            Dim label As LinkLabel = CType(sender, LinkLabel)
            If Not label.Tag Is Nothing Then
                If File.Exists(_options.downloadPath + "\" + label.Tag.ToString() + ".mov") Then
                    processStream("""" + _options.downloadPath + "\" + label.Tag.ToString() + ".mov""")
                ElseIf File.Exists(_options.downloadPath + "\" + label.Tag.ToString() + ".mp4") Then
                    processStream("""" + _options.downloadPath + "\" + label.Tag.ToString() + ".mp4""")
                ElseIf File.Exists(_options.downloadPath + "\" + label.Tag.ToString() + ".mp3") Then
                    processStream("""" + _options.downloadPath + "\" + label.Tag.ToString() + ".mp3""")
                Else
                    showInfo("myPlayer was unable to access the episode requested on your device." + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _options.downloadPath + "\" + label.Tag.ToString() + ".mov/.mp4", "Episode Not Found")
                End If
            End If
        ElseIf TypeOf (sender) Is Button Then
            ' The Button branch mirrors the LinkLabel branch, using the button's Tag.
            Dim btn As Button = CType(sender, Button)
            If Not btn.Tag Is Nothing Then
                If File.Exists(_options.downloadPath + "\" + btn.Tag.ToString() + ".mov") Then
                    processStream("""" + _options.downloadPath + "\" + btn.Tag.ToString() + ".mov""")
                ElseIf File.Exists(_options.downloadPath + "\" + btn.Tag.ToString() + ".mp4") Then
                    processStream("""" + _options.downloadPath + "\" + btn.Tag.ToString() + ".mp4""")
                ElseIf File.Exists(_options.downloadPath + "\" + btn.Tag.ToString() + ".mp3") Then
                    processStream("""" + _options.downloadPath + "\" + btn.Tag.ToString() + ".mp3""")
                Else
                    showInfo("myPlayer was unable to access the episode requested on your device." + Chr(13) + Chr(10) + Chr(13) + Chr(10) + _options.downloadPath + "\" + btn.Tag.ToString() + ".mov/.mp4", "Episode Not Found")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes an episode from two entry points. A LinkLabel in the info panel carries
    ''' "fileName|baseName|size|..." in its Tag. A MenuItem acts on the download library's ListBox
    ''' selection, with the list's Tag naming the .xml file. After a confirmed delete, both paths
    ''' reset the download via initDownloadEpisode and remove matching progress bars. Any exception
    ''' shows one generic message.
    ''' </summary>
    Private Sub deleteEpisodeFromDevice(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim fileNameNoExtension As String = ""
            Dim fileName As String = ""
            Dim deleted As Boolean = False
            If TypeOf (sender) Is LinkLabel Then
                Dim label As LinkLabel = CType(sender, LinkLabel)
                ' Tag example "Show - Part 1|id1|2500000|x": fileName "Show - Part 1",
                ' fileNameNoExtension "id1", fileSize 2,500,000. The size must be followed by
                ' another "|"; otherwise IndexOf returns -1, Substring throws, and the Catch shows
                ' the generic failure message.
                If Not label.Tag Is Nothing AndAlso label.Tag.ToString.IndexOf("|") > -1 Then
                    Dim ltag As String = label.Tag.ToString
                    fileName = ltag.Substring(0, ltag.IndexOf("|"))
                    ltag = ltag.Substring(ltag.IndexOf("|") + 1)
                    fileNameNoExtension = ltag.Substring(0, ltag.IndexOf("|"))
                    ltag = ltag.Substring(ltag.IndexOf("|") + 1)
                    Dim fileSize As Int64 = Int64.Parse(ltag.Substring(0, ltag.IndexOf("|")))

                    Dim cDialog As New ConfirmDialog()
                    cDialog.Text = _applicationName
                    cDialog.fontSize = fontSize
                    cDialog.screenHeight = screenHeight
                    cDialog.screenWidth = screenWidth
                    cDialog.scaleX = scaleX
                    cDialog.scaleY = scaleY
                    ' The Yes and No buttons are left as they are, so the user gets a real choice,
                    ' and only a result of "yes" deletes anything.
                    cDialog.QueryText.Text = "Are you sure you want to delete """ + fileName + """ ?"
                    cDialog.ShowDialog()
                    If cDialog.result = "yes" Then
                        ' Only the first media file found is deleted, in the same .mov/.mp4/.mp3
                        ' order used for playback. The .xml record is named by the base name, not
                        ' the title.
                        If File.Exists(_options.downloadPath + "\" + fileName + ".mov") Then
                            File.Delete(_options.downloadPath + "\" + fileName + ".mov")
                        ElseIf File.Exists(_options.downloadPath + "\" + fileName + ".mp4") Then
                            File.Delete(_options.downloadPath + "\" + fileName + ".mp4")
                        ElseIf File.Exists(_options.downloadPath + "\" + fileName + ".mp3") Then
                            File.Delete(_options.downloadPath + "\" + fileName + ".mp3")
                        End If
                        If File.Exists(_options.downloadPath + "\" + fileNameNoExtension + ".xml") Then
                            File.Delete(_options.downloadPath + "\" + fileNameNoExtension + ".xml")
                        End If
                        ' deleted is set even when no media file existed, so the shared reset
                        ' below still runs.
                        deleted = True
                        ' Returns the info panel to its not-downloaded look: view and delete links
                        ' hidden, the download prompt restored, and the status showing the full
                        ' size from the Tag. Because LinkLabel is a Label, the view and delete
                        ' links are matched here too.
                        If Not _infoPanel Is Nothing Then
                            For Each ctrl As Control In _infoPanel.Controls
                                If TypeOf (ctrl) Is Panel Then
                                    Dim innerpanel As Panel = CType(ctrl, Panel)
                                    For Each innercontrol As Control In innerpanel.Controls
                                        If TypeOf (innercontrol) Is Label Then
                                            Dim label_asType As Label = CType(innercontrol, Label)
                                            Select Case label_asType.Name
                                                Case "view_label"
                                                    label_asType.Visible = False
                                                Case "delete_label"
                                                    label_asType.Visible = False
                                                Case "download_label"
                                                    label_asType.Text = "Download high quality version"
                                                Case "download_status"
                                                    label_asType.Text = "File size: " + formatKiloBytes(fileSize) + " KB"
                                            End Select
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                End If
            ElseIf TypeOf (sender) Is MenuItem Then
                ' Only the first ListBox in the options panel is used; the Exit For after its
                ' block ends the scan even if that list has no Tag.
                If Not _optionsPanel Is Nothing Then
                    For Each control As Control In _optionsPanel.Controls
                        If TypeOf (control) Is ListBox Then
                            Dim lb As ListBox = CType(control, ListBox)
                            If Not lb.Tag Is Nothing Then
                                ' The list's Tag is the selected episode's .xml file name;
                                ' removing ".xml" gives the id that eThread and
                                ' initDownloadEpisode use.
                                fileNameNoExtension = lb.Tag.ToString.Replace(".xml", "")
                                If fileNameNoExtension <> "" Then
                                    If Not eThread Is Nothing Then
                                        ' Deletion is refused while the episode is downloading or
                                        ' pending, or while it is the auto-download target in the
                                        ' "retrieve" state; the user is told to pause first.
                                        Dim downloadStatus As String = eThread.getStatus(fileNameNoExtension)
                                        If downloadStatus = "download" Or downloadStatus = "pending" Or _
                                            (eThread.autodownload = fileNameNoExtension And downloadStatus = "retrieve") Then
                                            Dim cDialog As New ConfirmDialog()
                                            cDialog.Text = _applicationName
                                            cDialog.fontSize = fontSize
                                            cDialog.screenHeight = screenHeight
                                            cDialog.screenWidth = screenWidth
                                            cDialog.scaleX = scaleX
                                            cDialog.scaleY = scaleY
                                            cDialog.QueryTitle.Text = "Deletion Failed"
                                            cDialog.QueryText.Text = "You cannot delete a file whilst it is downloading. Please pause the download before selecting delete."
                                            cDialog.YesButton.Text = "OK"
                                            cDialog.YesButton.Location = New Point(cDialog.YesButton.Location.X + 38, cDialog.YesButton.Location.Y)
                                            cDialog.NoButton.Visible = False
                                            cDialog.ShowDialog()
                                            Exit Sub
                                        End If
                                    End If
                                    ' With no selection nothing is deleted; fileNameNoExtension is
                                    ' already set, but deleted stays False, so the shared reset is
                                    ' skipped.
                                    If lb.SelectedIndex > -1 Then
                                        fileName = lb.Items(lb.SelectedIndex).ToString
                                        If File.Exists(_options.downloadPath + "\" + fileName) Then
                                            Dim cDialog As New ConfirmDialog()
                                            cDialog.Text = _applicationName
                                            cDialog.fontSize = fontSize
                                            cDialog.screenHeight = screenHeight
                                            cDialog.screenWidth = screenWidth
                                            cDialog.scaleX = scaleX
                                            cDialog.scaleY = scaleY
                                            ' The prompt shows the name without its media
                                            ' extension, but the file is deleted by its full
                                            ' listed name.
                                            cDialog.QueryText.Text = "Are you sure you want to delete """ + fileName.Replace(".mov", "").Replace(".mp4", "").Replace(".mp3", "") + """ ?"
                                            cDialog.ShowDialog()
                                            If cDialog.result = "yes" Then
                                                If File.Exists(_options.downloadPath + "\" + fileName) Then
                                                    File.Delete(_options.downloadPath + "\" + fileName)
                                                End If
                                                If Not lb.Tag Is Nothing Then
                                                    If File.Exists(_options.downloadPath + "\" + lb.Tag.ToString) Then
                                                        File.Delete(_options.downloadPath + "\" + lb.Tag.ToString)
                                                    End If
                                                End If
                                                deleted = True
                                                ' The panel is cleared and rebuilt through
                                                ' showDownloadLibrary so the list drops the deleted
                                                ' file. This changes the collection being
                                                ' enumerated, and the Exit For reached right
                                                ' afterwards ends the loop before the enumerator
                                                ' advances.
                                                _optionsPanel.Controls.Clear()
                                                showDownloadLibrary(Nothing, Nothing)
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Shared tail for both entry points. initDownloadEpisode is called with the base name,
            ' 0 bytes and True; resumeDownloadsOnStart passes False. Then every progress-bar
            ' picture box in mypanel whose name starts with "progressbar_" plus the id is blanked
            ' and removed.
            If deleted And fileNameNoExtension <> "" Then

                initDownloadEpisode(fileNameNoExtension, fileName, 0, True)

                Dim episodesToRemove As New ArrayList
                If Not mypanel Is Nothing Then
                    For Each ctrl As Control In mypanel.Controls
                        If TypeOf (ctrl) Is PictureBox Then
                            Dim pBox As PictureBox = CType(ctrl, PictureBox)
                            If pBox.Name.StartsWith("progressbar_" + fileNameNoExtension) Then
                                Dim rm As New System.Resources.ResourceManager(Me.Name + ".Images", System.Reflection.Assembly.Load(_assemblyName))
                                ' A scaleX of 2 selects the full-size blank bar image and any
                                ' other scale the small one; each is copied into a new Bitmap
                                ' before klist is told about the change.
                                If scaleX = 2 Then
                                    pBox.Image = New Bitmap(DirectCast(rm.GetObject("progressbar_blank"), System.Drawing.Image))
                                Else
                                    pBox.Image = New Bitmap(DirectCast(rm.GetObject("progressbar_blank_small"), System.Drawing.Image))
                                End If
                                If Not klist Is Nothing Then
                                    klist.updateImage(pBox)
                                End If
                                ' Matching boxes are collected first and removed after the loop,
                                ' because removing from mypanel.Controls inside the For Each would
                                ' break its enumeration.
                                episodesToRemove.Add(pBox)
                            End If
                        End If
                    Next
                End If

                For i As Integer = 0 To episodesToRemove.Count - 1
                    mypanel.Controls.Remove(CType(episodesToRemove(i), Control))
                Next
            End If
        Catch ex As Exception
            ' Every failure, including a malformed Tag or a locked file, gets this one message.
            showError("Unable to delete episode from device. Please make sure the file is not write protected and is not in use by another application / media player.")
        End Try
    End Sub

    ''' <summary>
    ''' Run at start-up to restart unfinished downloads. It reads each .xml record in the download
    ''' folder whose path contains "\b0" and looks for the matching media file by title. When that
    ''' file is shorter than the recorded size, the episode is queued with a resume offset. Any
    ''' exception is caught and ignored, so start-up continues.
    ''' </summary>
    Friend Sub resumeDownloadsOnStart()
        Try
            If Directory.Exists(_options.downloadPath) Then
                ' Leading backslashes are trimmed only for getFolderFiles; the Directory.Exists
                ' test above uses the untrimmed path.
                Dim searchLocation As String = _options.downloadPath.TrimStart("\"c)
                Dim files As String() = getFolderFiles(searchLocation)

                Dim episodesToDownload As New ArrayList
                Dim episodeTitles As New ArrayList
                Dim bytesToUse As New ArrayList
                Dim episodeSizes As New ArrayList
                For i As Integer = 0 To files.Length - 1
                    ' The id runs from just after the backslash up to ".xml"; for example,
                    ' "...\b0xyz.xml" gives "b0xyz".
                    If files(i).IndexOf("\b0") > -1 And files(i).EndsWith(".xml") Then
                        Dim episodeId As String = files(i).Substring(files(i).IndexOf("\b0") + 1)
                        episodeId = episodeId.Substring(0, episodeId.IndexOf(".xml"))

                        Dim relatedxml As String
                        ' The record is read as plain text and searched with IndexOf rather than
                        ' parsed as XML. Each value runs from the end of its opening tag (7 or 10
                        ' characters) to the next "</".
                        Dim objReader As New StreamReader(files(i))
                        relatedxml = objReader.ReadToEnd()
                        objReader.Close()

                        Dim title As String = ""
                        Dim subtitle As String = ""
                        Dim filesize As Int64 = 0

                        If relatedxml.IndexOf("<title>") > -1 Then
                            title = relatedxml.Substring(relatedxml.IndexOf("<title>") + 7)
                            title = title.Substring(0, title.IndexOf("</"))
                        End If
                        If relatedxml.IndexOf("<subtitle>") > -1 Then
                            subtitle = relatedxml.Substring(relatedxml.IndexOf("<subtitle>") + 10)
                            subtitle = subtitle.Substring(0, subtitle.IndexOf("</"))
                        End If
                        ' filesize is read last because this step cuts relatedxml down to the text
                        ' after <filesize>, which would hide the title and subtitle from the
                        ' searches above. A non-numeric value throws and ends the whole scan
                        ' silently.
                        If relatedxml.IndexOf("<filesize>") > -1 Then
                            relatedxml = relatedxml.Substring(relatedxml.IndexOf("<filesize>") + 10)
                            filesize = Int64.Parse(relatedxml.Substring(0, relatedxml.IndexOf("</")))
                        End If
                        ' The media file is looked up by this "title - subtitle" name, or the
                        ' title alone, not by the id.
                        Dim episodeTitle As String = title
                        If subtitle <> "" Then
                            episodeTitle = episodeTitle + " - " + subtitle
                        End If

                        If File.Exists(_options.downloadPath + "\" + episodeTitle + ".mov") Then
                            Dim fi As New FileInfo(_options.downloadPath + "\" + episodeTitle + ".mov")
                            ' A file counts as incomplete only when the record gives a positive
                            ' size larger than the file's length; complete files and records with
                            ' no size are skipped.
                            If fi.Length < filesize And filesize > 0 Then
                                episodesToDownload.Add(episodeId)
                                episodeTitles.Add(episodeTitle)

                                ' The resume offset steps back 1,048,576 bytes from the current
                                ' length, clamped at 0. A 3,000,000-byte partial file resumes from
                                ' 1,951,424, and a 500,000-byte one from 0.
                                Dim byteCount As Int64 = fi.Length - 1048576L
                                If byteCount < 0 Then byteCount = 0
                                bytesToUse.Add(byteCount)
                                episodeSizes.Add(filesize)
                            End If
                        ElseIf File.Exists(_options.downloadPath + "\" + episodeTitle + ".mp4") Then
                            Dim fi As New FileInfo(_options.downloadPath + "\" + episodeTitle + ".mp4")
                            If fi.Length < filesize And filesize > 0 Then
                                episodesToDownload.Add(episodeId)
                                episodeTitles.Add(episodeTitle)

                                Dim byteCount As Int64 = fi.Length - 1048576L
                                If byteCount < 0 Then byteCount = 0
                                bytesToUse.Add(byteCount)
                                episodeSizes.Add(filesize)
                            End If
                        ElseIf File.Exists(_options.downloadPath + "\" + episodeTitle + ".mp3") Then
                            Dim fi As New FileInfo(_options.downloadPath + "\" + episodeTitle + ".mp3")
                            If fi.Length < filesize And filesize > 0 Then
                                episodesToDownload.Add(episodeId)
                                episodeTitles.Add(episodeTitle)

                                Dim byteCount As Int64 = fi.Length - 1048576L
                                If byteCount < 0 Then byteCount = 0
                                bytesToUse.Add(byteCount)
                                episodeSizes.Add(filesize)
                            End If
                        End If
                    End If
                Next

                ' The four lists stay aligned by index, because each incomplete episode adds
                ' exactly one entry to each.
                If episodesToDownload.Count > 0 Then

                    ' Only the first episode is authenticated, using its full size. On success
                    ' every queued episode is passed to initDownloadEpisode with its title and
                    ' offset, with short sleeps between calls, and the first becomes eThread's
                    ' autodownload target. If authentication fails, nothing is resumed.
                    If authenticateDownload(episodesToDownload(0).ToString, Int64.Parse(episodeSizes(0).ToString)) Then
                        For i As Integer = 0 To episodesToDownload.Count - 1
                            initDownloadEpisode(episodesToDownload(i).ToString, episodeTitles(i).ToString, Int64.Parse(bytesToUse(i).ToString), False)
                            Thread.Sleep(50)
                        Next
                        Thread.Sleep(200)
                        eThread.autodownload = episodesToDownload(0).ToString
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
