Public Class CatchUpTests
    Inherits TestPlace

    ''' <summary>
    ''' The catch-up job as a user starts it: with ITV Player as the default view, the start shows
    ''' every ITV episode of the catalogue with its title and subtitle; tapping a category shows
    ''' only that category's episodes under its heading, and "&lt; Back" returns to the full list.
    ''' </summary>
    <Fact>
    Public Sub DefaultViewShowsTheServiceAndMovesBetweenCategories()
        Dim form As myPlayerPPC.myPlayerPPC = Open("catchup_itv")
        Try
            Assert.Equal(Tags(Episodes("itv", Nothing), "[vlc]-"), RowTags(form))
            AssertRowsShowTheirEpisode(form)
            Assert.Contains("ITV Catch Up", Headings(form))

            Tap(form, Link(form, "Drama"))
            Assert.Equal(Tags(Episodes("itv", "drama"), "[vlc]-"), RowTags(form))
            Assert.Contains("Drama", Headings(form))

            Tap(form, Link(form, "< Back"))
            Assert.Equal(Tags(Episodes("itv", Nothing), "[vlc]-"), RowTags(form))
        Finally
            Close(form)
        End Try
    End Sub

    ''' <summary>
    ''' Highlights pages have two header pictures and, in the Lite edition, an advert row: each
    ''' thumbnail still carries its own episode's tag beside its own title. "&lt; Back" on the first
    ''' page falls back to the iPlayer start page and its two sections.
    ''' </summary>
    <Fact>
    Public Sub HighlightsRowsKeepTheirEpisodeAndBackFallsBackToIPlayer()
        Dim form As myPlayerPPC.myPlayerPPC = Open("sports_highlights")
        Try
            Assert.Equal(Tags(Episodes("highlights", Nothing), "youtube://"), RowTags(form))
            AssertRowsShowTheirEpisode(form)
            Assert.Contains("Highlights", Headings(form))

            Tap(form, Link(form, "< Back"))
            Assert.Equal(form.urlBBCiPlayer, Field(form, "_baseURL"))
            Assert.Equal(8, RowTags(form).Count)
            Assert.All(RowTags(form), Sub(t) Assert.StartsWith("episode/", t))
            AssertRowsShowTheirEpisode(form)
            Assert.Contains("Recently Added", Headings(form))
            Assert.Contains("Most Popular", Headings(form))
        Finally
            Close(form)
        End Try
    End Sub

    ''' <summary>
    ''' A BBC list shows a page at a time: the first page has Next only, the last Previous only,
    ''' the pages share no episode and together hold every BBC TV episode; Prev goes back a page.
    ''' </summary>
    <Fact>
    Public Sub BbcListPagesWithNextAndPrevious()
        Dim form As myPlayerPPC.myPlayerPPC = Open("catchup_msn")
        Try
            Load(form, "http://www.bbc.co.uk/mobile/iplayer/tv/highlights")
            Assert.Null(Link(form, "Prev"))
            Dim pages As New List(Of List(Of String))
            pages.Add(RowTags(form))
            Do While Link(form, "Next") IsNot Nothing
                Tap(form, Link(form, "Next"))
                Assert.NotNull(Link(form, "Prev"))
                pages.Add(RowTags(form))
            Loop
            Assert.True(pages.Count > 1)
            Assert.All(pages, Sub(p) Assert.InRange(p.Count, 1, 4))
            Assert.Equal(Tags(Episodes("iplayer", Nothing), "episode/"), pages.SelectMany(Function(p) p).OrderBy(Function(t) t).ToList())

            Tap(form, Link(form, "Prev"))
            Assert.Equal(pages(pages.Count - 2), RowTags(form))
        Finally
            Close(form)
        End Try
    End Sub

    ''' <summary>
    ''' The iPlayer start page links each BBC TV category to its BBC mobile page; after dragging
    ''' the list up (a drag is no tap) a tap on a category shows its episodes and links to its
    ''' programmes, and a programme link shows that programme's episodes.
    ''' </summary>
    <Fact>
    Public Sub IPlayerCategoryAndProgrammeLinks()
        Dim form As myPlayerPPC.myPlayerPPC = Open("catchup_five")
        Try
            Load(form, form.urlBBCiPlayer)
            Dim links As List(Of String) = CType(Field(form, "_programmeCategories"), ArrayList).Cast(Of Control).Select(Function(c) c.Tag.ToString()).ToList()
            Dim categories As List(Of String) = Episodes("iplayer", Nothing).Select(Function(e) "http://www.bbc.co.uk/mobile/iplayer/categories/" & e.Parent.@category).Distinct().ToList()
            Assert.Equal(categories.OrderBy(Function(c) c), links.OrderBy(Function(c) c))

            Dim start As Object = Field(form, "_baseURL")
            Dim klist As Scroller.KList = Field(form, "_klist")
            Mouse(form, "myPlayerPPC_MouseDown", 100, 500)
            For y As Integer = 480 To 100 Step -20
                Mouse(form, "myPlayerPPC_MouseMove", 100, y)
            Next
            Mouse(form, "myPlayerPPC_MouseUp", 100, 100)
            Assert.True(klist.slidingY > 0)
            Assert.Equal(start, Field(form, "_baseURL"))

            Tap(form, Link(form, "Comedy"))
            Assert.Equal(Tags(Episodes("iplayer", "comedy"), "episode/"), RowTags(form))
            Tap(form, Link(form, "Sketch Show"))
            Dim sketches As List(Of XElement) = Episodes("iplayer", "comedy").Where(Function(e) e.Parent.@id = "sketchshow").ToList()
            Assert.Equal(Tags(sketches, "episode/"), RowTags(form))
        Finally
            Close(form)
        End Try
    End Sub

    ''' <summary>Down moves the selection past the thumbnails to the first category; Enter opens it.</summary>
    <Fact>
    Public Sub ArrowKeysAndEnterOpenACategory()
        Dim form As myPlayerPPC.myPlayerPPC = Open("catchup_4od")
        Try
            Dim thumbs As ArrayList = Field(form, "_programmeThumbs")
            Dim first As Control = CType(Field(form, "_programmeCategories"), ArrayList)(0)
            For i As Integer = 1 To thumbs.Count
                Key(form, Keys.Down)
            Next
            Key(form, Keys.Enter)
            WaitLoaded(form)
            Assert.Equal(first.Tag, Field(form, "_baseURL"))
            Dim category As String = first.Tag.ToString().Substring(first.Tag.ToString().LastIndexOf("=") + 1)
            Assert.Equal(Tags(Episodes("four", category), "[vlc]-"), RowTags(form))
        Finally
            Close(form)
        End Try
    End Sub

    ''' <summary>
    ''' A page the server does not have, or a server that does not answer, gives the retry screen
    ''' holding the page's address; once the server answers, a tap on it loads the page.
    ''' </summary>
    <Fact>
    Public Sub RetryScreenForAMissingPageOrNoAnswer()
        Dim form As myPlayerPPC.myPlayerPPC = Open("catchup_msn")
        Try
            Load(form, form.urlMSNVideo & "&category=nosuchcategory")
            Assert.Equal(form.urlMSNVideo & "&category=nosuchcategory", Retry(form).Tag)
            Assert.Contains("[ Retry Connection ]", Retry(form).Text)

            Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
            Try
                Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:1/")
                Load(form, form.urlMSNVideo)
            Finally
                Net.WebRequest.DefaultWebProxy = proxy
            End Try
            Assert.Equal(form.urlMSNVideo, Retry(form).Tag)
            Tap(form, Retry(form))
            Assert.Null(Retry(form))
            Assert.Equal(Tags(Episodes("msn", Nothing), "[vlc]-"), RowTags(form))
        Finally
            Close(form)
        End Try
    End Sub

    ''' <summary>Starts the program with the given default view and waits for its first page.</summary>
    Private Shared Function Open(ByVal view As String) As myPlayerPPC.myPlayerPPC
        File.AppendAllText("options.ini", "defaultview=" & view & vbCrLf)
        Return Started()
    End Function

    Private Shared Sub Close(ByVal form As myPlayerPPC.myPlayerPPC)
        form.Close()
        form.Dispose()
    End Sub

    Private Shared Sub WaitLoaded(ByVal form As myPlayerPPC.myPlayerPPC)
        Dim loading As Panel = Field(form, "_loadingPanel")
        WaitFor(Function() Not loading.Visible)
    End Sub

    ''' <summary>Follows a link to url as the program does, and waits for the page.</summary>
    Private Shared Sub Load(ByVal form As myPlayerPPC.myPlayerPPC, ByVal url As String)
        Run(form, "navigateLink", New LinkLabel With {.Tag = url}, EventArgs.Empty)
        WaitLoaded(form)
    End Sub

    Private Shared Sub Mouse(ByVal form As myPlayerPPC.myPlayerPPC, ByVal handler As String, ByVal x As Integer, ByVal y As Integer)
        Run(form, handler, form, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Private Shared Sub Key(ByVal form As myPlayerPPC.myPlayerPPC, ByVal key As Keys)
        Run(form, "myPlayerPPC_KeyUp", form, New KeyEventArgs(key))
    End Sub

    ''' <summary>A tap on the kinetic list at the middle of the control, and the page it loads.</summary>
    Private Shared Sub Tap(ByVal form As myPlayerPPC.myPlayerPPC, ByVal target As Control)
        Mouse(form, "myPlayerPPC_MouseDown", 0, 0)
        form.Refresh()
        Dim y As Integer = target.Top + target.Height \ 2 - CInt(Field(form, "_slidingY"))
        Mouse(form, "myPlayerPPC_MouseUp", target.Left + target.Width \ 2, y)
        WaitLoaded(form)
    End Sub

    Private Shared Function Panel(ByVal form As myPlayerPPC.myPlayerPPC) As Panel
        Return Field(form, "_mypanel")
    End Function

    ''' <summary>
    ''' The link with this text on the page (category links are buttons on large screens),
    ''' Nothing when there is none.
    ''' </summary>
    Private Shared Function Link(ByVal form As myPlayerPPC.myPlayerPPC, ByVal text As String) As Control
        Return Panel(form).Controls.Cast(Of Control).FirstOrDefault(Function(c) (TypeOf c Is LinkLabel Or TypeOf c Is Button) AndAlso c.Text = text)
    End Function

    Private Shared Function Headings(ByVal form As myPlayerPPC.myPlayerPPC) As List(Of String)
        Return Panel(form).Controls.OfType(Of Label).Where(Function(l) Not TypeOf l Is LinkLabel).Select(Function(l) l.Text).ToList()
    End Function

    Private Shared Function Retry(ByVal form As myPlayerPPC.myPlayerPPC) As TextBox
        Return Panel(form).Controls.OfType(Of TextBox).FirstOrDefault(Function(t) t.Name = "refresh_connection")
    End Function

    ''' <summary>The programme thumbnails of the page but the advert.</summary>
    Private Shared Function RowThumbs(ByVal form As myPlayerPPC.myPlayerPPC) As List(Of PictureBox)
        Return CType(Field(form, "_programmeThumbs"), ArrayList).Cast(Of PictureBox).Where(Function(p) Not If(p.Tag, "").ToString().StartsWith("[advert]-")).ToList()
    End Function

    Private Shared Function RowTags(ByVal form As myPlayerPPC.myPlayerPPC) As List(Of String)
        Return RowThumbs(form).Select(Function(p) If(p.Tag, "").ToString()).OrderBy(Function(t) t).ToList()
    End Function

    ''' <summary>Each row's title and text boxes, which carry its thumbnail's tag, show its episode.</summary>
    Private Shared Sub AssertRowsShowTheirEpisode(ByVal form As myPlayerPPC.myPlayerPPC)
        Dim all As List(Of XElement) = Catalogue.Descendants("episode").ToList()
        For Each thumb As PictureBox In RowThumbs(form)
            Dim episode As XElement = all.First(Function(e) thumb.Tag.ToString().Contains(e.@id))
            Dim texts As List(Of String) = Panel(form).Controls.OfType(Of TextBox).Where(Function(t) Object.Equals(t.Tag, thumb.Tag)).Select(Function(t) t.Text).ToList()
            Assert.Contains(episode.Parent.@title, texts)
            Assert.Contains(episode.@subtitle, texts)
        Next
    End Sub

    ''' <summary>The catalogue episodes of a service ("iplayer" when a programme names none), in a category when given.</summary>
    Private Shared Function Episodes(ByVal service As String, ByVal category As String) As List(Of XElement)
        Return Catalogue.Element("programmes").Elements("programme").Where(Function(p) If(p.@service, "iplayer") = service AndAlso
            (category Is Nothing OrElse p.@category = category)).SelectMany(Function(p) p.Elements("episode")).ToList()
    End Function

    Private Shared Function Tags(ByVal episodes As List(Of XElement), ByVal prefix As String) As List(Of String)
        Return episodes.Select(Function(e) prefix & e.@id).OrderBy(Function(t) t).ToList()
    End Function
End Class
