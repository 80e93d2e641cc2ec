' Stand-in for the content server's search and programme details (203.0.113.10/content.aspx):
' "channel=iplayer&category=search_<q>" (on radio pages "search_radio:<q>") lists the catalogue's
' programmes whose title or an episode's description holds the query, and "details=<tag>" gives
' one episode's details in the [name=value] shape the program's info panel reads.
Friend Module Search
    ''' <summary>
    ''' The search page: a "Search results" heading, then one row per matching programme (none when
    ''' nothing matches), tagged with its episode, "/mobile/iplayer/episode/&lt;id&gt;". The row shows
    ''' the first episode whose description holds the query, else the programme's first episode. A
    ''' search looks at BBC TV's programmes (service "iplayer" or none), a radio search at BBC
    ''' radio's (service "radio").
    ''' </summary>
    Friend Function Results(ByVal req As Request) As Answer
        Dim query As String = req.Param("category").Substring(7)
        Dim radio As Boolean = query.StartsWith("radio:")
        If radio Then query = query.Substring(6)
        Dim rows As New List(Of String) From {"<h2>Search results</h2>"}
        For Each programme As XElement In CatchUp.Programmes(If(radio, "radio", "iplayer"), Nothing)
            Dim episodes As List(Of XElement) = programme.Elements("episode").ToList()
            Dim episode As XElement = episodes.FirstOrDefault(Function(e) Holds(Catalogue.Attr(e, "description"), query))
            If episode Is Nothing And Holds(Catalogue.Attr(programme, "title"), query) Then episode = episodes.FirstOrDefault()
            If episode Is Nothing Then Continue For
            rows.Add(CatchUp.IPlayerRow(episode))
        Next
        Return New Answer(Content.Page(Images.Url("logo", "iplayer"), rows))
    End Function

    ''' <summary>
    ''' An episode's details, found by the last part of the tag ("episode/b00t0001" is episode
    ''' b00t0001): its programme's title and its synopsis, duration, availability and description.
    ''' </summary>
    Friend Function Details(ByVal req As Request) As Answer
        Dim tag As String = req.Param("details")
        Dim episode As XElement = Catalogue.Find("episode", tag.Substring(tag.LastIndexOf("/") + 1))
        If episode Is Nothing Then Return Nothing
        Return New Answer("[title=" & Catalogue.Attr(episode.Parent, "title") & "]" & _
                          "[synopsis=" & Catalogue.Attr(episode, "synopsis") & "]" & _
                          "[duration=" & Catalogue.Attr(episode, "duration") & "]" & _
                          "[availability=" & Catalogue.Attr(episode, "availability") & "]" & _
                          "[description=" & Catalogue.Attr(episode, "description") & "]", "text/plain")
    End Function

    Private Function Holds(ByVal text As String, ByVal query As String) As Boolean
        Return query <> "" AndAlso text.IndexOf(query, StringComparison.OrdinalIgnoreCase) > -1
    End Function
End Module
