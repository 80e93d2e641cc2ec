' Stand-in for the BBC mobile iPlayer site (www.bbc.co.uk/mobile/iplayer/), the lists the content
' server's iPlayer pages link to, rendered from the catalogue's BBC programmes: tv/highlights
' (newest TV episodes), tv/mostpopular, categories/<category> and categories/<category>/radio (the
' category's episodes, then links to its programmes) and list/<programme> (its episodes). Each
' list shows PageSize rows a page, ?page=N, with Previous and Next links beside the heading; pages
' that do not exist are 404.
Friend Module Bbc
    Friend Const PageSize As Integer = 4

    Friend Function Page(ByVal req As Request) As Answer
        Dim parts As String() = req.Path.Substring("/mobile/iplayer/".Length).TrimEnd("/"c).Split("/"c)
        Dim heading As String = ""
        Dim episodes As List(Of XElement) = Nothing
        Dim programmes As New List(Of XElement)
        If parts.Length = 2 AndAlso parts(0) = "tv" AndAlso parts(1) = "highlights" Then
            heading = "TV Latest"
            episodes = CatchUp.Newest(CatchUp.Programmes("iplayer", Nothing))
        ElseIf parts.Length = 2 AndAlso parts(0) = "tv" AndAlso parts(1) = "mostpopular" Then
            heading = "Most Popular TV"
            episodes = CatchUp.MostPopular(CatchUp.Programmes("iplayer", Nothing))
        ElseIf (parts.Length = 2 OrElse (parts.Length = 3 AndAlso parts(2) = "radio")) AndAlso parts(0) = "categories" Then
            Dim category As XElement = CatchUp.FindCategory(parts(1))
            If category Is Nothing Then Return Nothing
            heading = Catalogue.Attr(category, "name")
            programmes = CatchUp.Programmes(If(parts.Length = 3, "radio", "iplayer"), category)
            episodes = CatchUp.Newest(programmes)
        ElseIf parts.Length = 2 AndAlso parts(0) = "list" Then
            Dim programme As XElement = Catalogue.Find("programme", parts(1))
            If programme Is Nothing OrElse (CatchUp.ServiceOf(programme) <> "iplayer" And CatchUp.ServiceOf(programme) <> "radio") Then Return Nothing
            heading = Catalogue.Attr(programme, "title")
            episodes = CatchUp.Newest({programme})
        Else
            Return Nothing
        End If

        Dim number As Integer = 1
        If req.Param("page") <> "" AndAlso Not Integer.TryParse(req.Param("page"), number) Then Return Nothing
        Dim pages As Integer = Math.Max(1, (episodes.Count + PageSize - 1) \ PageSize)
        If number < 1 Or number > pages Then Return Nothing

        Dim lines As New List(Of String)
        lines.Add("<div class=""header""><img class=""logo"" src=""" & Images.Url("logo", "iplayer") & """ /></div>")
        lines.Add("<h2>" & If(episodes.Count = 0, "No episodes available", heading) & "</h2>")
        Dim paging As New List(Of String)
        If number > 1 Then paging.Add("<a href=""" & req.Path & "?page=" & (number - 1) & """>Previous</a>")
        If number < pages Then paging.Add("<a href=""" & req.Path & "?page=" & (number + 1) & """>Next</a>")
        If paging.Count > 0 Then lines.Add("<p class=""paging"">" & String.Join(" | ", paging) & "</p>")
        lines.AddRange(episodes.Skip((number - 1) * PageSize).Take(PageSize).Select(Function(e) CatchUp.IPlayerRow(e)))
        For Each programme As XElement In programmes
            lines.Add("<a href=""/mobile/iplayer/list/" & Catalogue.Attr(programme, "id") & """>" & Catalogue.Attr(programme, "title") & "</a>")
        Next
        lines.Add("<p>&copy; BBC</p>")
        Return New Answer("<html><body>" & vbLf & String.Join(vbLf, lines) & vbLf & "</body></html>" & vbLf)
    End Function
End Module
