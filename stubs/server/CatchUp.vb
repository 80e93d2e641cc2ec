' Stand-in for the content server's catch-up pages (content.aspx?channel=...), rendered from the
' catalogue's programmes: BBC iPlayer (category=default, radio or a category) and the services
' ITV, 4oD (four), Five, MSN, SBS, Premier League and sports highlights, where category= shows
' one category. Also the episode lists the BBC mobile site stand-in (Bbc.vb) shares. A service or
' category the catalogue does not know has no page (404).
Friend Module CatchUp
    ''' <summary>Rows in each section of the iPlayer start pages.</summary>
    Private Const SectionSize As Integer = 4

    ''' <summary>The service that lists a programme: its service attribute, "iplayer" when absent.</summary>
    Friend Function ServiceOf(ByVal programme As XElement) As String
        Dim service As String = Catalogue.Attr(programme, "service")
        If service = "" Then service = "iplayer"
        Return service
    End Function

    ''' <summary>The service's programmes, those in the category only when one is given.</summary>
    Friend Function Programmes(ByVal service As String, ByVal category As XElement) As List(Of XElement)
        Return Catalogue.Data.Element("programmes").Elements("programme").Where(Function(p) ServiceOf(p) = service AndAlso
            (category Is Nothing OrElse Catalogue.Attr(p, "category") = Catalogue.Attr(category, "id"))).ToList()
    End Function

    ''' <summary>The episodes of the given programmes, newest (available longest) first.</summary>
    Friend Function Newest(ByVal programmes As IEnumerable(Of XElement)) As List(Of XElement)
        Return programmes.SelectMany(Function(p) p.Elements("episode")).OrderByDescending(Function(e) AvailableUntil(e)).ToList()
    End Function

    ''' <summary>The episodes of the given programmes, most played first.</summary>
    Friend Function MostPopular(ByVal programmes As IEnumerable(Of XElement)) As List(Of XElement)
        Return programmes.SelectMany(Function(p) p.Elements("episode")).OrderByDescending(Function(e) Val(Catalogue.Attr(e, "plays"))).ToList()
    End Function

    ''' <summary>The date in "Available until 1 January 2027", the earliest date when there is none.</summary>
    Private Function AvailableUntil(ByVal episode As XElement) As DateTime
        Dim text As String = Catalogue.Attr(episode, "availability")
        Dim until As DateTime = DateTime.MinValue
        If text.IndexOf("until ") > -1 Then DateTime.TryParse(text.Substring(text.IndexOf("until ") + 6), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, until)
        Return until
    End Function

    ''' <summary>The category whose id or name is value (any case), Nothing when none.</summary>
    Friend Function FindCategory(ByVal value As String) As XElement
        Return Catalogue.Data.Element("categories").Elements("category").FirstOrDefault(Function(c) String.Equals(Catalogue.Attr(c, "id"), value, StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(Catalogue.Attr(c, "name"), value, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The categories that hold programmes of the service, in catalogue order.</summary>
    Friend Function Categories(ByVal service As String) As List(Of XElement)
        Dim used As List(Of String) = Programmes(service, Nothing).Select(Function(p) Catalogue.Attr(p, "category")).ToList()
        Return Catalogue.Data.Element("categories").Elements("category").Where(Function(c) used.Contains(Catalogue.Attr(c, "id"))).ToList()
    End Function

    ''' <summary>An iPlayer row: the episode's link, thumbnail, programme title and episode subtitle.</summary>
    Friend Function IPlayerRow(ByVal episode As XElement) As String
        Return Content.Row("/mobile/iplayer/episode/" & Catalogue.Attr(episode, "id"), Images.Url("episode", Catalogue.Attr(episode, "id")),
                           Catalogue.Attr(episode.Parent, "title"), Catalogue.Attr(episode, "subtitle"))
    End Function

    ''' <summary>
    ''' BBC iPlayer: category=default is the start page (Latest and Most Popular TV, and links to
    ''' the TV categories on the BBC mobile site), radio the radio start page, another category
    ''' that category's TV episodes. Searches (category=search_...) are not answered here.
    ''' </summary>
    Friend Function IPlayer(ByVal req As Request) As Answer
        Dim category As String = req.Param("category")
        Dim lines As New List(Of String)
        If category = "" Or category = "default" Then
            Dim tv As List(Of XElement) = Programmes("iplayer", Nothing)
            lines.Add("<h2>Latest</h2>")
            lines.AddRange(Newest(tv).Take(SectionSize).Select(Function(e) IPlayerRow(e)))
            lines.Add("<h2>Most Popular</h2>")
            lines.AddRange(MostPopular(tv).Take(SectionSize).Select(Function(e) IPlayerRow(e)))
            lines.AddRange(CategoryLinks("iplayer", "/mobile/iplayer/categories/", ""))
        ElseIf category = "radio" Then
            lines.Add("<h2>Radio Latest</h2>")
            lines.AddRange(Newest(Programmes("radio", Nothing)).Take(SectionSize).Select(Function(e) IPlayerRow(e)))
            lines.AddRange(CategoryLinks("radio", "/mobile/iplayer/categories/", "/radio"))
        ElseIf category.StartsWith("search") Then
            Return Nothing
        Else
            Dim found As XElement = FindCategory(category)
            If found Is Nothing Then Return Nothing
            Dim episodes As List(Of XElement) = Newest(Programmes("iplayer", found))
            lines.Add("<h2>" & If(episodes.Count = 0, "No episodes available", Catalogue.Attr(found, "name")) & "</h2>")
            lines.AddRange(episodes.Select(Function(e) IPlayerRow(e)))
        End If
        Return New Answer(Content.Page(Images.Url("logo", "iplayer"), lines))
    End Function

    ''' <summary>"Categories" and a link to each category of the service: prefix, its id, suffix.</summary>
    Private Function CategoryLinks(ByVal service As String, ByVal prefix As String, ByVal suffix As String) As List(Of String)
        Dim lines As New List(Of String) From {"<h2>Categories</h2>"}
        For Each category As XElement In Categories(service)
            lines.Add("<a href=""" & prefix & Catalogue.Attr(category, "id") & suffix & """>" & Catalogue.Attr(category, "name") & "</a>")
        Next
        Return lines
    End Function

    ''' <summary>
    ''' A catch-up service (channel=itv, four, five, msn, sbs, premleague or highlights): the
    ''' newest episodes, or those of category=, then links to its categories. A row links its
    ''' stream (ITV, 4oD, Five, MSN and Premier League through the media server, "[vlc]-id";
    ''' highlights "youtube://id"; SBS its video file) and carries the title, subtitle and synopsis
    ''' the program shows and reads for info. ITV answers in its ITVCatchUps shape.
    ''' </summary>
    Friend Function Service(ByVal req As Request) As Answer
        Dim channel As String = req.Param("channel").ToLower
        Dim category As XElement = Nothing
        If req.Param("category") <> "" Then
            category = FindCategory(req.Param("category"))
            If category Is Nothing Then Return Nothing
        End If
        Dim episodes As List(Of XElement) = Newest(Programmes(channel, category))

        Dim heading As String = "<h2>"
        If channel = "highlights" Then heading = "<h2 class=""offsetlogo"">"
        Dim lines As New List(Of String)
        If channel = "highlights" Then lines.Add("<div class=""banner""><img class=""banner"" src=""" & Images.Url("logo", "highlights_banner") & """ /></div>")
        If episodes.Count = 0 Then
            lines.Add(heading & "No episodes available</h2>")
        ElseIf category IsNot Nothing Then
            lines.Add(heading & Catalogue.Attr(category, "name") & "</h2>")
        ElseIf channel = "highlights" Then
            lines.Add(heading & "Highlights</h2>")
        ElseIf channel <> "itv" Then
            lines.Add(heading & "Latest</h2>")
        End If

        For Each episode As XElement In episodes
            Dim id As String = Catalogue.Attr(episode, "id")
            Dim tag As String = "[vlc]-" & id
            If channel = "highlights" Then tag = "youtube://" & id
            If channel = "sbs" Then tag = "http://videocdn.sbs.com.au/" & id & ".mp4"
            Dim title As String = Catalogue.Attr(episode.Parent, "title")
            Dim details As String = "<a href=""" & tag & """ class=""play_video"">" & title & "</a><h3>" & title & "</h3><p>" & Catalogue.Attr(episode, "subtitle") &
                "</p><ShortSynopsis>" & Catalogue.Attr(episode, "synopsis") & "</ShortSynopsis>"
            If channel = "itv" Then
                lines.Add("<Item><ItemMediaUrl>" & Images.Url("episode", id) & "</ItemMediaUrl>" & details & "</Item>")
            Else
                lines.Add("<a href=""" & tag & """><img src=""" & Images.Url("episode", id) & """ /></a>" & details)
            End If
        Next
        lines.AddRange(CategoryLinks(channel, "categories/", ""))

        If channel <> "itv" Then Return New Answer(Content.Page(Images.Url("logo", channel), lines))
        Dim xml As New StringBuilder
        xml.Append("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<ITVCatchUps>" & vbLf)
        xml.Append("<img class=""logo"" src=""" & Images.Url("logo", "itv") & """ />" & vbLf)
        For Each line As String In lines
            xml.Append(line & vbLf)
        Next
        xml.Append("</ITVCatchUps>" & vbLf)
        Return New Answer(xml.ToString(), "text/xml; charset=utf-8")
    End Function
End Module
