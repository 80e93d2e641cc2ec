''' <summary>
''' Live TV favourites (J2), the global TV index (J4) and live radio (J5), opened through the View
''' menu against the stand-in server, each in a working folder of its own, where channels.txt and
''' stations.txt are written before the form starts.
''' </summary>
Public Class LiveTests
    Inherits TestPlace


    ''' <summary>
    ''' channels.txt: a built-in channel with its info, then two channels without info (in another
    ''' order than the guide's), and a hidden one. The page shows the visible ones in file order,
    ''' tagged with their streams; the guide fills each info-less channel's boxes with its own
    ''' programmes: now a title, next "h:mm am|pm: title".
    ''' </summary>
    <Fact>
    Public Sub FavouritesShowChannelsTxtWithTheGuidesNowAndNext()
        File.WriteAllText("channels.txt", "Sky News (live)|mms://live1.wm.skynews.servecast.net/skynews_wmlz_live300k|skynews|All the Latest News|visible" & vbCrLf &
                          "BBC News|mms://live.tv.example/bbcnews|feed||visible" & vbCrLf &
                          "BBC One|mms://live.tv.example/bbc1|feed||visible" & vbCrLf &
                          "BBC Two|mms://live.tv.example/bbc2|feed||hidden" & vbCrLf)
        Dim form As myPlayerPPC.myPlayerPPC = Open()
        Try
            ClickMenu(form, "View", "TV Streams", "Favourites")
            Assert.Equal(New String() {"mms://live1.wm.skynews.servecast.net/skynews_wmlz_live300k", "mms://live.tv.example/bbcnews", "mms://live.tv.example/bbc1"}, Tags(form))
            Dim boxes As List(Of TextBox) = CType(Field(form, "_mypanel"), Panel).Controls.OfType(Of TextBox).ToList()
            Assert.Equal(New String() {"Sky News (live)", "All the Latest News"}, boxes.Where(Function(b) b.Name = "SKYNEWS(LIVE)").Select(Function(b) b.Text))

            Dim nowBoxes As ArrayList = Field(form, "_customNow")
            Dim nextBoxes As ArrayList = Field(form, "_customNext")
            Assert.True(WaitFor(Function() nowBoxes.Cast(Of TextBox).All(Function(b) b.Text <> ""), 10))
            For i As Integer = 0 To nowBoxes.Count - 1
                Dim name As String = CType(nowBoxes(i), TextBox).Name
                Dim channel As XElement = Catalogue.Element("channels").Elements("channel").First(Function(c) c.@name.Replace(" ", "").ToUpper = name)
                Dim titles As List(Of String) = Catalogue.Element("guide").Elements("listing").First(Function(l) l.@channel = channel.@id).Elements("slot").Select(Function(s) s.@title).ToList()
                Assert.Contains(CType(nowBoxes(i), TextBox).Text, titles)
                Assert.Matches("^\d{1,2}:\d\d [ap]m: (.+)$", CType(nextBoxes(i), TextBox).Text)
                Assert.Contains(CType(nextBoxes(i), TextBox).Text.Substring(CType(nextBoxes(i), TextBox).Text.IndexOf(": ") + 2), titles)
            Next
            Assert.Equal(2, nowBoxes.Count)
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Full Index lists the catalogue's countries; a country lists its feeds; tapping a feed plays
    ''' the stream its .asx names (through the feed's page and its play/ page); Add to Favourites
    ''' writes the feed to channels.txt, and Favourites then shows it.
    ''' </summary>
    <Fact>
    Public Sub FullIndexPlaysAFeedAndAddsItToTheFavourites()
        Dim country As XElement = Catalogue.Element("tvindex").Elements("country").Skip(1).First()
        Dim feed As XElement = country.Elements("feed").Last()
        Dim form As myPlayerPPC.myPlayerPPC = Open()
        Try
            CType(Field(form, "_options"), myPlayerPPC.optionSettings).tv_cmdline = player
            ClickMenu(form, "View", "TV Streams", "Full Index")
            Assert.Equal(Catalogue.Element("tvindex").Elements("country").Select(Function(c) c.@name), Links(form).Select(Function(l) l.Text))
            Tap(form, Links(form).First(Function(l) l.Text = country.@name))
            Assert.Equal(country.Elements("feed").Select(Function(f) f.@name), Links(form).Select(Function(l) l.Text))

            Dim played As Integer = If(File.Exists("player.log"), File.ReadAllLines("player.log").Length, 0)
            Tap(form, Links(form).First(Function(l) l.Text = feed.@name))
            Assert.True(WaitFor(Function() File.Exists("player.log") AndAlso File.ReadAllLines("player.log").Length > played, 10))
            Assert.Equal(feed.@stream, File.ReadAllLines("player.log")(played))

            Dim link As String = "http://www.todaypda.com/en/stream/television_channel_" & feed.@id & ".html"
            Dim confirm As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler confirm.Tick, Sub() Application.OpenForms.OfType(Of myPlayerPPC.ConfirmDialog).ToList().ForEach(Sub(d) d.YesButton.PerformClick())
            confirm.Start()
            Tap(form, CType(Field(form, "_mypanel"), Panel).Controls.OfType(Of LinkLabel).First(Function(l) l.Name = "add_favourite"))
            confirm.Stop()
            Assert.Contains(feed.@name & "|" & link & "|feed|" & feed.@name & "|visible", File.ReadAllLines("channels.txt"))
            ClickMenu(form, "View", "TV Streams", "Favourites")
            Assert.Contains(link, Tags(form))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The radio page shows the catalogue's live radio stations as rows (title, info, stream),
    ''' then the stations stations.txt marks visible, each tagged with its stream unchanged.
    ''' </summary>
    <Fact>
    Public Sub RadioFavouritesShowThePagesStationsThenStationsTxt()
        File.WriteAllText("stations.txt", "Classic FM|http://mediaweb.musicradio.com/show.asx?StreamID=2|classicfm|Classic FM|hidden" & vbCrLf &
                          "Choice FM|http://mediaweb.musicradio.com/show.asx?StreamID=8|choicefm|Choice FM|visible" & vbCrLf &
                          "Jazz Live|rtsp://radio.example/jazz|feed|Late jazz|visible" & vbCrLf)
        Dim form As myPlayerPPC.myPlayerPPC = Open()
        Try
            ClickMenu(form, "View", "Radio Streams", "Favourites")
            Dim stations As List(Of XElement) = Catalogue.Element("liveradio").Elements("station").ToList()
            Assert.Equal(stations.Select(Function(s) s.@stream).Concat({"http://mediaweb.musicradio.com/show.asx?StreamID=8", "rtsp://radio.example/jazz"}), Tags(form))
            Dim texts As List(Of String) = CType(Field(form, "_mypanel"), Panel).Controls.OfType(Of Control).Select(Function(c) c.Text).ToList()
            For Each station As XElement In stations
                Assert.Contains(station.@name, texts)
                Assert.Contains(station.@info, texts)
            Next
            Assert.Contains("Late jazz", texts)
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The live TV page draws the favourite channels where its end marker is: the same page
    ''' without the marker shows none of them.
    ''' </summary>
    <Fact>
    Public Sub LiveChannelsNeedTheEndMarker()
        Dim form As myPlayerPPC.myPlayerPPC = Open()
        Try
            ClickMenu(form, "View", "TV Streams", "Favourites")
            Assert.NotEmpty(Tags(form))
            Dim page As String = CStr(Field(form, "_currentHTML"))
            Run(form, "clearPanel")
            form.parseHTML(page.Replace("<footer />", ""), New ArrayList, New ArrayList From {""}, New ArrayList From {""})
            Assert.Empty(Tags(form))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>The form, shown and past its first page.</summary>
    Private Shared Function Open() As myPlayerPPC.myPlayerPPC
        Return Started()
    End Function

    ''' <summary>Waits until the page (or stream) started by action has finished loading.</summary>
    Private Shared Sub Await(ByVal form As myPlayerPPC.myPlayerPPC, ByVal action As Action)
        action()
        Dim loading As Panel = Field(form, "_loadingPanel")
        WaitFor(Function() Not loading.Visible, 10)
    End Sub

    ''' <summary>A tap on the control, through the form's MouseUp as the kinetic list passes it on.</summary>
    Private Shared Sub Tap(ByVal form As myPlayerPPC.myPlayerPPC, ByVal target As Control)
        Dim y As Integer = target.Top + 4 - CInt(Field(form, "_slidingY"))
        Await(form, Sub() Run(form, "myPlayerPPC_MouseUp", form, New MouseEventArgs(MouseButtons.Left, 1, target.Left + 4, y, 0)))
    End Sub

    ''' <summary>The page's category links (buttons on large screens), in page order.</summary>
    Private Shared Function Links(ByVal form As myPlayerPPC.myPlayerPPC) As List(Of Control)
        Return CType(Field(form, "_programmeCategories"), ArrayList).Cast(Of Control).ToList()
    End Function

    ''' <summary>The tags of the page's rows (thumbnails), in page order.</summary>
    Private Shared Function Tags(ByVal form As myPlayerPPC.myPlayerPPC) As List(Of String)
        Return CType(Field(form, "_programmeThumbs"), ArrayList).Cast(Of PictureBox).Where(Function(p) p.Tag IsNot Nothing AndAlso Not p.IsDisposed).Select(Function(p) p.Tag.ToString).ToList()
    End Function
End Class
