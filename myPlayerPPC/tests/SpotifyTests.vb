''' <summary>
''' Spotify (J21) against the stand-in server: a Digital TV row tagged "[ogg]-" opens its listing,
''' the settings the info panel's button opens are saved, and a track reaches the stand-in player;
''' then the rules that rest under it: the cached .pls and the notices for the stream answers.
''' </summary>
Public Class SpotifyTests
    Inherits TestPlace

    ''' <summary>The page's thumbnail tagged tag, Nothing while there is none.</summary>
    Private Shared Function Row(ByVal form As myPlayerPPC.myPlayerPPC, ByVal tag As String) As PictureBox
        Return CType(Field(form, "_mypanel"), Panel).Controls.OfType(Of PictureBox).FirstOrDefault(Function(p) p.Width > 40 AndAlso tag.Equals(p.Tag))
    End Function

    <Fact>
    Public Sub SpotifyRowOpensListingSettingsSaveAndTrackPlays()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
            options.playerPref = "custom"
            options.cmdline = Player

            ' No account yet: the artist's listing is refused, and the notice offers the settings.
            Assert.NotNull(Row(form, "[ogg]-artist_lanterns"))
            Run(form, "clickEpisode", Row(form, "[ogg]-artist_lanterns"), EventArgs.Empty)
            Dim settings As Func(Of Button) = Function() All(Field(form, "_infoPanel")).OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Spotify Settings")
            Assert.True(WaitFor(Function() settings() IsNot Nothing, 10))
            Assert.Contains("Authentication Error", All(Field(form, "_infoPanel")).Select(Function(c) c.Text))
            settings().PerformClick()

            Dim panel As Panel = Field(form, "_optionsPanel")
            Assert.Equal("SpotifySettings", panel.Name)
            panel.Controls("spotify_user").Text = "listener"
            panel.Controls("spotify_pwd").Text = "tide42"
            form.Menu.MenuItems.Cast(Of MenuItem).First(Function(m) m.Text = "Save").PerformClick()
            Assert.Contains("spotify_user=listener" & vbCrLf & "spotify_pwd=tide42" & vbCrLf, File.ReadAllText("options.ini"))

            ' Signed in, the row opens the artist's tracks, and a track goes to the player.
            Dim list As Panel = Field(form, "_mypanel")
            Assert.True(WaitFor(Function() list.Enabled, 10))
            Run(form, "clickEpisode", New PictureBox With {.Tag = "[ogg]-artist_lanterns", .Width = 20}, EventArgs.Empty)
            Assert.True(WaitFor(Function() Row(form, "[ogg]-sp0101_1") IsNot Nothing And list.Enabled, 10))
            Dim before As Integer = If(File.Exists("player.log"), File.ReadAllLines("player.log").Length, 0)
            Run(form, "clickEpisode", Row(form, "[ogg]-sp0101_1"), EventArgs.Empty)
            Assert.True(WaitFor(Function() File.Exists("player.log") AndAlso File.ReadAllLines("player.log").Length > before, 10))
            Assert.Matches("^http://203\.0\.113\.10/php/stream\.php\?device=\w*&msg=listener\|(\d+[a-z])+\|artist_tracks_lanterns\|sp0101\|$", File.ReadAllLines("player.log")(before))
        Finally
            form.Close()
        End Try
    End Sub

    ''' <summary>
    ''' writeSpotifyPlaylist: a play list goes to Playlists, an album ("album_…") to Albums, cut
    ''' before any "&lt;!DOCTYPE", read-only, and is written again over its read-only copy; the
    ''' player is given its quoted path.
    ''' </summary>
    <Fact>
    Public Sub SpotifyPlaylistIsCachedReadOnlyInItsFolder()
        Dim form As New myPlayerPPC.myPlayerPPC
        Dim streaming As New myPlayerPPC.StreamingThread
        streaming.initThread(form, "myPlayer", "2.300", "", "", "", "", "", New myPlayerPPC.optionSettings, form.urlSpotify, "Lite")
        Dim album As String = Path.Combine("Albums", "album_test.pls")
        Try
            Assert.Equal("""" & Path.Combine("Playlists", "listener_test.pls") & """", Run(streaming, "writeSpotifyPlaylist", "[playlist]" & vbLf, "listener_test.pls"))
            Run(streaming, "writeSpotifyPlaylist", "[playlist]" & vbLf & "File1=a" & vbLf, "album_test.pls")
            Assert.Equal("""" & album & """", Run(streaming, "writeSpotifyPlaylist", "[playlist]" & vbLf & "File1=b" & vbLf & "<!DOCTYPE html><html />", "album_test.pls"))
            Assert.Equal("[playlist]" & vbLf & "File1=b" & vbLf, File.ReadAllText(album))
            Assert.True(New FileInfo(album).IsReadOnly)
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' requestSpotifyStream's notices for the stand-in's answers: a free account (the profile
    ''' check), a track whose source is unavailable (Comm's poll answers 4), a wrong password; each
    ''' ends with no stream.
    ''' </summary>
    <Theory>
    <InlineData("freelistener", "shore7", "toplist_track=[list]", "[ogg]-sp0101_1", "Service Unavailable", "mySpot can only play")>
    <InlineData("listener", "tide42", "album_tracks=harbournights", "[ogg]-sp0103_3", "Stream Unavailable", "The version of the song requested could not be accessed")>
    <InlineData("listener", "tide43", "album_tracks=harbournights", "[ogg]-sp0101_1", "Authentication Error", "Spotify login failed")>
    Public Sub SpotifyStreamAnswerShowsItsNotice(ByVal user As String, ByVal pwd As String, ByVal listing As String, ByVal tag As String, ByVal title As String, ByVal notice As String)
        Dim form As New myPlayerPPC.myPlayerPPC
        Dim streaming As New myPlayerPPC.StreamingThread
        Dim notices As New List(Of String)
        Dim links As New List(Of String)
        AddHandler streaming.InfoMessage, Sub(sender, msg, t) notices.Add(t & "|" & msg)
        AddHandler streaming.ProcessStream, Sub(sender, link) links.Add(link)
        Dim options As New myPlayerPPC.optionSettings With {.spotifyUser = user, .spotifyPwd = pwd}
        streaming.initThread(form, "myPlayer", "2.300", "", "", "", "", tag, options, form.urlSpotify & "&" & listing & "&max=10", "Lite")
        Try
            Run(streaming, "requestSpotifyStream", tag)
            Assert.Single(notices)
            Assert.StartsWith(title & "|" & notice, notices(0))
            Assert.Equal(New String() {""}, links)
        Finally
            form.Dispose()
        End Try
    End Sub
End Class
