' Settings jobs: options and player configuration (J15), font size (J16), default view (J7) and
' the TV and radio channel lists (J6), each run in a fresh working folder, as programPath is "".
Public Class SettingsTests
    Inherits TestPlace

    ''' <summary>
    ''' Every form a test makes is added here, whether through start() or by hand, so Dispose can
    ''' close and free it before the base class restores and deletes the working folder.
    ''' </summary>
    Private ReadOnly _forms As New ArrayList

    ''' <summary>
    ''' VB runs TestPlace's constructor first, so the per-test folder and its options.ini exist
    ''' before this line. DefaultWebProxy is process-wide, so once set it also holds for test
    ''' classes run after this one.
    ''' </summary>
    Public Sub New()
        ' Without the runner's stand-in server every request goes to a closed local port.
        If Environment.GetEnvironmentVariable("http_proxy") Is Nothing Then System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy("http://127.0.0.1:9/")
    End Sub

    ''' <summary>
    ''' Forms are closed and disposed before MyBase.Dispose so that its Settle pass can finalize
    ''' them and pump their last messages.
    ''' </summary>
    Public Overrides Sub Dispose()
        For Each f As Form In _forms
            f.Close() : f.Dispose()
        Next
        MyBase.Dispose()
    End Sub

#Region "helpers"
    ' Shows a new form and pumps until its first page is there and InitThread has built the Menu/View menu.
    Private Function start() As myPlayerPPC.myPlayerPPC
        ' Started tries up to three times and asserts that the first page loaded, so a start that
        ' fails shows up here rather than at a later menu lookup.
        Dim f As myPlayerPPC.myPlayerPPC = Started()
        _forms.Add(f)
        Return f
    End Function

    ''' <summary>
    ''' Unlike TestPlace.ClickMenu, this waits for no loading panel. It runs only one DoEvents pass,
    ''' which is enough for handlers that build a panel at once. A one-item path such as "Save"
    ''' names an item on the form's top menu bar.
    ''' </summary>
    Private Shared Sub click(ByVal f As Form, ByVal ParamArray path() As String)
        MenuAt(f, path).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Find searches every level below the form and takes the first match. No match makes index 0
    ''' throw, and a control of another type makes CType throw.
    ''' </summary>
    Private Shared Function ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Matches exact Text on every nested control via All. It returns Nothing when none matches, so
    ''' callers that cast and click then fail at once.
    ''' </summary>
    Private Shared Function withText(ByVal parent As Control, ByVal text As String) As Control
        Return All(parent).FirstOrDefault(Function(c) c.Text = text)
    End Function

    ''' <summary>
    ''' Reads the private "name" of each entry and joins them with commas in list order, so the
    ''' tests check order as well as content, e.g. two entries give "Sky News (live),MooVee TV". The
    ''' argument must be an ArrayList at runtime.
    ''' </summary>
    Private Shared Function names(ByVal list As Object) As String
        Dim s As New ArrayList
        For Each c As Object In CType(list, ArrayList)
            s.Add(Field(c, "name"))
        Next
        ' The typed String array is what String.Join takes here; a name that is not a String makes
        ' the conversion throw.
        Return String.Join(",", CType(s.ToArray(GetType(String)), String()))
    End Function

    ' The text boxes of the open panel, in the order the panel added them.
    Private Shared Function textBoxes(ByVal f As Form) As ArrayList
        Dim boxes As New ArrayList
        For Each c As Control In CType(Field(f, "_optionsPanel"), Panel).Controls
            If TypeOf c Is TextBox Then boxes.Add(c)
        Next
        Return boxes
    End Function

    Private Shared Function ini() As String
        ' The file is read fresh on each call, so every check sees the last Save.
        Return File.ReadAllText("options.ini")
    End Function

    ' Clicks the first button of the next ConfirmDialog, from a timer, as ShowDialog blocks.
    Private Shared Sub answerConfirm()
        ' A Windows Forms timer ticks on the UI thread, and the modal dialog's own message loop
        ' keeps pumping it, so the tick runs while ShowDialog holds the test.
        Dim t As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each d As Form In Application.OpenForms
                                   If TypeOf d Is myPlayerPPC.ConfirmDialog Then
                                       ' The timer stops before the click, so a dialog opened by
                                       ' that click is not answered too.
                                       t.Stop()
                                       CType(d, myPlayerPPC.ConfirmDialog).YesButton.PerformClick()
                                       ' Leaving the loop at once avoids going on through
                                       ' OpenForms after the click may have closed the dialog.
                                       Exit For
                                   End If
                               Next
                           End Sub
        ' This must run before the click that opens the dialog, because that click does not return
        ' until the dialog closes.
        t.Start()
    End Sub
#End Region

    <Fact>
    Public Sub OptionsSaveAndComeBackAfterRestart_CancelDropsChanges()
        Dim f = start()
        click(f, "Menu", "Options")
        ' As the checks below show, StreamQualityDTV index 2 is saved as "hd" and FontSize index 0
        ' as "smallest".
        ctl(Of ComboBox)(f, "StreamQualityDTV").SelectedIndex = 2
        ctl(Of ComboBox)(f, "FontSize").SelectedIndex = 0
        ctl(Of ComboBox)(f, "LabelSpacing").SelectedIndex = 2
        click(f, "Save")
        ' The trailing vbCrLf makes each check match the whole value, so "smallest" cannot pass
        ' for "small".
        Assert.Contains("streamdtv=hd" & vbCrLf, ini())
        Assert.Contains("fontsize=smallest" & vbCrLf, ini())

        click(f, "Menu", "Options")
        ctl(Of ComboBox)(f, "FontSize").SelectedIndex = 2
        click(f, "Cancel")
        ' Cancel leaves _options at the last saved value, even though the combo was moved to index
        ' 2.
        Assert.Equal("smallest", Field(Field(f, "_options"), "fontSize"))

        ' A second form reads the same options.ini as it starts: "smallest" comes back as fontSize
        ' 6 and as the combo text "Smallest".
        Dim g = start()
        Assert.Equal("hd", Field(Field(g, "_options"), "defaultStreamDTV"))
        Assert.Equal(6, g.fontSize)
        click(g, "Menu", "Options")
        Assert.Equal("Smallest", ctl(Of ComboBox)(g, "FontSize").Text)
    End Sub

    <Fact>
    Public Sub PlayerConfigurationSetsPlayerAndArgumentsPerType()
        Dim f = start()
        click(f, "Menu", "Options")
        ctl(Of Button)(f, "managebutton").PerformClick()
        ' Type index 2 is the radio entry, since label_radio is the label that then shows the
        ' chosen player.
        ctl(Of ComboBox)(f, "combo_type").SelectedIndex = 2
        Dim players = ctl(Of ComboBox)(f, "combo_cmdline")
        players.SelectedIndex = players.Items.IndexOf("\Windows\StreamingPlayer.exe")
        ctl(Of TextBox)(f, "text_cmdlineargs").Text = "-radio %link%"
        Assert.Equal("\Windows\StreamingPlayer.exe", ctl(Of Label)(f, "label_radio").Text)
        click(f, "Save")
        Assert.Contains("radio_player=\Windows\StreamingPlayer.exe" & vbCrLf & "radio_arguments=-radio %link%" & vbCrLf, ini())
        ' The TV player was never touched, so it keeps its "\Windows\wmplayer.exe" value.
        Assert.Contains("tv_player=\Windows\wmplayer.exe" & vbCrLf, ini())
    End Sub

    <Fact>
    Public Sub FontSizeMenuMovesTheCheckAndTheTextSize()
        Dim f = start()
        click(f, "Menu", "Font Size", "Small")
        Assert.True(MenuAt(f, "Menu", "Font Size", "Small").Checked)
        Assert.False(MenuAt(f, "Menu", "Font Size", "Normal").Checked)
        ' "Small" sets fontSize 7, and the options combo is then drawn at 7 points.
        Assert.Equal(7, f.fontSize)
        click(f, "Menu", "Options")
        Assert.Equal(7.0F, ctl(Of ComboBox)(f, "FontSize").Font.Size)
        click(f, "Save")
        Assert.Contains("fontsize=small" & vbCrLf, ini())
        ' A fresh start reads fontsize=small and moves the check to the Small item.
        Assert.True(MenuAt(start(), "Menu", "Font Size", "Small").Checked)
    End Sub

    <Fact>
    Public Sub SetAsDefaultOpensTheViewOnTheNextStart()
        Dim f = start()
        click(f, "View", "Radio Streams", "Favourites")
        ' Set as Default shows a ConfirmDialog modally, so the answer has to be armed before the
        ' click.
        answerConfirm()
        click(f, "View", "Set as Default")
        Assert.Contains("defaultview=live_radio" & vbCrLf, ini())
        Dim g = start()
        Assert.True(MenuAt(g, "View", "Radio Streams", "Favourites").Checked)
        ' The saved view decides the next start's base URL: urlLiveRadio with "&reg=" added.
        Assert.Equal(g.urlLiveRadio & "&reg=", Field(g, "_baseURL"))
    End Sub

    <Fact>
    Public Sub ManageTVChannelsShowAddHideAndRefuseITV()
        Dim f = start()
        click(f, "View", "TV Streams", "Manage TV")
        Dim others = ctl(Of ListBox)(f, "OtherStations")
        others.SelectedIndex = others.Items.IndexOf("MooVee TV")
        CType(withText(f, "< Show Channel"), Button).PerformClick()
        Assert.True(ctl(Of ListBox)(f, "ChannelsLoaded").Items.Contains("MooVee TV"))

        CType(withText(f, "Add Custom ..."), Button).PerformClick()
        Dim boxes = textBoxes(f)
        ' A custom channel is accepted into the shown list when added. Showing it again after
        ' hiding it is refused with the ITV notice (checked below), because of its
        ' "itvbrdbnd-itv1" stream host.
        boxes(0).Text = "ITV Test" : boxes(1).Text = "mms://itvbrdbnd-itv1.example/live"
        click(f, "Save")
        Dim shown = ctl(Of ListBox)(f, "ChannelsLoaded")
        shown.SelectedIndex = shown.Items.IndexOf("ITV Test")
        CType(withText(f, "Hide Channel >"), Button).PerformClick()
        ' The list is looked up again by name rather than reused from the first lookup.
        others = ctl(Of ListBox)(f, "OtherStations")
        others.SelectedIndex = others.Items.IndexOf("ITV Test")
        CType(withText(f, "< Show Channel"), Button).PerformClick()
        Assert.NotNull(withText(f, "ITV no longer broadcasts a live TV format compatible with myPlayer"))
        Assert.False(ctl(Of ListBox)(f, "ChannelsLoaded").Items.Contains("ITV Test"))

        click(f, "Done")
        ' Each line reads name|stream|id|info|visibility. The custom channel has empty id and
        ' info, and is written as hidden because the show was refused.
        Dim lines = File.ReadAllLines("channels.txt")
        Assert.Contains("MooVee TV|mms://stream01.prostream.co.uk/moovee?.wma|moovee|MooVee TV|visible", lines)
        Assert.Contains("ITV Test|mms://itvbrdbnd-itv1.example/live|||hidden", lines)

        Dim g = start()
        click(g, "View", "TV Streams", "Favourites")
        ' A new form's favourites hold only visible lines, in order, so the hidden custom channel
        ' is absent.
        Assert.Equal("Sky News (live),MooVee TV", names(Field(g, "_customLiveTVChannels")))
    End Sub

    <Fact>
    Public Sub ManageRadioAddAndEditWriteStations()
        Dim f = start()
        click(f, "View", "Radio Streams", "Manage Radio")
        CType(withText(f, "Add Custom ..."), Button).PerformClick()
        Dim boxes = textBoxes(f)
        boxes(0).Text = "Test FM" : boxes(1).Text = "http://radio.example/test.mp3" : boxes(2).Text = "feed"
        click(f, "Save")
        Dim shown = ctl(Of ListBox)(f, "ChannelsLoaded")
        shown.SelectedIndex = shown.Items.IndexOf("Test FM")
        click(f, "Edit")
        textBoxes(f)(0).Text = "Test FM 2"
        textBoxes(f)(3).Text = "Edited"
        click(f, "Save")
        Assert.Contains("Test FM 2", ctl(Of ListBox)(f, "ChannelsLoaded").Items.Cast(Of String)())
        click(f, "Done")
        Assert.Contains("Test FM 2|http://radio.example/test.mp3|feed|Edited|visible", File.ReadAllLines("stations.txt"))
        ' The built-in stations are written with the custom one, under the names the code gives
        ' them.
        Assert.Contains("Captial Radio|http://mediaweb.musicradio.com/show.asx?StreamID=1|capitalradio|Capital Radio|visible", File.ReadAllLines("stations.txt"))
    End Sub

    ' options.ini as the code writes and reads it: stream settings always come back "direct",
    ' touchflo always True and showbbctv always False, debugmode is never written, and an older
    ' file's playerpref=specify becomes custom and lends its player to TV and radio.
    <Fact>
    Public Sub OptionsFileRoundTripKeepsItsQuirks()
        ' The form is never shown, so InitThread does not run and only the methods called through
        ' Run act on it.
        Dim f As New myPlayerPPC.myPlayerPPC : _forms.Add(f)
        Dim o = Field(f, "_options")
        SetField(o, "tv_streamSetting", "myplayer") : SetField(o, "touchFlo", False) : SetField(o, "showBBCLiveTV", True)
        SetField(o, "debugmode", True) : SetField(o, "thumbQuality", "178_100") : SetField(o, "fontSize", "small")
        Run(f, "saveOptionsToFile")
        ' thumbQuality "178_100" is written as "high", and loading "high" (below) gives "178_100"
        ' again.
        Assert.Contains("thumbquality=high" & vbCrLf, ini())
        Assert.DoesNotContain("debugmode", ini())

        Dim g As New myPlayerPPC.myPlayerPPC : _forms.Add(g)
        Run(g, "loadOptions", False)
        Dim p = Field(g, "_options")
        Assert.Equal("direct", Field(p, "tv_streamSetting"))
        Assert.True(CBool(Field(p, "touchFlo")))
        Assert.False(CBool(Field(p, "showBBCLiveTV")))
        Assert.False(CBool(Field(p, "debugmode")))
        Assert.Equal("178_100", Field(p, "thumbQuality"))
        Assert.Equal(7, g.fontSize)
        Assert.True(CType(Field(g, "_menuFontSmall"), MenuItem).Checked)

        ' This is an older layout: "specify" becomes "custom", the quoted player path loses its
        ' quotes and goes to tv_cmdline, "iplayer_radio" becomes "live_radio", and "VeryHigh"
        ' becomes "512_288".
        File.WriteAllText("options.ini", "playerpref=specify" & vbCrLf & "player=""\Old\player.exe""" & vbCrLf & "tv_player=\Windows\wmplayer.exe" & vbCrLf & "defaultview=iplayer_radio" & vbCrLf & "thumbquality=VeryHigh" & vbCrLf)
        Dim h As New myPlayerPPC.myPlayerPPC : _forms.Add(h)
        Run(h, "loadOptions", False)
        Dim q = Field(h, "_options")
        Assert.Equal("custom", Field(q, "playerPref"))
        Assert.Equal("\Old\player.exe", Field(q, "tv_cmdline"))
        Assert.Equal("live_radio", Field(q, "defaultView"))
        Assert.Equal("512_288", Field(q, "thumbQuality"))
    End Sub

    ' channels.txt: a line whose stream is a built-in's reuses that channel, ITV broadband lines
    ' are dropped; stations.txt: a line whose name is a built-in's overrides its stream, and with
    ' no visible line the first line's station is the one shown.
    <Fact>
    Public Sub ChannelFileLinesMergeWithTheBuiltIns()
        ' The Sky line's stream matches a built-in channel's, so it merges into "Sky News (live)"
        ' and lends it the info "News". The ITV line is dropped, and "Mine" is added after the
        ' built-ins.
        File.WriteAllLines("channels.txt", {"Sky|mms://live1.wm.skynews.servecast.net/skynews_wmlz_live300k|skynews|News|hidden", "Mine|rtsp://tv.example/mine|feed|My TV|visible", "ITV|mms://itvbrdbnd-itv1.example/x|||visible"})
        File.WriteAllLines("stations.txt", {"Classic FM|http://radio.example/classic|classicfm|Classic|hidden", "Other|http://radio.example/other|feed|Other|hidden"})
        Dim f As New myPlayerPPC.myPlayerPPC : _forms.Add(f)
        Run(f, "initChannels", False)
        Assert.Equal("Sky News (live),MooVee TV,ESPN Sports,Mine", names(Field(f, "_additionalLiveTVChannels")))
        ' Sky's line is hidden, so only "Mine" is shown.
        Assert.Equal("Mine", names(Field(f, "_customLiveTVChannels")))
        Assert.Equal("News", Field(CType(Field(f, "_additionalLiveTVChannels"), ArrayList)(0), "info"))
        Run(f, "initStations")
        ' "Classic FM" keeps its built-in place, third, and "Other" goes last.
        Assert.Equal("Captial Radio,Captial Gold,Classic FM,Choice FM,Other", names(Field(f, "_additionalLiveRadioStations")))
        Dim shown = CType(Field(f, "_customLiveRadioStations"), ArrayList)
        ' Both station lines are hidden, so the first one's station is shown anyway, with the
        ' stream from the file.
        Assert.Equal("Classic FM", names(shown))
        Assert.Equal("http://radio.example/classic", Field(shown(0), "stream"))
    End Sub

    ' defaultview= as initURL reads it: each view checks its menu and sets the first page; the
    ' retired Hulu views open 4oD with a notice, anything unknown opens Digital TV.
    <Theory>
    <InlineData("live_radio", "_menuLiveRadio", "http://203.0.113.10/content.aspx?channel=radio&platform=WinMobile&ver=2.300&reg=")>
    <InlineData("global_feeds", "_menuLiveTVIndex", "http://www.todaypda.com/en/stream/television.html")>
    <InlineData("live_tv", "_menuLiveTV", "http://203.0.113.10/content.aspx?channel=hdtv&category=LiveTV&user=&pwd=&reg=")>
    <InlineData("simpsons", "_menuFourOnDemand", "http://203.0.113.10/content.aspx?channel=four&ver=2.300&reg=")>
    <InlineData("unknown", "_menuLiveHDTV", "http://203.0.113.10/content.aspx?channel=hdtv&ver=2.300&user=&pwd=&reg=")>
    Public Sub DefaultViewOpensItsPage(ByVal view As String, ByVal checked As String, ByVal url As String)
        ' initURL runs on an unshown form with only defaultView set.
        Dim f As New myPlayerPPC.myPlayerPPC : _forms.Add(f)
        SetField(Field(f, "_options"), "defaultView", view)
        Run(f, "initURL")
        Assert.True(CType(Field(f, checked), MenuItem).Checked)
        ' Only the rows with "&user=&pwd=" change here: the form's siteuser and sitepwd are filled
        ' in. The other expected URLs are compared as they stand.
        Assert.Equal(url.Replace("&user=&pwd=", "&user=" & f.siteuser & "&pwd=" & f.sitepwd), Field(f, "_baseURL"))
        ' Only the "simpsons" row also rewrites defaultView to "catchup_4od" and leaves a notice.
        If view = "simpsons" Then
            Assert.Equal("catchup_4od", Field(Field(f, "_options"), "defaultView"))
            Assert.StartsWith("Hulu is no longer accessible", CStr(Field(f, "_privateMessage")))
        End If
    End Sub
End Class
