Public Class SearchTests
    Inherits TestPlace

    Private Const ResultsPage As String = "http://203.0.113.10/content.aspx?channel=iplayer&category=search_"

    ''' <summary>
    ''' J9 on the iPlayer start page: a word typed in the Find box and a tap on the Search button
    ''' list the two catalogue programmes whose titles hold it and add the word to searches.txt; a
    ''' word no programme holds lists no row and adds nothing.
    ''' </summary>
    <Fact>
    Public Sub FindBoxListsMatchingProgrammes()
        Dim form As New myPlayerPPC.myPlayerPPC
        Try
            Start(form, form.urlBBCiPlayer)

            Search(form, "harbour")
            Assert.Equal(ResultsPage & "harbour&ver=2.300&platform=WinMobile", Field(form, "_baseURL"))
            Dim titles As List(Of String) = CType(Field(form, "_mypanel"), Panel).Controls.OfType(Of TextBox).Select(Function(t) t.Text).ToList()
            Assert.Contains("Harbour Lights", titles)
            Assert.Contains("Harbour Watch", titles)
            Assert.Equal(2, CType(Field(form, "_programmeThumbs"), ArrayList).Count)

            Search(form, "zebra")
            Assert.Equal(0, CType(Field(form, "_programmeThumbs"), ArrayList).Count)
            Assert.Equal(New String() {"harbour"}, File.ReadAllLines("searches.txt"))
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' J10: a tap on a result row's info icon opens the info panel with that episode's catalogue
    ''' details and its download controls (the duration starts with a digit); a tap closes it.
    ''' </summary>
    <Fact>
    Public Sub InfoIconShowsCatalogueDetails()
        Dim form As New myPlayerPPC.myPlayerPPC
        Try
            Start(form, form.urlBBCiPlayer)
            Search(form, "winter")
            Dim panel As Panel = Field(form, "_mypanel")
            Dim icon As PictureBox = panel.Controls.OfType(Of PictureBox).First(Function(p) p.Width = p.Height And p.Tag IsNot Nothing)
            Tap(form, icon)
            WaitFor(Function() Field(form, "_infoPanel") IsNot Nothing, 20)

            Dim info As Panel = Field(form, "_infoPanel")
            Dim texts As List(Of String) = info.Controls(0).Controls.Cast(Of Control).Select(Function(c) c.Text).ToList()
            Assert.Equal("episode/b00w0001", info.Tag)
            For Each text As String In {"Harbour Watch", "A night with the coastguard.", "Duration: 30 mins", "Expires: 5 Feb 2027", "The coastguard crews keep watch over the boats through a winter night."}
                Assert.Contains(text, texts)
            Next
            Assert.Contains(info.Controls(0).Controls.Cast(Of Control), Function(c) c.Name = "download_button")

            Tap(form, icon)
            Assert.Null(Field(form, "_infoPanel"))
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' navigateLink's other search URLs: from a radio page the query goes into
    ''' category=search_radio: (escaped, with the version and platform); "the Premier League"
    ''' leads to that service's page instead.
    ''' </summary>
    <Fact>
    Public Sub SearchURLForms()
        Dim form As New myPlayerPPC.myPlayerPPC
        Dim button As New PictureBox With {.Name = "SearchButton"}
        Try
            form = Started(form)
            SetField(form, "_searchValue", "Harbour Lights")
            SetField(form, "_baseURL", "http://203.0.113.10/content.aspx?channel=iplayer&category=radio&reg=&ver=2.300&platform=WinMobile")
            Navigate(form, button)
            Assert.Equal(ResultsPage & "radio:Harbour%20Lights&ver=2.300&platform=WinMobile", Field(form, "_baseURL"))

            SetField(form, "_searchValue", "The Premier League")
            Navigate(form, button)
            Assert.Equal(form.urlPremLeague, Field(form, "_baseURL"))
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' updateSearchHistory: a new query is appended to searches.txt below the lines already there;
    ''' one already in the history is not written again, and a Spotify search of it is kept apart
    ''' with "[sp]" added.
    ''' </summary>
    <Fact>
    Public Sub SearchHistoryFile()
        File.WriteAllText("searches.txt", "older" & vbCrLf)
        Dim form As New myPlayerPPC.myPlayerPPC
        Try
            CType(Field(form, "_searchHistory"), ArrayList).Add("older")
            For Each page As String In New String() {ResultsPage & "x", ResultsPage & "x", form.urlSpotify & "&search=x"}
                SetField(form, "_searchValue", "harbour")
                SetField(form, "_baseURL", page)
                Run(form, "updateSearchHistory")
            Next
            Assert.Equal(New String() {"older", "harbour", "harbour[sp]"}, File.ReadAllLines("searches.txt"))
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' InfoThread on other services' pages reads the current page from the row's tag on: the
    ''' title after class="play_video"&gt;, then the first &lt;p&gt; and &lt;ShortSynopsis&gt; after it, each up to
    ''' the next "&lt;/"; what comes before the tag belongs to other rows.
    ''' </summary>
    <Fact>
    Public Sub InfoFromCurrentPage()
        Dim page As String = "<a href=""[vlc]-a1"" class=""play_video"">First</a><p>One</p><ShortSynopsis>Uno</ShortSynopsis>" & vbLf &
                             "<a href=""[vlc]-b2"" class=""play_video"">Second</a><p>Two</p><ShortSynopsis>Dos</ShortSynopsis>"
        Dim form As New myPlayerPPC.myPlayerPPC
        Dim info As New myPlayerPPC.InfoThread
        Dim shown As String() = Nothing
        AddHandler info.ProcessInfo, Sub(sender, title, synopsis, duration, availability, description, episode, size) shown = {title, synopsis, duration, availability, description, episode}
        Try
            info.initThread(form, form.urlFourOnDemand & "&category=comedy", page, "[vlc]-b2")
            info.execThread()
            Assert.Equal(New String() {"Second", "Two", "", "", "Dos", "[vlc]-b2"}, shown)
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>Shows the form, waits for the start page, then follows a link to url.</summary>
    Private Shared Sub Start(ByRef form As myPlayerPPC.myPlayerPPC, ByVal url As String)
        form = Started(form)
        Navigate(form, New LinkLabel With {.Tag = url})
    End Sub

    ''' <summary>navigateLink as a tap on sender calls it, then waits for the page.</summary>
    Private Shared Sub Navigate(ByVal form As myPlayerPPC.myPlayerPPC, ByVal sender As Control)
        Run(form, "navigateLink", sender, EventArgs.Empty)
        WaitForPage(form)
    End Sub

    ''' <summary>Types text in the Find box and taps the Search button, then waits for the page.</summary>
    Private Shared Sub Search(ByVal form As myPlayerPPC.myPlayerPPC, ByVal text As String)
        CType(Field(form, "_searchBox"), TextBox).Text = text
        Dim panel As Panel = Field(form, "_mypanel")
        Tap(form, panel.Controls.Find("SearchButton", False)(0))
        WaitForPage(form)
    End Sub

    ''' <summary>A tap on a control of the list: the form's MouseUp at the control's middle.</summary>
    Private Shared Sub Tap(ByVal form As myPlayerPPC.myPlayerPPC, ByVal target As Control)
        Dim y As Integer = target.Top + target.Height \ 2 - CInt(Field(form, "_slidingY"))
        Run(form, "myPlayerPPC_MouseUp", form, New MouseEventArgs(MouseButtons.Left, 1, target.Left + target.Width \ 2, y, 0))
    End Sub

    ''' <summary>Pumps messages until the list panel is enabled again (the page has loaded).</summary>
    Private Shared Sub WaitForPage(ByVal form As myPlayerPPC.myPlayerPPC)
        Dim panel As Panel = Field(form, "_mypanel")
        Dim splash As PictureBox = Field(form, "_splashScreen")
        WaitFor(Function() panel.Enabled And Not splash.Visible And Not CType(Field(form, "_loadingPanel"), Panel).Visible)
    End Sub
End Class
