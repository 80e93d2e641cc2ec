' Stand-in for the content server's Spotify service, rendered from the catalogue's <spotify>: the
' pages of content.aspx?channel=spotify (first screen, play lists, album and artist tracks, an
' artist's albums, top lists, search, the account check profile=true, reports of unplayable
' tracks), the play lists and albums it keeps cached (content.aspx?playlist=), the Spotify stream
' requests of php/stream.php (msg=[ogg]-...) and, in the stream request service
' (Comm/appcomm.aspx), the requests for tracks it has no source of its own for. It signs in only
' the catalogue's accounts and plays only for premium ones. The Digital TV page lists the
' catalogue's featured artists (Featured).
Friend Module Spotify
    ''' <summary>Spotify requests queued in Comm: comm id and the request.</summary>

    Private ReadOnly Property Data As XElement
        Get
            Return Catalogue.Data.Element("spotify")
        End Get
    End Property

    ''' <summary>
    ''' The account user signs in to with pwd, Nothing when none. The program sends a password as
    ''' each character's code followed by one random letter; the catalogue's is compared in that form.
    ''' </summary>
    Friend Function Account(ByVal user As String, ByVal pwd As String) As XElement
        Return Data.Elements("account").FirstOrDefault(Function(a) Catalogue.Attr(a, "user") = user AndAlso _
            pwd Like String.Concat(Catalogue.Attr(a, "password").Select(Function(c) AscW(c) & "[a-z]")))
    End Function

    ''' <summary>Rows for the Digital TV page: the featured artists, tagged "[ogg]-artist_ID".</summary>
    Friend Function Featured() As IEnumerable(Of String)
        Return Data.Elements("artist").Where(Function(a) Catalogue.Attr(a, "featured") = "true").Select( _
            Function(a) Content.Row("[ogg]-artist_" & Catalogue.Attr(a, "id"), Images.Url("artist", Catalogue.Attr(a, "id")), Catalogue.Attr(a, "name"), "Spotify: all songs by this artist"))
    End Function

    ''' <summary>
    ''' content.aspx?channel=spotify. Without a listing it is the first screen (also view=toplists):
    ''' the "Spotify" heading the program draws its icons under. A listing (playlists=[list] or
    ''' =ID, album_tracks=, artist_tracks=, artist_albums_named=, toplist_track|artist|album=[list],
    ''' search=; "[img]" before the value asks for album covers) and profile=true need the account
    ''' of user= and pwd=, else the page says "Invalid username and/or password!". A listing is a
    ''' heading and up to max= rows inside &lt;spotifydata&gt;; profile=true answers whether the
    ''' account is premium.
    ''' </summary>
    Friend Function Page(ByVal req As Request) As Answer
        If req.Param("unplayable") <> "" Then Return New Answer("[reported=" & req.Param("unplayable") & "]", "text/plain")
        Dim logo As String = Images.Url("logo", "spotify")
        Dim kind As String = New String() {"playlists", "album_tracks", "artist_tracks", "artist_albums_named", "toplist_track", "toplist_artist", "toplist_album", "search"}.FirstOrDefault(Function(k) req.Params.ContainsKey(k))
        If kind Is Nothing And req.Param("profile") = "" Then Return New Answer(Content.Page(logo, {"<h2>Spotify</h2>"}))
        Dim user As XElement = Account(req.Param("user"), req.Param("pwd"))
        If user Is Nothing Then Return New Answer(Content.Page(logo, {"<h2>Invalid username and / or password</h2>", "<p>Invalid username and/or password!</p>"}))
        If kind Is Nothing Then
            If Catalogue.Attr(user, "premium") <> "true" Then Return New Answer("Sorry, you need a premium account", "text/plain")
            Return New Answer("[profile=" & Catalogue.Attr(user, "user") & "|premium=true]", "text/plain")
        End If

        Dim value As String = req.Param(kind)
        Dim covers As Boolean = value.StartsWith("[img]")
        value = value.Replace("[img]", "")
        Dim max As Integer = 10
        Integer.TryParse(req.Param("max"), max)
        Dim tracks As IEnumerable(Of XElement) = Data.Elements("album").Elements("track")
        Dim heading As String = "No results"
        Dim items As IEnumerable(Of XElement) = New XElement() {}
        Select Case kind
            Case "playlists"
                Dim lists As IEnumerable(Of XElement) = Data.Elements("playlist").Where(Function(p) Catalogue.Attr(p, "user") = Catalogue.Attr(user, "user"))
                Dim list As XElement = lists.FirstOrDefault(Function(p) Catalogue.Attr(p, "id") = value)
                If value = "[list]" Then
                    heading = "Play lists"
                    items = lists
                ElseIf list IsNot Nothing Then
                    heading = Catalogue.Attr(list, "name")
                    items = list.Elements("item").Select(Function(i) Catalogue.Find("track", Catalogue.Attr(i, "track")))
                End If
            Case "album_tracks", "artist_tracks"
                Dim owner As XElement = Catalogue.Find(kind.Substring(0, kind.IndexOf("_")), value)
                If owner IsNot Nothing Then
                    heading = Catalogue.Attr(owner, "name")
                    items = If(kind = "album_tracks", owner.Elements("track"), tracks.Where(Function(t) Catalogue.Attr(t.Parent, "artist") = value))
                End If
            Case "artist_albums_named"
                heading = "Albums"
                items = Data.Elements("album").Where(Function(a) Catalogue.Attr(ArtistOf(a), "name").Equals(value, StringComparison.OrdinalIgnoreCase))
            Case "toplist_track"
                heading = "Top Tracks"
                items = tracks.OrderByDescending(Function(i) Plays(i))
            Case "toplist_artist"
                heading = "Top Artists"
                items = Data.Elements("artist").OrderByDescending(Function(i) Plays(i))
            Case "toplist_album"
                heading = "Top Albums"
                items = Data.Elements("album").OrderByDescending(Function(i) Plays(i))
            Case "search"
                heading = "Search results"
                items = tracks.Where(Function(t) (Catalogue.Attr(t, "title") & "|" & Catalogue.Attr(t.Parent, "name") & "|" & Catalogue.Attr(ArtistOf(t.Parent), "name")).IndexOf(value, StringComparison.OrdinalIgnoreCase) > -1)
        End Select

        Dim lines As New List(Of String)
        lines.Add(If(heading = "Play lists", "<h2 class=""offsetlogo"">Play lists</h2>", "<h2>" & heading & "</h2>"))
        lines.Add("<spotifydata>")
        Dim position As Integer = 0
        For Each item As XElement In items.Where(Function(i) i IsNot Nothing).Take(max)
            position += 1
            lines.Add(Row(item, position, covers))
        Next
        lines.Add("</spotifydata>")
        Return New Answer(Content.Page(logo, lines))
    End Function

    ''' <summary>The artist of an album.</summary>
    Private Function ArtistOf(ByVal album As XElement) As XElement
        Return Catalogue.Find("artist", Catalogue.Attr(album, "artist"))
    End Function

    ''' <summary>The albums of the artist with that id.</summary>
    Private Function AlbumsOf(ByVal artistId As String) As IEnumerable(Of XElement)
        Return Data.Elements("album").Where(Function(a) Catalogue.Attr(a, "artist") = artistId)
    End Function

    ''' <summary>A track's plays; an album's or artist's are those of its tracks.</summary>
    Private Function Plays(ByVal item As XElement) As Long
        Select Case item.Name.LocalName
            Case "track"
                Return CLng(Val(Catalogue.Attr(item, "plays")))
            Case "artist"
                Return AlbumsOf(Catalogue.Attr(item, "id")).Sum(Function(i) Plays(i))
        End Select
        Return item.Elements("track").Sum(Function(i) Plays(i))
    End Function

    ''' <summary>
    ''' One row, as the program's loader and info panel read it: link (tag), picture (the album's,
    ''' artist's or play list's cover when covers are asked for, else a plain one), the title twice
    ''' (class="play_video" for the info panel, &lt;h3&gt; for the row), &lt;p&gt;text&lt;/p&gt; and, for
    ''' tracks, albums and artists, &lt;album id=""&gt; and &lt;artist id=""&gt;. Tags: a track
    ''' "[ogg]-ID_POSITION", an album "[ogg]-album_ID", an artist "[ogg]-artist_ID", a play list
    ''' "[ogg]-playlist_all_ID".
    ''' </summary>
    Private Function Row(ByVal item As XElement, ByVal position As Integer, ByVal covers As Boolean) As String
        Dim id As String = Catalogue.Attr(item, "id")
        Dim title As String = Catalogue.Attr(item, "name")
        Dim album As XElement = Nothing
        Dim artist As XElement = Nothing
        Dim tag As String
        Dim text As String
        Select Case item.Name.LocalName
            Case "track"
                album = item.Parent
                artist = ArtistOf(album)
                title = Catalogue.Attr(item, "title")
                tag = "[ogg]-" & id & "_" & position
                text = Catalogue.Attr(artist, "name") & " - " & Catalogue.Attr(album, "name")
            Case "album"
                album = item
                artist = ArtistOf(album)
                tag = "[ogg]-album_" & id
                text = Catalogue.Attr(artist, "name")
            Case "artist"
                artist = item
                tag = "[ogg]-artist_" & id
                text = String.Join(", ", AlbumsOf(id).Select(Function(a) Catalogue.Attr(a, "name")))
            Case Else
                tag = "[ogg]-playlist_all_" & id
                text = item.Elements("item").Count() & " tracks"
        End Select
        Dim picture As String = Images.Url("icon", "track")
        If covers And album IsNot Nothing Then
            picture = Images.Url("album", Catalogue.Attr(album, "id"))
        ElseIf covers Then
            picture = Images.Url(item.Name.LocalName, id)
        End If
        Dim line As String = "<a href=""" & tag & """><img src=""" & picture & """ /></a><span class=""play_video"">" & title & "</span><h3>" & title & "</h3><p>" & text & "</p>"
        If artist IsNot Nothing Then line &= "<album id=""" & Catalogue.Attr(album, "id") & """>" & Catalogue.Attr(album, "name") & "</album><artist id=""" & Catalogue.Attr(artist, "id") & """>" & Catalogue.Attr(artist, "name") & "</artist>"
        Return line
    End Function

    ''' <summary>
    ''' content.aspx?playlist=USER_LIST or album_ALBUM, msg=USER|PASSWORD|...: the account's play
    ''' list or the album as a .pls of stream.php links to the tracks the server has a source for
    ''' (a play list's tracks go by their place in it, as the program asks for them); "" when there
    ''' is no such list, so the program asks stream.php instead.
    ''' </summary>
    Friend Function CachedList(ByVal req As Request) As Answer
        Dim msg As String() = (req.Param("msg") & "||").Split("|"c)
        Dim user As XElement = Account(msg(0), msg(1))
        Dim file As String = req.Param("playlist")
        Dim list As XElement = Nothing
        Dim context As String = ""
        If user IsNot Nothing And file.StartsWith("album_") Then
            list = Catalogue.Find("album", file.Substring(6))
            context = "album_tracks_"
        ElseIf user IsNot Nothing Then
            list = Data.Elements("playlist").FirstOrDefault(Function(p) Catalogue.Attr(p, "user") = msg(0) And msg(0) & "_" & Catalogue.Attr(p, "id") = file)
            context = "playlist_track_"
        End If
        If list Is Nothing Then Return New Answer("", "text/plain")

        Dim pls As New StringBuilder("[playlist]" & vbLf)
        Dim entries As Integer = 0
        Dim places As List(Of XElement) = list.Elements().ToList()
        For place As Integer = 1 To places.Count
            Dim track As XElement = places(place - 1)
            If track.Name.LocalName = "item" Then track = Catalogue.Find("track", Catalogue.Attr(track, "track"))
            If track Is Nothing OrElse Catalogue.Attr(track, "available") = "false" Then Continue For
            entries += 1
            Dim id As String = If(context = "album_tracks_", Catalogue.Attr(track, "id"), CStr(place))
            pls.Append("File" & entries & "=http://203.0.113.10/php/stream.php?device=" & req.Param("device") & "&msg=" & msg(0) & "|" & msg(1) & "|" & context & Catalogue.Attr(list, "id") & "|" & id & "|" & vbLf)
            pls.Append("Title" & entries & "=" & Catalogue.Attr(ArtistOf(track.Parent), "name") & " - " & Catalogue.Attr(track, "title") & vbLf)
            pls.Append("Length" & entries & "=-1" & vbLf)
        Next
        pls.Append("NumberOfEntries=" & entries & vbLf & "Version=2" & vbLf)
        Return New Answer(pls.ToString(), "audio/x-scpls")
    End Function

    ''' <summary>
    ''' The track a Spotify stream request "USER|PASSWORD|CONTEXT|ID|" names: in a play list's
    ''' context ("playlist_track_LIST") ID is its place in the list, elsewhere the track's id.
    ''' </summary>
    Private Function RequestedTrack(ByVal parts As String()) As XElement
        If parts(2).StartsWith("playlist_track_") Then
            Dim list As XElement = Catalogue.Find("playlist", parts(2).Substring(15))
            Dim place As Integer
            If list Is Nothing OrElse Not Integer.TryParse(parts(3), place) OrElse place < 1 OrElse place > list.Elements("item").Count() Then Return Nothing
            Return Catalogue.Find("track", Catalogue.Attr(list.Elements("item").ElementAt(place - 1), "track"))
        End If
        Return Catalogue.Find("track", parts(3))
    End Function

    ''' <summary>
    ''' php/stream.php?msg=[ogg]-USER|PASSWORD|CONTEXT|ID|: "[source=http://...]" for a track the
    ''' server has (the program then plays stream.php's link for it), "[source=spotify:track:ID]"
    ''' for one only Spotify could give (the program queues it in Comm); a free account is told a
    ''' premium one is required, an unknown one gets no source.
    ''' </summary>
    Friend Function Stream(ByVal req As Request) As Answer
        Dim msg As String = req.Param("msg")
        If Not msg.StartsWith("[ogg]-") Then Return Nothing
        Dim parts As String() = (msg.Substring(6) & "||||").Split("|"c)
        Dim user As XElement = Account(parts(0), parts(1))
        If user Is Nothing Then Return New Answer("[unauthorised]", "text/plain")
        If Catalogue.Attr(user, "premium") <> "true" Then Return New Answer("A Premium Spotify account is required", "text/plain")
        Dim track As XElement = RequestedTrack(parts)
        If track IsNot Nothing AndAlso Catalogue.Attr(track, "available") <> "false" Then Return New Answer("[source=http://203.0.113.10/Spotify/" & Catalogue.Attr(track, "id") & ".ogg]", "text/plain")
        Return New Answer("[source=spotify:track:" & parts(3) & "]", "text/plain")
    End Function

    ''' <summary>
    ''' The poll (Comm/appcomm.aspx msg=[checkId~ID]) of a Spotify request msg=[ogg]-..., which
    ''' Streaming.Comm queues: "[processed=2|pwd=TRACK|]" when the track can be had, 3 for an
    ''' account that may not play, 4 when the source is unavailable.
    ''' </summary>
    Friend Function Prepared(ByVal msg As String) As Answer
        Dim parts As String() = (msg.Substring(6) & "||||").Split("|"c)
        Dim user As XElement = Account(parts(0), parts(1))
        Dim track As XElement = RequestedTrack(parts)
        If user Is Nothing OrElse Catalogue.Attr(user, "premium") <> "true" Then Return New Answer("[processed=3|]", "text/plain")
        If track Is Nothing OrElse Catalogue.Attr(track, "available") = "false" Then Return New Answer("[processed=4|]", "text/plain")
        Return New Answer("[processed=2|pwd=" & Catalogue.Attr(track, "id") & "|]", "text/plain")
    End Function
End Module
