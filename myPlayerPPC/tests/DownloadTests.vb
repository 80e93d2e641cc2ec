''' <summary>
''' Downloads (J12), the download library (J13) and its settings (J14), against the stand-in
''' server: episodes of the catalogue's "shortstories" programme, whose media files the server
''' generates (byte i is i mod 251).
''' </summary>
Public Class DownloadTests
    Inherits TestPlace

    ''' <summary>
    ''' Each test instance gets its own download folder under the temp path, named with a GUID in
    ''' "N" form (32 hex digits, no hyphens), so parallel or leftover runs never share files;
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "dltest-" & Guid.NewGuid().ToString("N"))
    Private _form As myPlayerPPC.myPlayerPPC
    ''' <summary>
    ''' Titles of the confirm dialogs the timer answered, in order; tests assert Single() on it, so
    ''' exactly one dialog must have opened.
    ''' </summary>
    Private _dialogs As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread only while messages are pumped, such as by the
    ''' Application.DoEvents calls in Call_ and MenuClick, so dialogs are answered between test
    ''' steps.
    ''' </summary>
    Private _answer As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        Directory.CreateDirectory(_folder)
        ' Every test starts with zero credit, so Download shows the credit notice until a test
        ' raises the credit.
        SetCredit(0)
    End Sub

    Public Overrides Sub Dispose()
        ' The timer goes first so no tick can click a dialog of a form that is closing.
        _answer.Dispose()
        If _form IsNot Nothing Then
            _form.Close()
            _form.Dispose()
        End If
        ' A download stopping with the form may still be closing its file.
        For attempt As Integer = 1 To 20
            ' Up to 20 tries 100 ms apart, about 2 seconds in all; if every try fails the folder
            ' is left and no error is raised.
            Try
                Directory.Delete(_folder, True)
                Exit For
            Catch ex As IOException
                Thread.Sleep(100)
            End Try
        Next
        MyBase.Dispose()
    End Sub

    ''' <summary>J12: unpaid, Download shows the credit notice; with credit it downloads, pauses and resumes.</summary>
    <Fact>
    Public Sub DownloadPausesAndResumes()
        Start()
        Dim panel As Hashtable = OpenInfo("b00d0012")
        Click("downloadEpisode", panel("download_button"))
        ' Without credit the download does not start; the info panel's title changes to the notice
        ' instead.
        Assert.Equal("Insufficient Credit", InfoControls()("title_label").Text)

        SetCredit(100000000)
        ' The panel is closed and opened again so that it is built with the new credit.
        Call_("closeInfo", Nothing, EventArgs.Empty)
        panel = OpenInfo("b00d0012")
        ' A download is saved in the download folder as "title - subtitle.mp4".
        Dim media As String = Path.Combine(_folder, "Short Stories - The Long Night.mp4")
        Click("downloadEpisode", panel("download_button"))
        ' Waiting for the first bytes makes sure the pause below interrupts a partly written file.
        WaitFor(Function() File.Exists(media) AndAlso New FileInfo(media).Length > 0)
        Click("downloadEpisode", panel("pause_button"))
        ' An empty status means the episode thread no longer lists the episode as downloading; the
        ' 4,194 KB total matches 4,194,304 bytes counted in thousands.
        WaitFor(Function() Status("b00d0012") = "" AndAlso panel("download_status").Text.EndsWith(" of 4,194 KB"))
        ' Between 1 byte and one byte short of the full size, which proves the file is only part
        ' done.
        Assert.InRange(New FileInfo(media).Length, 1, 4194303)

        Click("downloadEpisode", panel("download_button"))
        WaitFor(Function() panel("download_label").Text = "This episode is on your device")
        ' Every byte must follow i mod 251, so a resume that skipped or repeated any range fails
        ' here.
        AssertMedia(media, 4194304)
        ' Beside each media file the download writes id.xml holding the title, subtitle and full
        ' size.
        Dim xml As String = File.ReadAllText(Path.Combine(_folder, "b00d0012.xml"))
        Assert.Contains("<title>Short Stories</title>", xml)
        Assert.Contains("<subtitle>The Long Night</subtitle>", xml)
        Assert.Contains("<filesize>4194304</filesize>", xml)
        Assert.True(panel("delete_label").Visible)
    End Sub

    ''' <summary>
    ''' J12 at start: a part-downloaded episode resumes 1 MB before the end of its file, so a
    ''' damaged tail is downloaded again.
    ''' </summary>
    <Fact>
    Public Sub ResumeOnStartRedownloadsTheLastMegabyte()
        Dim media As String = Path.Combine(_folder, "Short Stories - The Lighthouse.mp4")
        ' 1,572,864 bytes (1.5 MB), of which only the first 1,048,576 get the pattern; the last
        ' 524,288 stay zero as a damaged tail.
        Dim part(1572863) As Byte
        For i As Integer = 0 To 1048575
            part(i) = CByte(i Mod 251)
        Next
        File.WriteAllBytes(media, part)
        ' The xml names the full size of 3 MB; resuming 1 MB before the 1.5 MB end starts at 512
        ' KB, which is before the zero tail, so the tail is written again.
        WriteXml("b00d0011", "The Lighthouse", 3145728)
        Start("download_onstart=True")
        WaitFor(Function() New FileInfo(media).Length = 3145728 AndAlso Status("b00d0011") = "")
        AssertMedia(media, 3145728)
    End Sub

    ''' <summary>J12: the free-space check and a download folder that is not there.</summary>
    <Fact>
    Public Sub DownloadChecksSpaceAndFolder()
        Start()
        Dim panel As Hashtable = OpenInfo("b00d0013")
        Click("downloadEpisode", panel("download_button"))
        Assert.Equal("Insufficient Memory", _dialogs.Single())

        ' With the folder gone, the second click opens the download settings panel reporting the
        ' path instead of downloading.
        Directory.Delete(_folder)
        Click("downloadEpisode", panel("download_button"))
        Dim settings As Panel = Field("_optionsPanel")
        Assert.Equal("DownloadSettings", settings.Name)
        Assert.Equal("Unable to access path specified", settings.Controls("memory_used").Text)
        ' The folder is recreated; otherwise Dispose's Directory.Delete would throw
        ' DirectoryNotFoundException, an IOException, on all 20 tries.
        Directory.CreateDirectory(_folder)
    End Sub

    ''' <summary>J13: the library lists and sorts the files, plays one and deletes the other.</summary>
    <Fact>
    Public Sub LibraryListsSortsPlaysAndDeletes()
        ' 3,000 bytes, the same size its xml states.
        File.WriteAllBytes(Path.Combine(_folder, "Short Stories - The Lighthouse.mp4"), New Byte(2999) {})
        WriteXml("b00d0011", "The Lighthouse", 3000)
        File.WriteAllBytes(Path.Combine(_folder, "Short Stories - The Long Night.mp4"), New Byte(3999) {})
        WriteXml("b00d0012", "The Long Night", 4000)
        Start("library_sortorder=name")
        MenuClick("View", "Downloads", "Library")
        Dim library As Panel = Field("_optionsPanel")
        Dim list As ListBox = library.Controls("download_list")
        Assert.Equal({"Short Stories - The Lighthouse.mp4", "Short Stories - The Long Night.mp4"}, list.Items.Cast(Of String)())

        ' Index 2 picks size order, as options.ini then shows; Long Night (4,000 bytes) comes
        ' before Lighthouse (3,000), larger first.
        library.Controls.OfType(Of ComboBox).Single().SelectedIndex = 2
        ' The list is looked up again so the assertion reads the list as shown after the sort.
        list = library.Controls("download_list")
        Assert.Equal({"Short Stories - The Long Night.mp4", "Short Stories - The Lighthouse.mp4"}, list.Items.Cast(Of String)())
        Assert.Contains("library_sortorder=size", File.ReadAllText("options.ini"))

        ' The log is removed so any text it holds afterwards comes from this View click.
        File.Delete("player.log")
        CType(library.Controls("view_button"), Button).PerformClick()
        WaitFor(Function() File.Exists("player.log") AndAlso File.ReadAllText("player.log") <> "")
        Assert.Contains("Short Stories - The Long Night.mp4", File.ReadAllText("player.log"))

        ' After the size sort, index 1 is The Lighthouse.
        list.SelectedIndex = 1
        MenuClick("Delete")
        Assert.False(File.Exists(Path.Combine(_folder, "Short Stories - The Lighthouse.mp4")))
        ' Deleting from the library removes the episode's xml together with its media file.
        Assert.False(File.Exists(Path.Combine(_folder, "b00d0011.xml")))
        Assert.Equal({"Short Stories - The Long Night.mp4"}, CType(library.Controls("download_list"), ListBox).Items.Cast(Of String)())
    End Sub

    ''' <summary>J14: settings show the folder's space; Save moves the files to another folder.</summary>
    <Fact>
    Public Sub SettingsShowSpaceAndMoveFolder()
        File.WriteAllBytes(Path.Combine(_folder, "Short Stories - The Lighthouse.mp4"), New Byte(2999) {})
        WriteXml("b00d0011", "The Lighthouse", 3000)
        Start()
        MenuClick("View", "Downloads", "Settings")
        Dim settings As Panel = Field("_optionsPanel")
        ' 3,000 bytes show as 3 KB, counting in thousands.
        Assert.Equal("Total memory used: 3 KB", settings.Controls("memory_used").Text)
        ' The leading digit must be 1 to 9, so zero free space fails.
        Assert.Matches("^Memory available: [1-9][0-9,]* KB$", settings.Controls("memory_available").Text)

        Dim moved As String = Path.Combine(_folder, "moved")
        Directory.CreateDirectory(moved)
        settings.Controls("download_folder").Text = moved
        MenuClick("Save")
        ' Saving a new folder while files exist asks to move them; the timer answers Yes.
        Assert.Equal("Move Existing Files", _dialogs.Single())
        Assert.True(File.Exists(Path.Combine(moved, "Short Stories - The Lighthouse.mp4")))
        Assert.True(File.Exists(Path.Combine(moved, "b00d0011.xml")))
        Assert.Contains("download_path=" & moved & vbCrLf, File.ReadAllText("options.ini"))
    End Sub

    ''' <summary>The library refuses to delete an episode while it downloads.</summary>
    <Fact>
    Public Sub LibraryRefusesDeleteWhileDownloading()
        ' A 1 MB file whose xml expects 3 MB, so download_onstart resumes it and it stays
        ' downloading long enough to meet the delete.
        File.WriteAllBytes(Path.Combine(_folder, "Short Stories - The Lighthouse.mp4"), New Byte(1048575) {})
        WriteXml("b00d0011", "The Lighthouse", 3145728)
        Start("download_onstart=True")
        WaitFor(Function() Status("b00d0011") = "download")
        MenuClick("View", "Downloads", "Library")
        MenuClick("Delete")
        Assert.Equal("Deletion Failed", _dialogs.Single())
    End Sub

    ' --- helpers ---

    ''' <summary>options.ini with the download folder (and the lines given), then the form, shown and started.</summary>
    Private Sub Start(ByVal ParamArray lines As String())
        ' Lines are appended; both the player and the TV player are set to the test's Player.
        File.AppendAllText("options.ini", "download_path=" & _folder & vbCrLf & "player=" & Player & vbCrLf & "tv_player=" & Player & vbCrLf & String.Join("", lines.Select(Function(l) l & vbCrLf)))
        _form = Started()
        ' Dialogs the program opens are answered Yes, and their titles noted.
        AddHandler _answer.Tick, Sub()
                                   ' The list is copied because clicking Yes can close forms while
                                   ' OpenForms is being walked.
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If TypeOf f Is myPlayerPPC.ConfirmDialog AndAlso f.Visible Then
                                           Dim d As myPlayerPPC.ConfirmDialog = CType(f, myPlayerPPC.ConfirmDialog)
                                           _dialogs.Add(d.QueryTitle.Text)
                                           d.YesButton.PerformClick()
                                       End If
                                   Next
                               End Sub
        _answer.Start()
    End Sub

    ''' <summary>The info panel of a catalogue episode, as InfoThread hands it to the form, once retrieved.</summary>
    Private Function OpenInfo(ByVal id As String) As Hashtable
        Dim episode As XElement = Catalogue.Descendants("episode").Single(Function(e) e.@id = id)
        ' An open info panel is closed first so the new one replaces it.
        If Field("_infoPanel") IsNot Nothing Then Call_("closeInfo", Nothing, EventArgs.Empty)
        SetField("_baseURL", "http://203.0.113.10/content.aspx?channel=iplayer&category=default")
        ' Arguments in order: title, subtitle, duration, availability, description, the row tag
        ' "episode/" plus the id, and an empty string.
        Call_("processInfo", episode.Parent.@title, episode.@subtitle, episode.@duration, episode.@availability, episode.@description, "episode/" & id, "")
        ' The panel counts as ready once its download status has text.
        WaitFor(Function() InfoControls()("download_status").Text <> "")
        Return InfoControls()
    End Function

    Private Function InfoControls() As Hashtable
        Dim controls As New Hashtable
        ' The named controls sit inside the first child of the info panel; unnamed ones are
        ' skipped, and a repeated name keeps the last control.
        For Each c As Control In CType(Field("_infoPanel"), Panel).Controls(0).Controls
            If c.Name <> "" Then controls(c.Name) = c
        Next
        Return controls
    End Function

    Private Sub WriteXml(ByVal id As String, ByVal subtitle As String, ByVal size As Long)
        File.WriteAllText(Path.Combine(_folder, id & ".xml"), "<episode><title>Short Stories</title><subtitle>" & subtitle & "</subtitle><filesize>" & size & "</filesize></episode>")
    End Sub

    Private Shared Sub AssertMedia(ByVal file As String, ByVal size As Long)
        Dim bytes As Byte() = IO.File.ReadAllBytes(file)
        Assert.Equal(size, bytes.LongLength)
        For i As Integer = 0 To bytes.Length - 1
            If bytes(i) <> i Mod 251 Then Assert.Fail("byte " & i & " is " & bytes(i))
        Next
    End Sub

    Private Function Status(ByVal id As String) As String
        Dim episodes As Object = Field("eThread")
        ' Before the episode thread exists there is no status to read, so Nothing is returned.
        If episodes Is Nothing Then Return Nothing
        Return CType(episodes, myPlayerPPC.EpisodeThread).getStatus(id)
    End Function

    Private Sub MenuClick(ByVal ParamArray path As String())
        MenuAt(_form, path).PerformClick()
        ' Pumping messages lets queued UI work and the dialog timer run before the test goes on.
        Application.DoEvents()
    End Sub

    Private Sub Click(ByVal handler As String, ByVal control As Control)
        Call_(handler, control, EventArgs.Empty)
    End Sub

    Private Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        ' A wait that times out fails the test with "timed out" instead of returning False.
        Assert.True(TestPlace.WaitFor(condition, seconds), "timed out")
    End Sub

    Private Function Field(ByVal name As String) As Object
        Return TestPlace.Field(_form, name)
    End Function

    Private Sub SetField(ByVal name As String, ByVal value As Object)
        TestPlace.SetField(_form, name, value)
    End Sub

    Private Sub Call_(ByVal method As String, ByVal ParamArray args As Object())
        ' The form's member is invoked by name, then messages are pumped as MenuClick does.
        Run(_form, method, args)
        Application.DoEvents()
    End Sub
End Class
