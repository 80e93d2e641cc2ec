' Stand-in server, entry point: one program that stands in for the servers the program reaches
' over HTTP (content server, update site, licence service, ...). Run "mono StubServer.exe <port>
' [catalogue.xml]"; port 0 picks a free one, and the first line on stdout is the port in use. It
' listens on 127.0.0.1 only and is reached through http_proxy=http://127.0.0.1:<port>/.
Friend Module Program
    ''' <summary>
    ''' The routing table: "host/path?name=value&amp;name" and the handler that answers it (see
    ''' Route). Of the lines that match a request, the one with most query conditions answers; a
    ''' handler may return Nothing for "not mine" (404). An area is one module file and one line here.
    ''' </summary>
    Friend ReadOnly Routes As Route() = {
        New Route("www.updates.example/myPlayer/myPlayer2.xml", AddressOf Updates.VersionFile),
        New Route("203.0.113.10/content.aspx?viewmenu", AddressOf Content.Menu),
        New Route("203.0.113.10/content.aspx?channel=hdtv", AddressOf Content.DigitalTV),
        New Route("*/images/", AddressOf Images.Picture),
        New Route("*/auth/appauth.aspx", AddressOf Licence.Check),
        New Route("stub.control/credit", AddressOf TestControl.SetCredit),
        New Route("203.0.113.10/content.aspx?channel=spotify", AddressOf Spotify.Page),
        New Route("203.0.113.10/content.aspx?playlist", AddressOf Spotify.CachedList),
        New Route("203.0.113.10/php/stream.php?msg", AddressOf Spotify.Stream),
        New Route("203.0.113.10/content.aspx?channel=iplayer&category=search_*&platform", AddressOf Search.Results),
        New Route("203.0.113.10/content.aspx?details", AddressOf Search.Details),
        New Route("203.0.113.10/content.aspx?channel=iplayer", AddressOf CatchUp.IPlayer),
        New Route("203.0.113.10/content.aspx?channel=itv", AddressOf CatchUp.Service),
        New Route("203.0.113.10/content.aspx?channel=four", AddressOf CatchUp.Service),
        New Route("203.0.113.10/content.aspx?channel=five", AddressOf CatchUp.Service),
        New Route("203.0.113.10/content.aspx?channel=msn", AddressOf CatchUp.Service),
        New Route("203.0.113.10/content.aspx?channel=sbs", AddressOf CatchUp.Service),
        New Route("203.0.113.10/content.aspx?channel=premleague", AddressOf CatchUp.Service),
        New Route("203.0.113.10/content.aspx?channel=highlights", AddressOf CatchUp.Service),
        New Route("www.bbc.co.uk/mobile/iplayer/", AddressOf Bbc.Page),
        New Route("www.player-site.example/myPlayer/", AddressOf Site.Page),
        New Route("203.0.113.10/content.aspx?streamsize", AddressOf Streaming.StreamSize),
        New Route("*/comm/appcomm.aspx", AddressOf Streaming.Comm),
        New Route("203.0.113.10/php/stream.php", AddressOf Streaming.Stream),
        New Route("medialocator.itv.com/", AddressOf Streaming.MediaLocator),
        New Route("mediaweb.musicradio.com/", AddressOf Streaming.Radio),
        New Route("m.tvcatchup.com/", AddressOf TVSite.Site),
        New Route("84.234.16.45/live/", AddressOf TVSite.Live),
        New Route("203.0.113.10/content.aspx?channel=hdtv&category=LiveTV", AddressOf LivePages.LiveTV),
        New Route("203.0.113.10/content.aspx?channel=radio", AddressOf LivePages.LiveRadio),
        New Route("www.tiscali.co.uk/tv/", AddressOf LivePages.Guide),
        New Route("www.todaypda.com/en/stream/", AddressOf TodayPda.Site),
        New Route("203.0.113.10/content.aspx?episode&download=true", AddressOf Downloads.DownloadURL),
        New Route("203.0.113.10/media/", AddressOf Downloads.MediaFile)
    }

    Sub Main(ByVal args As String())
        Dim port As Integer = 0
        If args.Length > 0 Then port = Integer.Parse(args(0))
        Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.xml")
        If args.Length > 1 Then file = args(1)
        Catalogue.Load(file)
        Server.Run(port, Routes)
    End Sub
End Module
