' Stand-in for the live pages of the content server 203.0.113.10 and for the TV guide, rendered
' from the catalogue. The Live TV page (content.aspx?channel=hdtv&category=LiveTV) is a header logo
' and the end marker, where the program draws the channels of its own lists (built-in channels,
' channels.txt); the Live Radio page (content.aspx?channel=radio) has a row for each of the
' catalogue's <liveradio> stations before the end marker, where the program adds the built-in
' stations and those of stations.txt. The TV guide (www.tiscali.co.uk/tv/) shows what is on now
' and next on each catalogue channel with a <listing>, in the shape getProgInfo reads.
Friend Module LivePages
    Friend Function LiveTV(ByVal req As Request) As Answer
        Return New Answer(Content.Page(Images.Url("logo", "livetv"), New String() {}))
    End Function

    ''' <summary>The Live Radio page: a row for each of the content server's own stations.</summary>
    Friend Function LiveRadio(ByVal req As Request) As Answer
        Dim rows As New List(Of String)
        For Each station As XElement In Catalogue.Data.Element("liveradio").Elements("station")
            rows.Add(Content.Row(Catalogue.Attr(station, "stream"), Images.Url("station", Catalogue.Attr(station, "id")), Catalogue.Attr(station, "name"), Catalogue.Attr(station, "info")))
        Next
        Return New Answer(Content.Page(Images.Url("logo", "liveradio"), rows))
    End Function

    ''' <summary>
    ''' One table row a channel: "[Click for KEY listings]" (KEY its name without spaces, in capitals)
    ''' and two cells, "[h:mm-h:mmam Title]" for the slot on now and the one after it.
    ''' </summary>
    Friend Function Guide(ByVal req As Request) As Answer
        If req.Path <> "/tv/" Then Return Nothing
        Dim now As TimeSpan = DateTime.Now.TimeOfDay
        Dim html As New StringBuilder("<html><body><table>" & vbLf)
        For Each listing As XElement In Catalogue.Data.Element("guide").Elements("listing")
            Dim name As String = Catalogue.Attr(Catalogue.Find("channel", Catalogue.Attr(listing, "channel")), "name")
            Dim slots As List(Of XElement) = listing.Elements("slot").ToList()
            Dim current As Integer = slots.FindLastIndex(Function(s) TimeSpan.Parse(Catalogue.Attr(s, "start")) <= now)
            html.Append("<tr><td><a href=""/tv/channel/" & Catalogue.Attr(listing, "channel").ToLower & "/"">[Click for " & name.Replace(" ", "").ToUpper & " listings]</a></td>")
            For n As Integer = current To current + 1
                html.Append("<td>[" & Slot(slots, n) & "]</td>")
            Next
            html.Append("</tr>" & vbLf)
        Next
        html.Append("</table></body></html>" & vbLf)
        Return New Answer(html.ToString())
    End Function

    ''' <summary>Slot n of the day (counting on into the next day): "h:mm-h:mmam Title".</summary>
    Private Function Slot(ByVal slots As List(Of XElement), ByVal n As Integer) As String
        Dim start As DateTime = DateTime.Today.Add(TimeSpan.Parse(Catalogue.Attr(slots(n Mod slots.Count), "start")))
        Dim finish As DateTime = DateTime.Today.Add(TimeSpan.Parse(Catalogue.Attr(slots((n + 1) Mod slots.Count), "start")))
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Return start.ToString("h:mm", culture) & "-" & finish.ToString("h:mmtt", culture).ToLower & " " & Catalogue.Attr(slots(n Mod slots.Count), "title")
    End Function
End Module
