' Stand-in for the global TV index www.todaypda.com/en/stream/, rendered from the catalogue's
' <tvindex>: television.html lists the countries and television_country_<id>.html a country's
' feeds, as "categories/" links (the form the program reads, each replacing the last part of the
' page's address); television_channel_<id>.html is a feed's page with its "play/" link,
' play/<id>.html links the feed's .asx, and asx/<id>.asx names its stream.
Friend Module TodayPda
    Friend Function Site(ByVal req As Request) As Answer
        Dim file As String = req.Path.Substring("/en/stream/".Length)
        Dim logo As String = Images.Url("logo", "todaypda")
        Dim lines As New List(Of String)
        If file = "television.html" Then
            lines.Add("<h2>Select a Country</h2>")
            For Each country As XElement In Catalogue.Data.Element("tvindex").Elements("country")
                lines.Add("<a href=""categories/television_country_" & Catalogue.Attr(country, "id") & ".html"">" & Catalogue.Attr(country, "name") & "</a>")
            Next
            Return New Answer(Content.Page(logo, lines))
        End If

        Dim id As String = Path.GetFileNameWithoutExtension(file)
        id = id.Substring(id.LastIndexOf("_") + 1)
        If file.StartsWith("television_country_") Then
            Dim country As XElement = Catalogue.Find("country", id)
            If country Is Nothing Then Return Nothing
            lines.Add("<h2>" & Catalogue.Attr(country, "name") & "</h2>")
            For Each feed As XElement In country.Elements("feed")
                lines.Add("<a href=""categories/television_channel_" & Catalogue.Attr(feed, "id") & ".html"">" & Catalogue.Attr(feed, "name") & "</a>")
            Next
            Return New Answer(Content.Page(logo, lines))
        End If

        Dim feedItem As XElement = Catalogue.Find("feed", id)
        If feedItem Is Nothing Then Return Nothing
        If file = "television_channel_" & id & ".html" Then
            lines.Add("<h2>" & Catalogue.Attr(feedItem, "name") & "</h2>")
            lines.Add("<p><a href=""play/" & id & ".html"">Watch " & Catalogue.Attr(feedItem, "name") & " live</a></p>")
            Return New Answer(Content.Page(logo, lines))
        ElseIf file = "play/" & id & ".html" Then
            Return New Answer("<html><body><p>Opening the stream: <a href=""http://www.todaypda.com/en/stream/asx/" & id & ".asx"">" & Catalogue.Attr(feedItem, "name") & "</a></p></body></html>")
        ElseIf file = "asx/" & id & ".asx" Then
            Return New Answer("<ASX version=""3.0""><Title>" & Catalogue.Attr(feedItem, "name") & "</Title><Entry><Ref href=""" & Catalogue.Attr(feedItem, "stream") & """ /></Entry></ASX>", "video/x-ms-asf")
        End If
        Return Nothing
    End Function
End Module
