' Stand-in for the content server 203.0.113.10 (content.aspx), the parts the start asks for: the
' dynamic menu (viewmenu=) and the Digital TV page (channel=hdtv), rendered from the catalogue.
' Page and Row give the page shape that the program's page loader and parseHTML read.
Friend Module Content
    ''' <summary>
    ''' A page: the header logo (the loader's imagelist[0]; "&lt;img class=" so it is no row), the
    ''' given lines, one per LF, and the end marker "&lt;footer /&gt;".
    ''' </summary>
    Friend Function Page(ByVal logo As String, ByVal lines As IEnumerable(Of String)) As String
        Dim html As New StringBuilder
        html.Append("<html><body>" & vbLf)
        html.Append("<div class=""header""><img class=""logo"" src=""" & logo & """ /></div>" & vbLf)
        For Each line As String In lines
            html.Append(line & vbLf)
        Next
        html.Append("<footer />" & vbLf & "</body></html>" & vbLf)
        Return html.ToString()
    End Function

    ''' <summary>
    ''' One programme row on one line: the link (the row's episodelist entry), the thumbnail
    ''' "&lt;img src=" (its imagelist entry) and "&lt;h3&gt;title&lt;/h3&gt;&lt;p&gt;text&lt;/p&gt;" (its proginfo entry).
    ''' </summary>
    Friend Function Row(ByVal tag As String, ByVal image As String, ByVal title As String, ByVal text As String) As String
        Return "<a href=""" & tag & """><img src=""" & image & """ /></a><h3>" & title & "</h3><p>" & text & "</p>"
    End Function

    ''' <summary>The dynamic menu: each catalogue &lt;menu&gt;&lt;entry&gt; as "[entry]".</summary>
    Friend Function Menu(ByVal req As Request) As Answer
        Dim entries As New StringBuilder
        For Each entry As XElement In Catalogue.Data.Element("menu").Elements("entry")
            entries.Append("[" & entry.Value & "]" & vbLf)
        Next
        Return New Answer(entries.ToString(), "text/plain")
    End Function

    ''' <summary>
    ''' The Digital TV page: one row per channel with dtv="true", tagged "[live]-ID_NUMBER", or
    ''' "[live]-ID_off" while it is not broadcasting, then the featured Spotify artists
    ''' (Spotify.Featured). Requests with a category are other pages.
    ''' </summary>
    Friend Function DigitalTV(ByVal req As Request) As Answer
        If req.Param("category") <> "" Then Return Nothing
        Dim rows As New List(Of String)
        For Each channel As XElement In Catalogue.Data.Element("channels").Elements("channel")
            If Catalogue.Attr(channel, "dtv") <> "true" Then Continue For
            Dim tag As String = "[live]-" & Catalogue.Attr(channel, "id") & "_" & Catalogue.Attr(channel, "number")
            If Catalogue.Attr(channel, "available") = "false" Then tag = "[live]-" & Catalogue.Attr(channel, "id") & "_off"
            rows.Add(Row(tag, Images.Url("channel", Catalogue.Attr(channel, "id")), Catalogue.Attr(channel, "name"), Catalogue.Attr(channel, "info")))
        Next
        rows.AddRange(Spotify.Featured())
        Return New Answer(Page(Images.Url("logo", "hdtv"), rows))
    End Function
End Module
