' Stand-in for what playing asks of the servers, rendered from the catalogue: the content server's
' stream size (content.aspx?streamsize=) and stream (php/stream.php), the billing and stream
' request service (Comm/appcomm.aspx: credit, ports, stream requests and their polling), the ITV
' media locator (medialocator.itv.com) and the radio site's stream files (mediaweb.musicradio.com:
' show.asx and .sdp). Billing answers the credit TestControl sets, 0 (unpaid) unless a test sets it.
Friend Module Streaming
    ''' <summary>Stream requests accepted by Comm: comm id and the request.</summary>
    Private _requests As New Dictionary(Of Integer, String)

    ''' <summary>The catalogue episode whose id the text holds, Nothing when none.</summary>
    Private Function FindEpisode(ByVal text As String) As XElement
        Return Catalogue.Data.Descendants("episode").FirstOrDefault(Function(e) text.IndexOf(Catalogue.Attr(e, "id"), StringComparison.OrdinalIgnoreCase) > -1)
    End Function

    ''' <summary>
    ''' "streamsize=none" checks the connection ("myPlayer content"); else the size of the episode
    ''' the name holds, "[streamsize=&lt;bytes&gt;]", with a direct rtsp stream for the .3gp version
    ''' (players other than CorePlayer) and "[insufficient_credit]" when the credit does not cover it.
    ''' </summary>
    Friend Function StreamSize(ByVal req As Request) As Answer
        Dim name As String = req.Param("streamsize")
        If name = "none" Then Return New Answer("myPlayer content", "text/plain")
        Dim episode As XElement = FindEpisode(name)
        If episode Is Nothing Then Return New Answer("myPlayer content", "text/plain")
        Dim size As Long = Long.Parse(Catalogue.Attr(episode, "size"))
        Dim answer As String = "myPlayer content [streamsize=" & size
        If name.EndsWith(".3gp") Then answer &= "|rtsp://203.0.113.10/" & Catalogue.Attr(episode, "id") & ".3gp"
        answer &= "]"
        If Catalogue.Credit < size Then answer &= "[insufficient_credit]"
        Return New Answer(answer, "text/plain")
    End Function

    ''' <summary>
    ''' Billing and stream requests. poll=credit: "[credit=&lt;credit&gt;|session=0]"; poll=ports:
    ''' "[portsfailed=0]"; msg=[vlc]-&lt;episode&gt;: "[success=&lt;comm id&gt;]" while there is credit;
    ''' msg=[checkId~&lt;id&gt;]: "[processed=1|pwd=&lt;p&gt;|port=&lt;n&gt;]", the stream being ready.
    ''' Download requests (msg=[dwn]-...) are taken alike and polled through Downloads.Prepared,
    ''' Spotify requests (msg=[ogg]-..., no credit needed) through Spotify.Prepared.
    ''' </summary>
    Friend Function Comm(ByVal req As Request) As Answer
        Dim msg As String = req.Param("msg")
        If req.Param("poll") = "credit" Then
            Return New Answer("[credit=" & Catalogue.Credit & "|session=0]", "text/plain")
        ElseIf req.Param("poll") = "ports" Then
            Return New Answer("[portsfailed=0]", "text/plain")
        ElseIf msg.StartsWith("[checkId~") Then
            Dim id As Integer = Integer.Parse(msg.Substring(9, msg.IndexOf("]") - 9))
            If Not _requests.ContainsKey(id) Then Return New Answer("[no comm id]", "text/plain")
            If _requests(id).StartsWith("[dwn]-") Then Return Downloads.Prepared(_requests(id))
            If _requests(id).StartsWith("[ogg]-") Then Return Spotify.Prepared(_requests(id))
            Dim pwd As String = (_requests(id) & req.Param("device")).GetHashCode().ToString("x8")
            Return New Answer("[processed=1|pwd=" & pwd & "|port=" & (6801 + id Mod 9) & "]", "text/plain")
        ElseIf msg.StartsWith("[vlc]-") Or msg.StartsWith("[dwn]-") Or msg.StartsWith("[ogg]-") Then
            If Catalogue.Credit <= 0 And Not msg.StartsWith("[ogg]-") Then Return New Answer("[insufficient_credit]", "text/plain")
            SyncLock _requests
                Dim id As Integer = _requests.Count + 1
                _requests(id) = msg
                Return New Answer("[success=" & id & "]", "text/plain")
            End SyncLock
        End If
        Return Nothing
    End Function

    ''' <summary>The episode named by file=, as a stream of its catalogue size.</summary>
    Friend Function Stream(ByVal req As Request) As Answer
        Dim episode As XElement = FindEpisode(req.Param("file"))
        If episode Is Nothing Then Return Nothing
        Dim size As Long = Long.Parse(Catalogue.Attr(episode, "size"))
        Return New Answer(New MemoryStream(New Byte(CInt(size) - 1) {}), size, "video/mp4")
    End Function

    ''' <summary>
    ''' The media locator: for the episode the request names, an ASX whose first link is its
    ''' Windows Media stream.
    ''' </summary>
    Friend Function MediaLocator(ByVal req As Request) As Answer
        Dim episode As XElement = FindEpisode(req.Url)
        If episode Is Nothing Then Return Nothing
        Return New Answer("<ASX version=""3.0""><Entry><Ref href=""http://itvbrdbnd.wm.itv.com/" & Catalogue.Attr(episode, "id") & ".wmv?start=0"" /></Entry></ASX>", "video/x-ms-asf")
    End Function

    ''' <summary>
    ''' The radio site: show.asx?StreamID=&lt;streamid&gt; (an ASX naming the station's mms stream) and
    ''' &lt;station id&gt;.sdp (an SDP description whose control line is the station's rtsp stream).
    ''' </summary>
    Friend Function Radio(ByVal req As Request) As Answer
        Dim station As XElement = Nothing
        If req.Path.ToLower = "/show.asx" Then
            station = Catalogue.Data.Descendants("station").FirstOrDefault(Function(s) Catalogue.Attr(s, "streamid") = req.Param("StreamID"))
            If station Is Nothing Then Return Nothing
            Return New Answer("<ASX version=""3.0""><Title>" & Catalogue.Attr(station, "name") & "</Title><Entry><Ref href=""mms://mediaweb.musicradio.com/" & Catalogue.Attr(station, "id") & """ /></Entry></ASX>", "video/x-ms-asf")
        ElseIf req.Path.ToLower.EndsWith(".sdp") Then
            station = Catalogue.Find("station", req.Path.Substring(1, req.Path.Length - 5))
            If station Is Nothing Then Return Nothing
            Return New Answer("v=0" & vbCrLf & "s=" & Catalogue.Attr(station, "name") & vbCrLf & "m=audio 0 RTP/AVP 96" & vbCrLf & "a=control:rtsp://mediaweb.musicradio.com/" & Catalogue.Attr(station, "id") & ".3gp" & vbCrLf, "application/sdp")
        End If
        Return Nothing
    End Function
End Module
