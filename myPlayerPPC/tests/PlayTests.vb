''' <summary>
''' Playing (J3, J11, J20) against the stand-in server: rows tapped through clickEpisode end with
''' the stand-in player (stubs/player) holding the link, or on the program's notice.
''' </summary>
Public Class PlayTests
    Inherits TestPlace


    ''' <summary>The form, shown and past its first page (Digital TV, the default view).</summary>
    Private Shared Function OpenForm() As myPlayerPPC.myPlayerPPC
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
        options.playerPref = "custom"
        options.cmdline = Player
        options.tv_cmdline = Player
        options.radio_cmdline = Player
        options.rtmp_cmdline = Player
        options.streamSetting = "myplayer"
        options.downloadPath = Path.GetFullPath("Downloads")
        Directory.CreateDirectory(options.downloadPath)
        Return form
    End Function

    ''' <summary>Taps a row: a thumbnail tagged tag on the page baseURL, through clickEpisode.</summary>
    Private Shared Sub Tap(ByVal form As myPlayerPPC.myPlayerPPC, ByVal baseURL As String, ByVal tag As String)
        SetField(form, "_baseURL", baseURL)
        Tap(form, tag)
    End Sub

    ''' <summary>Taps a row of the current page: a thumbnail tagged tag, through clickEpisode.</summary>
    Private Shared Sub Tap(ByVal form As myPlayerPPC.myPlayerPPC, ByVal tag As String)
        Call Run(form, "clickEpisode", New PictureBox With {.Tag = tag, .Width = 20}, EventArgs.Empty)
    End Sub

    ''' <summary>The next line the stand-in player records, "" when none comes within seconds.</summary>
    Private Shared Function NextPlayed(ByVal form As myPlayerPPC.myPlayerPPC, ByVal action As Action, ByVal seconds As Integer) As String
        Dim before As Integer = Played().Length
        action()
        WaitFor(Function() Played().Length > before, seconds)
        Return If(Played().Length > before, Played()(before), "")
    End Function

    ''' <summary>Whether the stream thread a tap started has handed on its link: processStream enables the list again.</summary>
    Private Shared Function Streamed(ByVal form As myPlayerPPC.myPlayerPPC) As Boolean
        Return CType(Field(form, "_mypanel"), Panel).Enabled
    End Function

    Private Shared Function Played() As String()
        If Not File.Exists("player.log") Then Return New String() {}
        Return File.ReadAllLines("player.log")
    End Function

    ''' <summary>Every text on the open info panel (title, message, buttons).</summary>
    Private Shared Function InfoTexts(ByVal form As myPlayerPPC.myPlayerPPC) As List(Of String)
        Dim info As Panel = Field(form, "_infoPanel")
        If info Is Nothing Then Return New List(Of String)
        Return (New Control() {info}).Concat(All(info)).Select(Function(c) c.Text).ToList()
    End Function

    <Fact>
    Public Sub LiveTVRowPlaysItsStreamWithTheTVPlayerArguments()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
            options.tv_cmdlineArgs = "-fullscreen %link%"
            ClickMenu(form, "View", "TV Streams", "Favourites")
            Dim link As String = CType(CType(Field(form, "_customLiveTVChannels"), ArrayList)(0), myPlayerPPC.addChannel).stream
            Assert.Equal("-fullscreen " & link, NextPlayed(form, Sub() Tap(form, link), 10))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RadioSdpRowPlaysTheStreamItsDescriptionNames()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            ClickMenu(form, "View", "Radio Streams", "Favourites")
            Assert.Equal("rtsp://mediaweb.musicradio.com/classicfm.3gp", NextPlayed(form, Sub() Tap(form, "http://mediaweb.musicradio.com/classicfm.sdp"), 10))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ItvMediaLocatorRowPlaysTheWindowsMediaStream()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            CType(Field(form, "_options"), myPlayerPPC.optionSettings).streamSetting = "direct"
            Assert.Equal("mms://itvbrdbnd.wm.itv.com/b00t0011.wmv", NextPlayed(form, Sub() Tap(form, form.urlITV, "http://medialocator.itv.com/?vodcrid=crid://itv.com/b00t0011"), 10))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Billing answers unpaid: a catch-up episode streamed through the server stops on the
    ''' Insufficient Credit panel, whose button opens the credit page.
    ''' </summary>
    <Fact>
    Public Sub CatchUpRowStopsOnInsufficientCredit()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            Dim before As Integer = Played().Length
            Tap(form, form.urlBBCiPlayer, "episode/b00t0001")
            Assert.True(WaitFor(Function() InfoTexts(form).Contains("Insufficient Credit") AndAlso Streamed(form), 10))
            Assert.Contains(InfoTexts(form), Function(t) t.StartsWith("You do not have sufficient streaming credit"))
            Assert.Contains("myPlayer Streaming Credit", InfoTexts(form))
            Assert.Equal(before, Played().Length)
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' J20: the Insufficient Credit panel's button opens the credit page in the browser (the
    ''' stand-in browser, through xdg-open).
    ''' </summary>
    <Fact(Skip:="Mono 6.8 here never runs xdg-open for Process.Start of a URL (ShellExecute gives up after finding it)")>
    Public Sub CreditButtonOpensTheCreditPage()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            Tap(form, form.urlBBCiPlayer, "episode/b00t0001")
            Assert.True(WaitFor(Function() InfoTexts(form).Contains("Insufficient Credit"), 10))
            Dim info As Panel = Field(form, "_infoPanel")
            Dim button As Button = info.Controls.OfType(Of Control).SelectMany(Function(c) c.Controls.OfType(Of Button)).First(Function(b) b.Text = "myPlayer Streaming Credit")
            button.PerformClick()
            Assert.True(WaitFor(Function() File.Exists("browser.log") AndAlso File.ReadAllText("browser.log").Contains("http://www.landarix.example/myPlayer/credit.aspx"), 10))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>With credit given by the test, the stream request to Comm is polled until the server stream is ready.</summary>
    <Fact>
    Public Sub CatchUpRowWithCreditPlaysTheServerStream()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            SetCredit(1000000)
            Dim played As String = NextPlayed(form, Sub() Tap(form, form.urlBBCiPlayer, "episode/b00t0001"), 20)
            Assert.Matches("^http://vlc_user:[0-9a-f]+@203\.0\.113\.11:680[1-9]/$", played)
        Finally
            SetCredit(0)
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DigitalTVRowPlaysTheBufferedChannel()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
            Dim row As PictureBox = CType(Field(form, "_mypanel"), Panel).Controls.OfType(Of PictureBox).First(Function(p) p.Tag IsNot Nothing AndAlso p.Tag.ToString = "[live]-BBC1_1")
            Dim played As String = NextPlayed(form, Sub() Run(form, "clickEpisode", row, EventArgs.Empty), 30)
            Assert.Equal(options.downloadPath & "\bbc1.mps", played)
            Assert.True(New FileInfo(options.downloadPath & "/bbc1.mps").Length > 0)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub OffAirChannelIsUnavailable()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            Dim row As PictureBox = CType(Field(form, "_mypanel"), Panel).Controls.OfType(Of PictureBox).First(Function(p) p.Tag IsNot Nothing AndAlso p.Tag.ToString.EndsWith("_off"))
            Run(form, "clickEpisode", row, EventArgs.Empty)
            Assert.True(WaitFor(Function() InfoTexts(form).Contains("Stream Unavailable") AndAlso Streamed(form), 10))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The buffer signs in on the TV site, reads the playlist's MEDIA-SEQUENCE and appends every
    ''' segment the stream host has, in order, to the channel's .mps file.
    ''' </summary>
    <Fact>
    Public Sub BufferThreadAppendsThePlaylistSegments()
        Dim form As New myPlayerPPC.myPlayerPPC
        Try
            Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
            options.downloadPath = Path.GetFullPath("Downloads")
            Directory.CreateDirectory(options.downloadPath)
            Dim livetv As XElement = Catalogue.Element("livetv")
            Dim expected As Long = CLng(livetv.@segments) * CLng(livetv.@segmentsize)
            Dim mps As New FileInfo(Path.Combine(options.downloadPath, "bbc2.mps"))

            Assert.True(form.downloadHighStream("BBC2_2"))
            WaitFor(Function()
                        mps.Refresh()
                        Return mps.Exists AndAlso mps.Length >= expected
                    End Function, 15)
            Assert.Equal(expected, mps.Length)
            Assert.Equal(&H47, File.ReadAllBytes(mps.FullName)(CInt(livetv.@segmentsize)))
        Finally
            CType(Field(form, "bThread"), myPlayerPPC.BufferThread).terminate = True
            form.Dispose()
        End Try
    End Sub

    ''' <summary>The player and its arguments follow the page: Digital TV, live TV, radio, the rest.</summary>
    <Fact>
    Public Sub PlayerAndArgumentsFollowThePage()
        Dim form As New myPlayerPPC.myPlayerPPC
        Try
            Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
            options.cmdline = "main" : options.cmdlineArgs = "m"
            options.tv_cmdline = "tv" : options.tv_cmdlineArgs = "t"
            options.rtmp_cmdline = "rtmp" : options.rtmp_cmdlineArgs = "r"
            options.radio_cmdline = "radio" : options.radio_cmdlineArgs = "a"
            Dim choice = Function(url As String) As String
                             SetField(form, "_baseURL", url)
                             Return form.getPlayerSetting(False) & " " & CStr(Run(form, "getPlayerArguments"))
                         End Function
            options.defaultStreamDTV = "3g"
            Assert.Equal("tv t", choice(form.urlLiveHDTV & "&user=1"))
            options.defaultStreamDTV = "hd"
            Assert.Equal("rtmp r", choice(form.urlLiveHDTV))
            Assert.Equal("tv t", choice(form.urlLiveTV))
            Assert.Equal("tv t", choice("http://www.todaypda.com/en/stream/television.html"))
            Assert.Equal("radio a", choice(form.urlLiveRadio))
            Assert.Equal("main m", choice(form.urlBBCiPlayer))
            options.playerPref = "specify"
            Assert.Equal("main m", choice(form.urlLiveRadio))
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The stream size answer: the episode's catalogue size, a direct rtsp stream for players
    ''' other than CorePlayer (asked for the .3gp), and "insufficient_credit" while the credit does
    ''' not cover it; the credit answer gives credit and session use.
    ''' </summary>
    <Fact>
    Public Sub StreamSizeAndCreditAnswers()
        Dim form As New myPlayerPPC.myPlayerPPC
        Try
            Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
            options.cmdline = Player
            Assert.Equal("52428800|insufficient_credit", form.getStreamSize("[vlc]-iplayer\b00t0001.mp4"))
            Assert.Equal("0|0", form.getCredit("", True))
            SetCredit(60000000)
            Assert.Equal("52428800", form.getStreamSize("[vlc]-iplayer\b00t0001.mp4"))
            Assert.Equal("60000000|0", form.getCredit("", True))
            options.cmdline = "\Windows\wmplayer.exe"
            Assert.Equal("52428800|rtsp://203.0.113.10/b00t0001.3gp", form.getStreamSize("[vlc]-iplayer\b00t0001.mp4"))
            Assert.Equal("unavailable", form.getStreamSize("[vlc]-iplayer\nosuchepisode.mp4"))
        Finally
            SetCredit(0)
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' "" tells of the failure unless a notice already does; "[update_mandatory]" disables the
    ''' program and shows About.
    ''' </summary>
    <Fact>
    Public Sub FailedAndOutOfDateStreams()
        Dim form As myPlayerPPC.myPlayerPPC = OpenForm()
        Try
            Run(form, "closeInfo", Nothing, EventArgs.Empty)
            Run(form, "processStream", "")
            Assert.Contains("myPlayer was unable to access the media stream requested.", InfoTexts(form))
            Run(form, "processStream", "[update_mandatory]")
            Assert.True(CBool(Field(form, "_updateMandatory")))
            Dim menus As List(Of MenuItem) = CType(Field(form, "_menuList"), ArrayList).OfType(Of MenuItem).ToList()
            Assert.NotEmpty(menus)
            Assert.All(menus, Sub(m) Assert.False(m.Enabled))
            Assert.Contains(InfoTexts(form), Function(t) t.StartsWith("Version: 2.300"))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TelnetSendsLinesAndReportsFailure()
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
            Dim telnet As New myPlayerPPC.Telnet("127.0.0.1", port)
            Using server As Sockets.TcpClient = listener.AcceptTcpClient()
                Dim reader As New StreamReader(server.GetStream())
                Dim prompt As Byte() = Text.Encoding.ASCII.GetBytes("Password: ")
                server.GetStream().Write(prompt, 0, prompt.Length)
                Assert.True(telnet.writeCommand("secret"))
                Assert.Equal("secret", reader.ReadLine())
                Assert.True(telnet.writeCommand("control channel1 play"))
                Assert.Equal("control channel1 play", reader.ReadLine())
            End Using
            Assert.False(telnet.writeCommand("exit"))
        Finally
            listener.Stop()
        End Try
        Assert.False(New myPlayerPPC.Telnet("127.0.0.1", 1).writeCommand("exit"))
    End Sub
End Class
