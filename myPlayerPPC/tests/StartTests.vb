Public Class StartTests
    Inherits TestPlace

    ''' <summary>
    ''' The start as Main runs it, against the stand-in server behind http_proxy: once the page has
    ''' loaded (the splash is gone), the Digital TV page has a row for every catalogue channel
    ''' flagged dtv: its name, and a thumbnail tagged with its "[live]-" stream.
    ''' </summary>
    <Fact>
    Public Sub StartShowsDigitalTVChannels()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Dim panel As Panel = Field(form, "_mypanel")
            Dim titles As List(Of String) = panel.Controls.OfType(Of TextBox).Select(Function(t) t.Text).ToList()
            Dim tags As List(Of String) = panel.Controls.OfType(Of PictureBox).Where(Function(p) p.Tag IsNot Nothing).Select(Function(p) p.Tag.ToString()).ToList()
            Dim channels As List(Of XElement) = Catalogue.Element("channels").Elements("channel").Where(Function(c) c.@dtv = "true").ToList()
            Assert.NotEmpty(channels)
            For Each channel As XElement In channels
                Assert.Contains(channel.@name, titles)
                Assert.Contains(tags, Function(t) t.StartsWith("[live]-" & channel.@id & "_"))
            Next
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The loader's lists as parseHTML takes them, on a search page: the header logo at index 0,
    ''' then per row its picture, its episode tag and its title at one index. A picture followed
    ''' by an audio_rollover line is one parseHTML passes over without counting, so it gets no
    ''' entry, or every row after it would show the next row's picture and tag.
    ''' </summary>
    <Fact>
    Public Sub LoaderListsFollowParseHTMLRows()
        Dim html As String = String.Join(vbLf, New String() {
            "<div><img class=""logo"" src=""http://203.0.113.10/images/logo/iplayer.png"" /></div>",
            "<h2>Search results</h2>",
            "<a href=""/mobile/iplayer/episode/b00t0001""><img src=""http://203.0.113.10/images/episode/b00t0001_86_48.png"" /></a>",
            "<h3>Harbour Lights</h3><p>Series 1 - Episode 1</p>",
            "<a href=""/mobile/iplayer/episode/b00r0001""><img src=""http://203.0.113.10/images/episode/b00r0001_86_48.png"" /></a>",
            "<img src=""audio_rollover.png"" /><h3>Radio Play</h3><p>Part 1</p>",
            "<a href=""/mobile/iplayer/episode/b00t0011""><img src=""http://203.0.113.10/images/episode/b00t0011_86_48.png"" /></a>",
            "<h3>Country Cooks</h3><p>Autumn Harvest</p>",
            "<footer />"})
        Dim loader As New myPlayerPPC.LoadingThread
        loader.initThread(New myPlayerPPC.myPlayerPPC, "http://203.0.113.10/content.aspx?channel=iplayer&category=search_harbour", New myPlayerPPC.optionSettings)
        Dim proginfo As New ArrayList, imagelist As New ArrayList, episodelist As New ArrayList
        loader.readPage(html, proginfo, imagelist, episodelist)

        Assert.Equal(New Object() {"http://203.0.113.10/images/logo/iplayer.png", "http://203.0.113.10/images/episode/b00t0001_86_48.png", "http://203.0.113.10/images/episode/b00t0011_86_48.png"}, imagelist.ToArray())
        Assert.Equal(New Object() {"", "episode/b00t0001", "episode/b00t0011"}, episodelist.ToArray())
        Assert.Equal(New Object() {"<h3>Harbour Lights</h3><p>Series 1 - Episode 1</p>", "<h3>Country Cooks</h3><p>Autumn Harvest</p>"}, proginfo.ToArray())
    End Sub
End Class
