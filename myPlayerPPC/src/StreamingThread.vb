Imports System.Threading
Imports System.Net
Imports System.IO

''' <summary>
''' Resolves one requested episode or channel into a playable link and reports it through the
''' ProcessStream event, where an empty string stands for failure and InfoMessage or ErrorMessage
''' carries the reason. initThread stores the request and settings, then execThread either stops the
''' relay or hands the request to getEpisode. getEpisode picks a route from the request prefix, the
''' stream setting and the base URL: a music-service path, live buffering through the parent, a
''' credit-checked server path with comm-id polling, or direct links that may be relayed through a
''' VLC server driven over telnet by telnetVLC. Playlist files are written read-only into folders
''' under the parent's programPath. All work is synchronous and sleeps while polling, so one call
''' can block its caller for tens of seconds.
''' </summary>
Friend Class StreamingThread
    ''' <summary>
    ''' Supplies the URLs, the programPath folder, the encryption helpers and the player, stream and
    ''' credit settings used below; telnetVLC also publishes its session to it.
    ''' </summary>
    Private _parent As myPlayerPPC
    Private _applicationName As String = "" 'The name of the calling application (appName)
    Private _version As String = "" 'The version of the calling application (appVersion)
    Private _key As String = "" 'The security key of the calling application (appKey)
    Private _deviceGuid As String = "" 'A reference to the device Guid (deviceId)
    Private _deviceInfo As String = "" 'A user entered description of the device (deviceInfo)
    Private _deviceEmail As String = "" 'A user entered email address for the device (deviceEmail)
    ''' <summary>
    ''' The request string that execThread acts on; the value --STOP-- selects the relay stop
    ''' instead of playback, and getEpisode builds the authentication episode number from this field
    ''' rather than from its parameter.
    ''' </summary>
    Private _episode As String = ""
    ''' <summary>
    ''' Replaced wholesale by initThread; every server address, port, codec, debug flag and
    ''' streaming preference below is read from it at the time of use.
    ''' </summary>
    Private _options As New optionSettings
    Private _baseURL As String = "" 'The calling library URL (to specify content category if required (TV, spotiy, lifetstyle etc)
    ''' <summary>
    ''' Compared only with "Pro" and "Premium" when the insufficient-credit message is built; any
    ''' other value, including this default, gets the upgrade text.
    ''' </summary>
    Private _applicationType As String = "Lite" 'Pro / lite or a variation thereof

    ''' <summary>
    ''' Holds the session of the current telnetVLC attempt; each attempt replaces it with a new
    ''' connection, and closeConnection sets it back to Nothing after sending exit.
    ''' </summary>
    Private mytelnet As Telnet = Nothing 'telnet to VLC and control external media stream

    ''' <summary>
    ''' Carries the result of a request: a stream URL, a quoted local file path, the marker
    ''' [update_mandatory], or an empty string when the request failed or was refused.
    ''' </summary>
    Friend Event ProcessStream(ByVal sender As Object, ByVal streamlink As String)
    Friend Event ErrorMessage(ByVal sender As Object, ByVal msg As String)
    ''' <summary>
    ''' Raised with a user-facing message and a title; most refusal paths raise it just before
    ''' ProcessStream with an empty link.
    ''' </summary>
    Friend Event InfoMessage(ByVal sender As Object, ByVal msg As String, ByVal title As String)

    ''' <summary>
    ''' Must run before execThread, since the other methods read these fields and _parent without
    ''' checks; it only copies the values and references it is given and does no work of its own.
    ''' </summary>
    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal applicationName As String, ByVal version As String, ByVal key As String, ByVal deviceGuid As String, ByVal deviceInfo As String, ByVal deviceEmail As String, ByVal episode As String, ByVal options As optionSettings, ByVal baseURL As String, ByVal applicationType As String)
        _parent = parent
        _applicationName = applicationName
        _version = version
        _key = key
        _deviceGuid = deviceGuid
        _deviceInfo = deviceInfo
        _deviceEmail = deviceEmail
        _episode = episode
        _options = options
        _baseURL = baseURL
        _applicationType = applicationType
    End Sub

    ''' <summary>
    ''' Each attempt opens a new connection, sends the password and then the play or stop command
    ''' sequence; a failed write anywhere ends that attempt, so the loop sleeps a second and tries
    ''' again. Returns True only when the whole sequence was accepted, and closes the session before
    ''' it does.
    ''' </summary>
    Friend Function telnetVLC(ByVal rtsplink As String, ByVal command As String) As Boolean
        Dim success As Boolean = False 'This determines if this method is successful
        Try
            Dim retry As Integer = 0
            ' Play gets six attempts; when every attempt fails the caller waits about six seconds
            ' of sleeps plus the connection time before the error message is raised.
            Dim maxAttempts As Integer = 6
            If command = "stop" Then
                'Do not repeat
                maxAttempts = 2
            End If
            For retry = 1 To maxAttempts
                ' A new connection per attempt, so a half-finished command sequence from a failed
                ' attempt is never continued; the password is always the first write.
                mytelnet = New Telnet(_options.serverpublicIP, _options.telnetPort)

                If Not mytelnet Is Nothing Then
                    ' Published to the parent before any command is sent, so the parent holds the
                    ' session even when the attempt later fails.
                    _parent.mytelnet = mytelnet

                    'Write password to telnet session
                    If mytelnet.writeCommand(_options.telnetPwd) = False Then
                        'Make further attempt
                    Else
                        If command = "play" Then
                            ' The broadcast set-up runs in this order: clear all entries, create
                            ' channel1 as an enabled broadcast, keep the stream output open, set
                            ' the input, set the output, then start playing.
                            If mytelnet.writeCommand("del all") = False Then
                                'Make further attempt
                            Else
                                If mytelnet.writeCommand("new channel1 broadcast enabled") = False Then
                                    'Make further attempt
                                Else
                                    If mytelnet.writeCommand("option sout-keep") = False Then
                                        'Make further attempt
                                    Else
                                        If mytelnet.writeCommand("setup channel1 input " & rtsplink) = False Then
                                            'Make further attempt
                                        Else
                                            ' The transcoding profile depends on the input: the
                                            ' local loopback source gets 400 kbit/s video at full
                                            ' scale with mono audio, mms links get 388 kbit/s at
                                            ' half scale with mono audio, and any other link gets
                                            ' 800 kbit/s at full scale with stereo audio. All
                                            ' three publish an HTTP transport stream on
                                            ' serverprivateIP and streamingPort.
                                            If rtsplink = "http://127.0.0.1:8902" Then
                                                ' A rejected output set-up jumps to endOfAttempt,
                                                ' just past the play sequence, leaving success False
                                                ' so the attempt is retried.
                                                If mytelnet.writeCommand("setup channel1 output #transcode{vcodec=" & _options.streamingCodec.ToLower & ",vb=400,scale=1,acodec=mp4a,ab=128,channels=1}:duplicate{dst=std{access=http,mux=ts,dst=" & _options.serverprivateIP & ":" & _options.streamingPort & "}}") = False Then
                                                    'Make further attempt
                                                    GoTo endOfAttempt
                                                End If
                                            ElseIf rtsplink.StartsWith("mms") Then
                                                If mytelnet.writeCommand("setup channel1 output #transcode{vcodec=" & _options.streamingCodec.ToLower & ",vb=388,scale=0.5,acodec=mp4a,ab=128,channels=1}:duplicate{dst=std{access=http,mux=ts,dst=" & _options.serverprivateIP & ":" & _options.streamingPort & "}}") = False Then
                                                    'Make further attempt
                                                    GoTo endOfAttempt
                                                End If
                                            Else
                                                If mytelnet.writeCommand("setup channel1 output #transcode{vcodec=" & _options.streamingCodec.ToLower & ",vb=800,scale=1,acodec=mp4a,ab=128,channels=2}:duplicate{dst=std{access=http,mux=ts,dst=" & _options.serverprivateIP & ":" & _options.streamingPort & "}}") = False Then
                                                    'Make further attempt
                                                    GoTo endOfAttempt
                                                End If
                                            End If

                                            If mytelnet.writeCommand("control channel1 play") = False Then
                                                'Make further attempt
                                            Else
                                                ' Gives the server three seconds to start the
                                                ' broadcast before channel1 show is sent to confirm
                                                ' it.
                                                Thread.Sleep(3000)
                                                ' This Try keeps an exception from the show command
                                                ' inside the retry loop; an exception anywhere else
                                                ' in the method goes to the outer Catch and ends all
                                                ' remaining attempts at once.
                                                Try
                                                    If mytelnet.writeCommand("channel1 show") = False Then
                                                        'Make further attempt
                                                        GoTo endOfAttempt
                                                    End If
                                                Catch ex As Exception
                                                    'Make further attempt
                                                    GoTo endOfAttempt
                                                End Try
                                                ' The session is closed before success is set; the
                                                ' Exit For below then skips the one-second sleep.
                                                closeConnection()
                                                success = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If

' Reached by the GoTo jumps from the output and show steps; from here control goes straight to the
' success check with success still False.
endOfAttempt:
                        ElseIf command = "stop" Then
                            ' Stop needs only the password and this one command; with two attempts
                            ' it gives up after about two seconds of sleeps.
                            If mytelnet.writeCommand("control channel1 stop") = False Then
                                'Make further attempt
                            Else
                                closeConnection()
                                success = True
                            End If
                        End If
                        If success = True Then
                            Exit For
                        End If
                    End If
                End If
                ' Runs after every failed attempt, the last one included, so the final error is
                ' raised about a second after the last failure.
                Thread.Sleep(1000)
            Next retry

            If success = False Then
                ' Raised only when all attempts failed without an exception; an exception yields
                ' its own text through the Catch below instead.
                RaiseEvent ErrorMessage(Me, "Connection error - failed to telnet VLC server [" & _options.serverpublicIP & "] on port " & _options.telnetPort & vbCrLf & vbCrLf & "Please ensure that the VLC telnet interface is loaded and the ports are open (and forwarded if the server is connected to a router with NAT)" & vbCrLf & vbCrLf & "For a step-by-step guide to this process visit http://tinyurl.com/vlcinfo")
                'Unable to connect with telnet server - prompt user to reset ports
            End If

        Catch ex As Exception
            RaiseEvent ErrorMessage(Me, ex.ToString)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Sends exit on the open session and drops the reference; the write result is ignored, and the
    ''' copy published to _parent is not cleared here.
    ''' </summary>
    Private Sub closeConnection()
        If Not mytelnet Is Nothing Then
            mytelnet.writeCommand("exit")

            mytelnet = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds a 200-entry PLS playlist for a live channel from the source index the server returns,
    ''' writes it as mypls.pls in the Playlists folder under programPath, and ends by raising
    ''' ProcessStream with the quoted file path, or an empty string when any step fails.
    ''' </summary>
    Private Sub requestTVPlaylist(ByVal channel As String)
        Dim myPlaylist As String = "" 'This is the link to the play list that is passed back to the calling application
        Dim sr As StreamReader = Nothing
        Dim response As HttpWebResponse = Nothing
        Try
            Dim fileName As String = "mypls.pls"
            Dim playlist As String = ""
            Dim playlistName As String = ""

            Dim myurl As String = _parent.urlLiveHDTV & "&category=" & channel
            Dim request As HttpWebRequest = WebRequest.Create(myurl)
            response = request.GetResponse
            sr = New StreamReader(response.GetResponseStream)
            Dim html As String = sr.ReadToEnd
            sr.Close()
            response.Close()

            ' The server reply must carry a [source=...] tag; without it no playlist is built,
            ' nothing is written and ProcessStream gets an empty string.
            If html.IndexOf("[source=") > -1 Then
                Dim channelIndex As String = html.Substring(html.IndexOf("[source=") + 8)
                channelIndex = channelIndex.Substring(0, channelIndex.IndexOf("]"))
                Dim minIndex As Integer = 0
                ' An optional (n) inside the tag sets the first index: for a reply containing
                ' [source=chan(12)], channelIndex becomes chan(12), then 12), and minIndex is 12.
                ' A missing ) or a non-number throws and goes to the outer Catch.
                If channelIndex.IndexOf("(") > -1 Then
                    channelIndex = channelIndex.Substring(channelIndex.IndexOf("(") + 1)
                    minIndex = Integer.Parse(channelIndex.Substring(0, channelIndex.IndexOf(")")))
                End If

                playlist = "[playlist]" & vbCrLf
                ' The count is fixed at 200, matching the loop below, which runs from minIndex to
                ' minIndex + 199.
                playlist += "NumberOfEntries=200" & vbCrLf

                Dim i As Integer = minIndex
                ' Entry numbers restart at 1 while the index in the link keeps its own value: with
                ' minIndex 12 the first entry is File1 pointing at channel(12) and the last is
                ' File200 at channel(211). Index 0 gets no suffix, so with minIndex 0 the first
                ' link names the bare channel.
                For i = minIndex To minIndex + 199
                    playlist += "File" & i - minIndex + 1 & "=http://203.0.113.10/php/stream.php?file=" & channel
                    If i > 0 Then
                        playlist += "(" & i & ")"
                    End If
                    playlist += "&devId=" & _deviceGuid
                    ' The player setting is read again for every entry, so the parent is asked 200
                    ' times per playlist.
                    Dim player As String = _parent.getPlayerSetting(False)
                    playlist += "&player=" & player

                    playlist += vbCrLf
                    playlist += "Title" & i - minIndex + 1 & "=" & channel & " (live)" & vbCrLf
                    ' Length 0 gives each entry no known duration, which fits a live stream.
                    playlist += "Length" & i - minIndex + 1 & "=0" & vbCrLf
                Next
            End If

            If playlist <> "" Then
                playlistName = "Playlists\"
                If Not Directory.Exists(_parent.programPath & playlistName) Then
                    Directory.CreateDirectory(_parent.programPath & playlistName)
                End If

                If Directory.Exists(_parent.programPath & playlistName) Then
                    Dim fi As FileInfo = Nothing
                    ' A playlist left by an earlier run is read-only, so the attribute is cleared
                    ' first; the StreamWriter would otherwise fail to open it for overwriting.
                    If File.Exists(_parent.programPath & playlistName & fileName) Then
                        fi = New FileInfo(_parent.programPath & playlistName & fileName)
                        fi.Attributes = FileAttributes.Normal
                    End If
                    ' Opening the writer truncates any earlier playlist. Close is called both here
                    ' and in Finally; a second Close on a StreamWriter has no effect.
                    Dim sw As New StreamWriter(_parent.programPath & playlistName & fileName)
                    Try
                        sw.Write(playlist)
                        sw.Close()
                        If fi Is Nothing Then
                            fi = New FileInfo(_parent.programPath & playlistName & fileName)
                        End If
                        ' The file is made read-only after every successful write, which is why
                        ' the next write has to clear the attribute first.
                        fi.Attributes = FileAttributes.ReadOnly
                        ' Set only after the write and the attribute change both succeed, so any
                        ' failure leaves the result empty; the path is wrapped in double quotes
                        ' like the other local-file results.
                        myPlaylist = """" & _parent.programPath & playlistName & fileName & """"
                    Catch ex As Exception
                        RaiseEvent ErrorMessage(Me, ex.ToString)
                    Finally
                        If Not sw Is Nothing Then
                            sw.Close()
                        End If
                    End Try
                Else
                    RaiseEvent InfoMessage(Me, "Unable to write play list to the device. Please ensure you have sufficient memory available.", "Play List Error")
                End If
            End If
        Catch ex As Exception
            Dim dataErrorMsg As String = ""
            If _options.debugmode Then
                dataErrorMsg = vbCrLf & vbCrLf & ex.ToString
            End If
            ' Failures of the request, the tag parse or the folder creation land here; debug mode
            ' appends the exception text to the message.
            RaiseEvent InfoMessage(Me, "Unable to write play list to the device. An error occurred." & dataErrorMsg, "Play List Error")
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
            If Not response Is Nothing Then
                response.Close()
            End If
        End Try

        ' Raised on every path through the method, after the Finally has closed the reader and the
        ' response.
        RaiseEvent ProcessStream(Me, myPlaylist)
    End Sub

    ''' <summary>
    ''' Writes the text it is given to a playlist file under programPath and returns the quoted
    ''' path, or an empty string when the name is refused or the write fails. Failures are reported
    ''' through InfoMessage or ErrorMessage but never through ProcessStream, which the callers
    ''' raise.
    ''' </summary>
    Private Function writeSpotifyPlaylist(ByVal plshtml As String, ByVal plsname As String) As String
        Dim myPlaylist As String = "" 'This is the link to the play list that is passed back to the calling application
        Try
            ' Only a bare file name is accepted: an empty name, . or .., or any name that
            ' Path.GetFileName would shorten because it has directory parts, is refused before any
            ' folder is touched.
            If plsname = "" Or plsname = "." Or plsname = ".." Or Path.GetFileName(plsname) <> plsname Then
                RaiseEvent InfoMessage(Me, "Unable to write play list to the device. An error occurred.", "Play List Error")
                Return myPlaylist
            End If
            ' The folder with the separator of the system it runs on ("\" on the device), as Mono
            ' maps no "\" in the folder and attribute calls below.
            Dim playlistName As String = "Playlists" & Path.DirectorySeparatorChar
            ' Names starting with album_ go to the Albums folder and all others to Playlists;
            ' requestSpotifyStream builds its album cache names with this prefix.
            If plsname.StartsWith("album_") Then
                playlistName = "Albums" & Path.DirectorySeparatorChar
            End If
            ' Everything from the first <!DOCTYPE onwards is dropped, so only the playlist text
            ' that comes before any page markup is written.
            If plshtml.IndexOf("<!DOCTYPE") > -1 Then
                plshtml = plshtml.Substring(0, plshtml.IndexOf("<!DOCTYPE"))
            End If
            If Not Directory.Exists(_parent.programPath & playlistName) Then
                Directory.CreateDirectory(_parent.programPath & playlistName)
            End If

            If Directory.Exists(_parent.programPath & playlistName) Then
                Dim fi As FileInfo = Nothing
                ' The same read-only handling as the live playlist writer: cleared before the
                ' overwrite and set again once the write has succeeded.
                If File.Exists(_parent.programPath & playlistName & plsname) Then
                    fi = New FileInfo(_parent.programPath & playlistName & plsname)
                    fi.Attributes = FileAttributes.Normal
                End If
                Dim sw As New StreamWriter(_parent.programPath & playlistName & plsname)
                Try
                    sw.Write(plshtml)
                    sw.Close()
                    If fi Is Nothing Then
                        fi = New FileInfo(_parent.programPath & playlistName & plsname)
                    End If
                    fi.Attributes = FileAttributes.ReadOnly
                    ' Reached only after the write and the attribute change succeed, so a failure
                    ' in either leaves the returned path empty.
                    myPlaylist = """" & _parent.programPath & playlistName & plsname & """"
                Catch ex As Exception
                    RaiseEvent ErrorMessage(Me, ex.ToString)
                Finally
                    If Not sw Is Nothing Then
                        sw.Close()
                    End If
                End Try
            Else
                RaiseEvent InfoMessage(Me, "Unable to write play list to the device. Please ensure you have sufficient memory available.", "Play List Error")
            End If
        Catch ex As Exception
            Dim dataErrorMsg As String = ""
            If _options.debugmode Then
                dataErrorMsg = vbCrLf & vbCrLf & ex.ToString
            End If
            RaiseEvent InfoMessage(Me, "Unable to write play list to the device. An error occurred." & dataErrorMsg, "Play List Error")
        End Try

        Return myPlaylist
    End Function

    ''' <summary>
    ''' Turns a music-service request into a stream link or a local playlist in up to four server
    ''' exchanges: a profile check with the stored credentials, an optional cached-playlist lookup,
    ''' a stream request, and, when that returns a comm id, a polling loop for the result. Each
    ''' outcome ends with a ProcessStream event, which is empty on refusal or failure.
    ''' </summary>
    Private Sub requestSpotifyStream(ByVal link As String)
        Dim reader As StreamReader = Nothing
        Try
            Dim spotifyUser As String = _options.spotifyUser
            Dim spotifyPwd As String = _options.spotifyPwd
            Dim refresh As String = ""
            ' The refresh flag is cut out of the link so it doesn't reach the track parsing, and
            ' lives on only as the refresh| field at the end of the message.
            If link.IndexOf("&refresh=true") > -1 Then
                refresh = "refresh|"
                link = link.Replace("&refresh=true", "")
            End If
            ' Both credentials must be present; otherwise no request is made and the user is asked
            ' to enter them.
            If spotifyUser <> "" And spotifyPwd <> "" Then
                ' The password passes through the parent's encryptParam before it goes into the
                ' query; the user name is sent as stored.
                Dim myurl As String = _parent.urlSpotify & "&user=" & spotifyUser & "&pwd=" & _parent.encryptParam(spotifyPwd) & "&profile=true"
                Dim request As HttpWebRequest = WebRequest.Create(myurl)
                Dim response As HttpWebResponse = request.GetResponse
                reader = New System.IO.StreamReader(response.GetResponseStream)
                Dim html As String = reader.ReadToEnd
                reader.Close()
                response.Close()

                ' The profile reply is checked for three fixed texts in this order; any other
                ' reply, an empty one included, counts as a valid login.
                If html.IndexOf("Sorry, you need a premium account") > -1 Then
                    RaiseEvent InfoMessage(Me, "mySpot can only play / download tracks via a premium Spotify account." & vbCrLf & vbCrLf & "Please register a premium account at http://www.spotify.com" & vbCrLf & vbCrLf & "If you have already registered a premium account please make sure your user name and password is entered correctly.", "Service Unavailable")
                    RaiseEvent ProcessStream(Me, "")
                ElseIf html.IndexOf("Invalid username and/or password!") > -1 Then
                    RaiseEvent InfoMessage(Me, "Spotify login failed: either the user name was not recognised or the password was incorrect." & vbCrLf & vbCrLf & "Please confirm your credentials via the Spotify Settings menu.", "Authentication Error")
                    RaiseEvent ProcessStream(Me, "")
                ElseIf html.IndexOf("[spotify service request timeout]") > -1 Then
                    RaiseEvent InfoMessage(Me, "The " & _applicationName & " server did not respond to the stream request. Make sure your device has an active Internet connection and that your Spotify Account is not in use elsewhere." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists.", "No Server Response")
                    RaiseEvent ProcessStream(Me, "")
                Else
                    'Parse the url to get the playlist/track and construct the request string
                    Dim track As String = link.Substring(link.IndexOf("_") + 1)
                    Dim spotifyPlaylist As String = ""
                    ' The track starts as the text after the first _ of the link and is then
                    ' overridden: playlist_all and album_all take their id from after the last _,
                    ' and otherwise the base URL's album_tracks=, artist_tracks=, toplist_track=
                    ' or playlists= value decides, with [img] removed. For a base URL ending
                    ' album_tracks=123[img]&max=50 the track becomes album_tracks_123&max=50, then
                    ' album_tracks_123 below.
                    If link.IndexOf("playlist_all") > -1 Then
                        track = "playlist_all"
                        spotifyPlaylist = link.Substring(link.LastIndexOf("_") + 1)
                    ElseIf link.IndexOf("album_all") > -1 Then
                        track = "album_all"
                        spotifyPlaylist = link.Substring(link.LastIndexOf("_") + 1)
                    ElseIf _baseURL.IndexOf("album_tracks=") > -1 Then
                        track = "album_tracks_" & _baseURL.Substring(_baseURL.IndexOf("album_tracks=") + 13).Replace("[img]", "")
                    ElseIf _baseURL.IndexOf("artist_tracks=") > -1 Then
                        track = "artist_tracks_" & _baseURL.Substring(_baseURL.IndexOf("artist_tracks=") + 14).Replace("[img]", "")
                    ElseIf _baseURL.IndexOf("toplist_track=") > -1 Then
                        track = "toplist_track_[list]"
                    ElseIf _baseURL.IndexOf("playlists=") > -1 Then
                        track = "playlist_track_" & _baseURL.Substring(_baseURL.IndexOf("playlists=") + 10).Replace("[img]", "")
                    End If
                    If track.IndexOf("&max=") > -1 Then
                        track = track.Substring(0, track.IndexOf("&max="))
                    End If

                    ' A cache lookup happens only for a whole album, or for a whole playlist whose
                    ' base URL has no refresh_all; a refresh_all request or a single playlist
                    ' track takes its playlist id from after the last _ instead.
                    If _baseURL.IndexOf("playlists=") > -1 Or track = "album_all" Then
                        If (track.StartsWith("playlist_all") And _baseURL.IndexOf("&refresh_all=true") = -1) Or track = "album_all" Then
                            'Check to see if play list is cached on the server
                            Dim fileName As String = spotifyUser & "_" & spotifyPlaylist
                            If track.StartsWith("album_all") Then
                                fileName = "album_" & spotifyPlaylist
                            End If

                            Dim msg As String = spotifyUser & "|" & _parent.encryptParam(spotifyPwd) & "|" & "playlist_track|"

                            myurl = "http://203.0.113.10/content.aspx?playlist=" & fileName & "&ver=" & _version & "&device=" & _parent.encryptDeviceGuid & "&msg=" & msg
                            request = WebRequest.Create(myurl)
                            response = request.GetResponse
                            reader = New IO.StreamReader(response.GetResponseStream)
                            Dim output As String = reader.ReadToEnd
                            reader.Close()
                            response.Close()

                            ' A reply containing [playlist] is saved as the playlist itself and
                            ' ends the request; any other reply falls through to the normal stream
                            ' request below.
                            If output.IndexOf("[playlist]") > -1 Then
                                'File is cached / processing new cache
                                Dim pls As String = writeSpotifyPlaylist(output, fileName & ".pls")
                                RaiseEvent ProcessStream(Me, pls)
                                Exit Sub
                            End If
                        Else
                            spotifyPlaylist = link.Substring(link.LastIndexOf("_") + 1)
                        End If
                    Else
                        ' Outside playlist and album requests the playlist field is the text
                        ' before the first _, minus the [ogg]- prefix: for the link [ogg]-abc_123
                        ' and a base URL with none of the keys above, it is abc and the track is
                        ' 123.
                        spotifyPlaylist = link.Substring(0, link.IndexOf("_")).Replace("[ogg]-", "")
                    End If

                    ' The message is pipe-separated: prefixed user, encrypted password, track,
                    ' playlist id and the refresh field. Apostrophes and ampersands in the track
                    ' become [apos] and [amp] so they don't split the fields or the query; spaces
                    ' become _ in the URL below.
                    Dim myMsg As String = "[ogg]-" & spotifyUser & "|" & _parent.encryptParam(spotifyPwd) & "|" & track.Replace("'", "[apos]").Replace("&", "[amp]") & "|" & spotifyPlaylist & "|" & refresh
                    myurl = "http://203.0.113.10/php/stream.php?device=" & _parent.encryptDeviceGuid & "&msg=" & myMsg.Replace(" ", "_") & "&app=1"
                    request = WebRequest.Create(myurl)
                    ' The user agent carries the application name and version in brackets after a
                    ' fixed player prefix.
                    request.UserAgent = "_CorePlayer/1.0[" & _applicationName & "_" & _version & "]"
                    response = request.GetResponse
                    reader = New IO.StreamReader(response.GetResponseStream)
                    Dim html2 As String = reader.ReadToEnd
                    reader.Close()
                    response.Close()

                    If html2.IndexOf("A Premium Spotify account is required") > -1 Then
                        RaiseEvent InfoMessage(Me, "mySpot can only play / download tracks via a premium Spotify account." & vbCrLf & vbCrLf & "Please register a premium account at http://www.spotify.com" & vbCrLf & vbCrLf & "If you have already registered a premium account please make sure your user name and password is entered correctly.", "Service Unavailable")
                        RaiseEvent ProcessStream(Me, "")
                        Exit Sub
                    End If

                    If html2.IndexOf("[source=") > -1 Then
                        Dim streamsource As String = html2.Substring(html2.IndexOf("[source=") + 8)
                        streamsource = streamsource.Substring(0, streamsource.IndexOf("]"))
                        If streamsource.StartsWith("http://") Then
                            RaiseEvent ProcessStream(Me, "http://203.0.113.10/php/stream.php?device=" & _parent.encryptDeviceGuid & "&msg=" & myMsg.Replace("[ogg]-", "").Replace(" ", "_"))
                            Exit Sub
                        End If

                        myurl = "http://www.vendor.example/Comm/appcomm.aspx?device=" & _parent.encryptDeviceGuid & "&msg=" & myMsg
                        request = WebRequest.Create(myurl)
                        response = request.GetResponse
                        reader = New IO.StreamReader(response.GetResponseStream)
                        html2 = reader.ReadToEnd
                        reader.Close()
                        response.Close()
                    End If

                    ' [success=n] carries the comm id to poll; a non-numeric id throws and ends in
                    ' the Connection Failure message.
                    If html2.IndexOf("[success=") > -1 Then
                        html2 = html2.Substring(html2.IndexOf("[success=") + 9)
                        Dim streamCommId As Integer = Integer.Parse(html2.Substring(0, html2.IndexOf("]")))
                        Dim streamSource As Integer = -1
                        Dim streampwd As String = ""

                        ' The loop polls while the state is below 2 or is 7 or 8, for at most 20
                        ' polls, and stops early on [no comm id]; with 1.7-second sleeps only
                        ' after pending polls, the longest wait is about 34 seconds plus request
                        ' time.
                        Dim counter As Integer = 0
                        Dim html3 As String = ""
                        'Loop every 1.7 seconds until source is provided or error message is returned
                        Do While (streamSource < 2 Or streamSource = 7 Or streamSource = 8) And counter < 20 And html3.IndexOf("[no comm id]") = -1
                            myurl = "http://www.vendor.example/Comm/appcomm.aspx?device=" & _parent.encryptDeviceGuid & "&msg=[checkId~" & streamCommId & "]"
                            request = WebRequest.Create(myurl)
                            response = request.GetResponse
                            reader = New IO.StreamReader(response.GetResponseStream)
                            html3 = reader.ReadToEnd
                            If html3.IndexOf("[processed=") > -1 Then
                                html3 = html3.Substring(html3.IndexOf("[processed=") + 11)
                                ' A reply [processed=2|pwd=abc.pls|...] gives state 2 and, for
                                ' states 2 and 9 only, the value between |pwd= and the next |,
                                ' here abc.pls. A reply without [processed= leaves the state as it
                                ' was.
                                streamSource = Integer.Parse(html3.Substring(0, html3.IndexOf("|")))
                                If streamSource = 2 Or streamSource = 9 Then
                                    If html3.IndexOf("|pwd=") > -1 Then
                                        html3 = html3.Substring(html3.IndexOf("|pwd=") + 5)
                                        streampwd = html3.Substring(0, html3.IndexOf("|"))
                                    End If
                                End If
                            End If
                            reader.Close()
                            response.Close()
                            If streamSource < 2 Or streamSource = 7 Or streamSource = 8 Then
                                Thread.Sleep(1700) 'Wait 1.7 seconds before checking again
                            End If
                            counter += 1
                        Loop

                        ' After polling, state 3 gets the premium-account message and state 4 the
                        ' unavailable-version message; 2 or 9 with a value is handed on, 2 or 9
                        ' without one gets a service message, and every other state, one still
                        ' pending included, gets the no-response message.
                        If streamSource = 3 Then
                            RaiseEvent InfoMessage(Me, "mySpot can only play / download tracks via a premium Spotify account." & vbCrLf & vbCrLf & "Please register a premium account at http://www.spotify.com" & vbCrLf & vbCrLf & "If you have already registered a premium account please make sure your user name and password is entered correctly.", "Service Unavailable")
                            RaiseEvent ProcessStream(Me, "")
                        ElseIf streamSource = 4 Then
                            RaiseEvent InfoMessage(Me, "The version of the song requested could not be accessed at this time. The Spotify source was unavailable." & vbCrLf & vbCrLf & "Please try an alternative version.", "Stream Unavailable")
                            RaiseEvent ProcessStream(Me, "")
                        ElseIf (streamSource = 2 Or streamSource = 9) And streampwd <> "" Then
                            'Else the stream is processing - connect and retrieve the link (this means the caller will need to poll the service)
                            If streampwd.IndexOf(".pls") > -1 Then
                                Dim channel As String = "Playlists/"
                                If track = "album_all" Then
                                    channel = "Albums/"
                                End If
                                request = WebRequest.Create("http://203.0.113.10/Spotify/" & channel & streampwd)
                                response = request.GetResponse
                                reader = New IO.StreamReader(response.GetResponseStream)
                                Dim pls As String = reader.ReadToEnd
                                reader.Close()
                                response.Close()

                                streampwd = writeSpotifyPlaylist(pls, streampwd)
                                If streampwd = "" Then
                                    'Playlist was not created
                                    RaiseEvent ProcessStream(Me, "")
                                    Exit Sub
                                End If
                            Else
                                ' Any other value is not used as a link; the result is the stream
                                ' request itself, as in the ready-source case.
                                streampwd = "http://203.0.113.10/php/stream.php?device=" & _parent.encryptDeviceGuid & "&msg=" & myMsg.Replace("[ogg]-", "").Replace(" ", "_")
                            End If
                            RaiseEvent ProcessStream(Me, streampwd)
                        ElseIf streamSource = 2 Or streamSource = 9 Then
                            ' The wording depends on whether the base URL starts with the parent's
                            ' music-service URL.
                            If _baseURL.StartsWith(_parent.urlSpotify) Then
                                RaiseEvent InfoMessage(Me, "Unable to initialise media stream, " & _applicationName & " failed to communicate with the Spotify service." & vbCrLf & vbCrLf & "Please try again later.", "Service Unavailable")
                            Else
                                RaiseEvent InfoMessage(Me, "Unable to initialise media stream, the " & _applicationName & " server is currently full." & vbCrLf & vbCrLf & "Please try again later.", "Service Unavailable")
                            End If
                            RaiseEvent ProcessStream(Me, "")
                        Else
                            RaiseEvent InfoMessage(Me, "The " & _applicationName & " server did not respond to the stream request. Make sure your device has an active Internet connection and that your Spotify Account is not in use elsewhere." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists.", "No Server Response")
                            RaiseEvent ProcessStream(Me, "")
                        End If
                    Else
                        'Spotify stream failed to initialise
                        Dim errMsg As String = "Spotify stream failed to initialise, the request could not be authorised"
                        ' A reply without [success=], whether from the stream request or the comm
                        ' service, is reported as an authorisation failure.
                        RaiseEvent InfoMessage(Me, errMsg, "Authorisation Failed")
                        RaiseEvent ProcessStream(Me, "")
                    End If
                End If
            Else
                RaiseEvent InfoMessage(Me, "An existing Spotify user name and password needs to be entered via the Spotify Settings screen before a track can be played." & vbCrLf & vbCrLf & "Please note: a premium account is required to use this service.", "Spotify Credentials Required")
                RaiseEvent ProcessStream(Me, "")
            End If
        Catch ex As Exception
            ' Any network error or parse failure in the whole exchange ends here, including
            ' Integer.Parse on a malformed id or state; debug mode appends the exception text.
            Dim dataErrorMsg As String = "Failed to connect to the Spotify server. Make sure your device has an active Internet connection." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists."
            If _options.debugmode Then
                dataErrorMsg += vbCrLf & vbCrLf & ex.ToString
            End If
            RaiseEvent InfoMessage(Me, dataErrorMsg, "Connection Failure")
            RaiseEvent ProcessStream(Me, "")
        Finally
            ' Only the last reader is closed here; each exchange above closes its own reader and
            ' response when it succeeds.
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to prepare a relayed stream for the episode and polls for it: a health
    ''' check, a request through the comm service that returns a comm id, then up to eight status
    ''' polls. Success yields an HTTP link built from the returned password and port; every other
    ''' outcome raises a message and an empty ProcessStream.
    ''' </summary>
    Private Sub requestStreamViaSQL(ByVal episode As String)
        Dim reader As StreamReader = Nothing
        Try
            'Check connection with server
            Dim myurl As String = "http://203.0.113.10/content.aspx?streamsize=none"
            Dim request As HttpWebRequest = WebRequest.Create(myurl)
            Dim response As HttpWebResponse = request.GetResponse
            reader = New StreamReader(response.GetResponseStream)
            Dim html As String = reader.ReadToEnd
            reader.Close()
            response.Close()

            ' The health reply must contain the fixed marker text; any other reply, even a
            ' successful one, is reported as a connection failure without sending the request.
            If html.IndexOf("myPlayer content") > -1 Then
                'Connection with SQL server is good - submit request for stream
                If _options.defaultStreamServer = "3g" Then
                    ' The 3g server setting travels as a [3g] suffix on the episode, and & is
                    ' escaped as [amp] so it stays inside the msg parameter.
                    episode += "[3g]"
                End If
                episode = episode.Replace("&", "[amp]")
                myurl = "http://www.vendor.example/Comm/appcomm.aspx?device=" & _parent.encryptDeviceGuid & "&msg=" & episode

                request = WebRequest.Create(myurl)
                response = request.GetResponse
                reader = New StreamReader(response.GetResponseStream)
                html = reader.ReadToEnd
                reader.Close()
                response.Close()

                If html.IndexOf("[success=") > -1 Then
                    html = html.Substring(html.IndexOf("[success=") + 9)
                    Dim streamCommId As Integer = Integer.Parse(html.Substring(0, html.IndexOf("]")))
                    Dim streamSource As Integer = -1
                    Dim streampwd As String = ""
                    Dim streamport As Integer = -1

                    ' Unlike the music-service loop, only states below 1 and state 7 count as
                    ' pending here, with at most 8 polls 3.5 seconds apart, so the longest wait is
                    ' about 28 seconds plus request time.
                    Dim counter As Integer = 0
                    Dim html2 As String = ""
                    'Loop every 3.5 seconds until message is returned
                    Do While (streamSource < 1 Or streamSource = 7) And counter < 8 And html2.IndexOf("[no comm id]") = -1
                        'Get comm results
                        myurl = "http://www.vendor.example/Comm/appcomm.aspx?device=" & _parent.encryptDeviceGuid & "&msg=[checkId~" & streamCommId & "]"
                        request = WebRequest.Create(myurl)
                        response = request.GetResponse
                        reader = New StreamReader(response.GetResponseStream)
                        html2 = reader.ReadToEnd
                        If html2.IndexOf("[processed=") > -1 Then
                            html2 = html2.Substring(html2.IndexOf("[processed=") + 11)
                            ' For a reply [processed=1|pwd=k|port=6803] the state is 1, the
                            ' password k and the port 6803; only states 1 and 8 read these values,
                            ' and a missing port stays -1, so the success branch is skipped.
                            streamSource = Integer.Parse(html2.Substring(0, html2.IndexOf("|")))
                            If streamSource = 1 Or streamSource = 8 Then
                                If html2.IndexOf("|pwd=") > -1 Then
                                    html2 = html2.Substring(html2.IndexOf("|pwd=") + 5)
                                    streampwd = html2.Substring(0, html2.IndexOf("|"))
                                End If
                                If html2.IndexOf("|port=") > -1 Then
                                    html2 = html2.Substring(html2.IndexOf("|port=") + 6)
                                    streamport = Integer.Parse(html2.Substring(0, html2.IndexOf("]")))
                                End If
                            End If
                        End If
                        reader.Close()
                        response.Close()
                        If streamSource < 1 Or streamSource = 7 Then
                            Thread.Sleep(3500)
                        End If
                        counter += 1
                    Loop

                    If (streamSource = 1 Or streamSource = 8) And streamport > -1 Then
                        ' A further 2.5 seconds passes before the link is handed on, plus 2 more
                        ' for the two broadcaster base URLs tested here.
                        Thread.Sleep(2500)
                        If _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer") > -1 Or _baseURL.IndexOf("channel=iplayer") > -1 Then
                            Thread.Sleep(2000)
                        End If
                        ' The link embeds a fixed user and the returned password as URL
                        ' credentials; state 1 selects the first host and state 8 the second, both
                        ' on the returned port.
                        Dim myStream As String = "http://vlc_user:" & streampwd & "@203.0.113.11:" & streamport & "/"
                        If streamSource = 8 Then
                            myStream = "http://vlc_user:" & streampwd & "@203.0.113.137:" & streamport & "/"
                        End If
                        RaiseEvent ProcessStream(Me, myStream)
                    ElseIf streamSource = 2 Or streamSource = 9 Then
                        RaiseEvent InfoMessage(Me, "Unable to initialise media stream, the myPlayer server is currently full." & vbCrLf & vbCrLf & "Please try again later.", "Service Unavailable")
                        RaiseEvent ProcessStream(Me, "")
                    Else
                        RaiseEvent InfoMessage(Me, "The myPlayer server did not respond to the stream request. Make sure your device has an active Internet connection." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists.", "No Server Response")
                        RaiseEvent ProcessStream(Me, "")
                    End If
                Else
                    'Media stream failed to initialise on the server
                    Dim errMsg As String = "Media stream failed to initialise on the myPlayer server, the URL could not be authorised."
                    ' The detail appended depends on the base URL: one TV listing source gets
                    ' advice to change the streaming preferences, and any other gets the episode
                    ' text with the [vlc]- prefix removed.
                    If _baseURL.StartsWith("http://www.todaypda.com/") Then
                        errMsg += vbCrLf & vbCrLf & "TV feeds cannot be streamed via the myPlayer server. Please configure individual streaming preferences via the Options menu to resolve this issue."
                    Else
                        errMsg += vbCrLf & vbCrLf & episode.Replace("[vlc]-", "")
                    End If
                    RaiseEvent InfoMessage(Me, errMsg, "Authorisation Failed")
                    RaiseEvent ProcessStream(Me, "")
                End If
            Else
                Dim dataErrorMsg As String = "Failed to connect to the myPlayer server. Make sure your device has an active Internet connection." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists."
                RaiseEvent InfoMessage(Me, dataErrorMsg, "Connection Failure")
                RaiseEvent ProcessStream(Me, "")
            End If
        Catch ex As Exception
            ' Unlike the other handlers, this one never appends the exception text, even in debug
            ' mode.
            Dim dataErrorMsg As String = "Failed to connect to the myPlayer server. Make sure your device has an active Internet connection." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists."

            RaiseEvent InfoMessage(Me, dataErrorMsg, "Connection Failure")
            RaiseEvent ProcessStream(Me, "")
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fetches a page with the live-TV user agent and returns its text. For pages on one TV listing
    ''' site it follows the play/ link and at most one further .asx reference, and returns the
    ''' chosen href instead. A failure raises ErrorMessage and returns whatever html held at that
    ''' point.
    ''' </summary>
    Private Function getHTML(ByVal myurl As String) As String
        Dim html As String = ""

        Dim reader As StreamReader = Nothing
        Dim writer As StreamWriter = Nothing
        Try
            Dim request As HttpWebRequest = WebRequest.Create(myurl)
            request.UserAgent = _parent.useragentLiveTV
            Dim response As HttpWebResponse = request.GetResponse
            reader = New StreamReader(response.GetResponseStream)
            html = reader.ReadToEnd
            reader.Close()
            response.Close()

            If myurl.StartsWith("http://www.todaypda.com/") Then
                If html.IndexOf("play/") > -1 Then
                    Dim href As String = ""
                    Dim hrefs As New ArrayList
                    'Find the play/ url - this redirects to the href reference to the asx resource
                    Dim baseHTML As String = html.Substring(html.IndexOf("play/"))
                    If baseHTML.IndexOf("""") > -1 Then
                        baseHTML = baseHTML.Substring(0, baseHTML.IndexOf(""""))
                        ' The play/ reference is resolved against the page URL's folder, meaning
                        ' everything before its last / plus the reference: a page at .../a/b.html
                        ' with play/x gives .../a/play/x.
                        baseHTML = myurl.Substring(0, myurl.LastIndexOf("/")) & "/" & baseHTML
                        myurl = baseHTML

                        Dim i As Integer = 1
                        For i = 1 To 2
                            'First pass retrieve the ASX html from Todaypda
                            request = WebRequest.Create(myurl)
                            request.UserAgent = _parent.useragentLiveTV
                            response = request.GetResponse
                            reader = New StreamReader(response.GetResponseStream)
                            html = reader.ReadToEnd
                            reader.Close()
                            response.Close()

                            'First pass the href from Todaypda will lead to an asx file. Parse the xml to find the href
                            hrefs = New ArrayList()
                            ' The page is lowercased before scanning, so the returned href is
                            ' lowercase too; each href=" value up to the next quote is collected
                            ' in document order.
                            Dim asx As String = html.ToLower
                            Do While asx.IndexOf("href=""") > -1
                                asx = asx.Substring(asx.IndexOf("href=""") + 6)
                                Dim startHref As String = asx.Substring(0, asx.IndexOf(""""))
                                hrefs.Add(startHref)
                            Loop

                            'Prefer the first href that is not an http:// link
                            href = ""
                            Dim n As Integer = 0
                            For n = 0 To hrefs.Count - 1
                                If hrefs(n).ToString.StartsWith("http://") = False Then
                                    href = hrefs(n)
                                    Exit For
                                End If
                            Next

                            If href = "" And hrefs.Count > 0 Then
                                href = hrefs(0).ToString
                            End If

                            ' Only a reference naming an .asx file is fetched again, and the loop
                            ' allows one such follow-up; any other value is final.
                            If href.IndexOf(".asx") = -1 Then
                                Exit For
                            End If

                            myurl = href
                        Next

                        ' From here the method returns the reference, not the page text.
                        html = href
                    End If
                End If
            End If

            If _options.debugmode Then
                ' Debug mode saves the final URL and result to a log file named from the
                ' milliseconds elapsed today, padded to nine characters, so 3723004 ms gives
                ' html003723004.log.
                writer = New StreamWriter(_parent.programPath & "html" & System.DateTime.Now.TimeOfDay.TotalMilliseconds.ToString.PadLeft(9, "0"c) & ".log", False)
                writer.Write(myurl & vbCrLf & vbCrLf & html)
                writer.Close()
            End If

        Catch ex As Exception
            Dim status As String = _applicationName & " was unable to access the media stream requested." & vbCrLf & vbCrLf
            ' The UK hint is added only for the broadcaster base URLs; debug mode adds the URL and
            ' the exception text.
            If _baseURL.IndexOf("www.bbc.co.uk") > -1 Or _baseURL.IndexOf("content.aspx?channel=iplayer") > -1 Then
                status += "Please ensure you are connected via an internet provider based in the UK." & vbCrLf & vbCrLf
            End If
            If _options.debugmode Then
                status += myurl & vbCrLf & vbCrLf + ex.ToString
            End If
            RaiseEvent ErrorMessage(Me, status)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
            If Not writer Is Nothing Then
                writer.Close()
            End If
        End Try

        Return html
    End Function

    ''' <summary>
    ''' Fetches a session description and returns the value of its first a=control: line, cut at the
    ''' first CR or LF: a=control:track1 followed by CR LF gives track1. With no such line, or on
    ''' any error, it returns an empty string.
    ''' </summary>
    Private Function parseSDP(ByVal myurl As String) As String
        Dim sdp As String = ""

        Dim reader As StreamReader = Nothing
        Try
            Dim request As HttpWebRequest = WebRequest.Create(myurl)
            Dim response As HttpWebResponse = request.GetResponse
            reader = New StreamReader(response.GetResponseStream)
            Dim html As String = reader.ReadToEnd
            reader.Close()
            response.Close()

            If html.IndexOf("a=control:") > -1 Then
                sdp = html.Substring(html.IndexOf("a=control:") + 10)
                If sdp.IndexOf(vbCr) > -1 Then
                    sdp = sdp.Substring(0, sdp.IndexOf(vbCr))
                End If
                If sdp.IndexOf(vbLf) > -1 Then
                    sdp = sdp.Substring(0, sdp.IndexOf(vbLf))
                End If
            End If
        Catch ex As Exception
            RaiseEvent ErrorMessage(Me, ex.ToString)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try

        Return sdp
    End Function

    ''' <summary>
    ''' Chooses a route for the request and ends it with ProcessStream. It first reports the request
    ''' to the authentication service, then dispatches on the request prefix and the settings:
    ''' music-service requests, live buffering, the credit-checked server path, a refusal for
    ''' server-only content, or direct links that may be relayed through the telnet server. An
    ''' exception outside the inner handlers raises only ErrorMessage.
    ''' </summary>
    Private Sub getEpisode(ByVal episode As String)
        Dim reader As StreamReader = Nothing
        Try
            Dim myStreamDownload As String = _parent.getStreamSetting(False)
            Dim mypath As String = _parent.getPlayerSetting(False)

            Dim authenticate As Boolean = False
            ' And binds tighter than Or, so the report is sent when the device id is non-empty and
            ' has no [, or is exactly [myPlayer.exe], or when device info or email is set.
            If _deviceGuid.IndexOf("[") = -1 And _deviceGuid <> "" Or _deviceGuid = "[myPlayer.exe]" Or _deviceInfo <> "" Or _deviceEmail <> "" Then
                ' The episode number comes from the _episode field, not the parameter; it keeps
                ' the text after the first / and then, when present, everything from crid=
                ' onwards.
                Dim epNo As String = _episode
                If epNo.IndexOf("/") > -1 Then
                    epNo = epNo.Substring(epNo.IndexOf("/") + 1)
                End If
                If epNo.IndexOf("crid=") > -1 Then
                    'Else this is BBC or ITV episode
                    epNo = epNo.Substring(epNo.IndexOf("crid="))
                End If

                ' Under the myplayer setting the number is sent with a [vlc]- prefix, unless the
                ' request already starts with [vlc]- or [ogg]-.
                If myStreamDownload = "myplayer" And Not episode.StartsWith("[vlc]-") And Not episode.StartsWith("[ogg]-") Then
                    'This episode can be accessed via the myPlayer server - indicate this via the authentication request (so credit is properly surrendered)
                    epNo = "[vlc]-" & epNo
                End If

                ' Despite the names, these values are only escaped below: & becomes [amp] and '
                ' becomes a backquote, as in the episode number.
                Dim encryptedMypath As String = mypath
                Dim encryptedMyStreamDownload As String = myStreamDownload

                epNo = epNo.Replace("&", "[amp]").Replace("'", "`")
                encryptedMypath = encryptedMypath.Replace("&", "[amp]").Replace("'", "`")
                encryptedMyStreamDownload = encryptedMyStreamDownload.Replace("&", "[amp]").Replace("'", "`")
                Dim myurl As String = "http://www.vendor.example/Auth/appauth.aspx?devId=" & _deviceGuid & "&devInfo=" & _deviceInfo & "&devEmail=" & _deviceEmail & "&app=" & _applicationName & "&ver=" & _version & "&key=" & _key & "&reg=" & _options.registrationKey
                ' A [vlc]- request for an .mp4 file sets authenticate, which drops the episode,
                ' path and source from the report and later selects the server branch even without
                ' the myplayer setting.
                If episode.StartsWith("[vlc]-") And episode.EndsWith(".mp4") Then
                    authenticate = True
                End If
                If authenticate = False Then
                    myurl += "&ep=" & epNo & "&path=" & encryptedMypath & "&src=" & encryptedMyStreamDownload
                End If
                Try
                    Dim request As HttpWebRequest = WebRequest.Create(myurl)
                    Dim response As HttpWebResponse = request.GetResponse
                    reader = New StreamReader(response.GetResponseStream)
                    Dim html2 As String = reader.ReadToEnd
                    reader.Close()
                    response.Close()

                    ' Either version marker ends the request with the [update_mandatory] result;
                    ' any other reply is ignored, and an exception here is swallowed so the
                    ' request goes on without the report.
                    If html2.IndexOf("[version_out_of_date]") > -1 Or html2.IndexOf("[unverified_version]") > -1 Then
                        'Application is not up to date - cancel request
                        RaiseEvent ProcessStream(Me, "[update_mandatory]")
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try
            End If

            ' For live TV and radio base URLs the episode/ part is removed before dispatch.
            If _baseURL.IndexOf(_parent.urlLiveTV) > -1 Or _baseURL.IndexOf(_parent.urlLiveRadio) > -1 Then
                'Channel link is always process on the device
                episode = episode.Replace("episode/", "")
            End If

            If episode.StartsWith("[ogg]-") Then
                requestSpotifyStream(episode)
            ElseIf episode.StartsWith("[live]-") Then
                ' A channel name containing _off is reported as not broadcasting without asking
                ' the parent for anything.
                If episode.IndexOf("_off") > -1 Then
                    RaiseEvent InfoMessage(Me, episode.Replace("[live]-", "").Replace("_off", "") & " is not currently available. The channel may not be broadcasting at this time.", "Stream Unavailable")
                    RaiseEvent ProcessStream(Me, "")
                Else
                    Dim filename As String = episode.Replace("[live]-", "")
                    ' The parent starts the download, and the loop below then asks once a second
                    ' for a buffered stream, up to 16 times; the first non-empty answer is the
                    ' result.
                    Dim success As Boolean = _parent.downloadHighStream(filename)

                    If success Then
                        ' The buffer file name drops everything from the last _: the request
                        ' [live]-News_hd passes News_hd to the parent and then looks for news.mps
                        ' in downloadPath. A name with no _ throws into the outer handler.
                        filename = filename.Substring(0, filename.LastIndexOf("_"))

                        Dim status As String = ""
                        Dim counter As Integer = 1

                        Do While counter <= 16
                            Thread.Sleep(1000)
                            status = _parent.getBufferStream()
                            If status <> "" Then
                                Exit Do
                            End If
                            counter += 1
                        Loop

                        If status <> "" Then
                            RaiseEvent ProcessStream(Me, status)
                        Else
                            ' When buffering didn't answer in time, an existing .mps file from an
                            ' earlier download is handed on as a quoted path instead.
                            If File.Exists(_options.downloadPath & "\" & filename.ToLower & ".mps") = True Then
                                RaiseEvent ProcessStream(Me, """" & _options.downloadPath & "\" & filename.ToLower & ".mps""")
                            Else
                                RaiseEvent InfoMessage(Me, "The stream requested was unavailable. Please make sure you are connecting via a strong 3G/HSDPA signal or a wifi connection." & vbCrLf & vbCrLf & "This channel may be offline or the demand may be too high at this time." & vbCrLf & vbCrLf & "Live Digital TV is currently only available within the United Kingdom due to strict broadcasting rights.", "Stream Unavailable")
                                success = False
                            End If
                        End If
                    End If

                    If success = False Then
                        RaiseEvent ProcessStream(Me, "")
                    End If
                End If
            ElseIf myStreamDownload = "myplayer" Or authenticate Then
                ' Server route, taken under the myplayer setting or for authenticated .mp4
                ' requests; youtube links, broadcaster content with a player path lacking
                ' coreplayer, radio and urlSBS content are refused before any size or credit
                ' check.
                If episode.StartsWith("youtube://") Then
                    RaiseEvent InfoMessage(Me, "YouTube highlights cannot be streamed via the myPlayer server." & vbCrLf & vbCrLf & "Please configure your streaming preferences individually via the Options menu to resolve this issue.", "Stream Unavailable")
                    RaiseEvent ProcessStream(Me, "")
                ElseIf mypath.ToLower.IndexOf("coreplayer") = -1 And _baseURL.IndexOf("http://www.bbc.co.uk/") > -1 Then
                    RaiseEvent InfoMessage(Me, "BBC iPlayer content streamed via the myPlayer server can only be viewed with the CorePlayer application." & vbCrLf & vbCrLf & "You may still be able to download the high quality BBC iPlayer content (for offline viewing) by clicking on the info button alongside each episode.", "Stream Unavailable")
                    RaiseEvent ProcessStream(Me, "")
                ElseIf _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/radio/") > -1 Or _baseURL.IndexOf(_parent.urlLiveRadio) > -1 Then
                    RaiseEvent InfoMessage(Me, "Radio cannot be streamed via the myPlayer server." & vbCrLf & vbCrLf & "Please configure your streaming preferences individually via the Options menu to resolve this issue.", "Stream Unavailable")
                    RaiseEvent ProcessStream(Me, "")
                ElseIf _baseURL.IndexOf(_parent.urlSBS) > -1 Then
                    RaiseEvent InfoMessage(Me, "Flash content cannot be streamed via the myPlayer server." & vbCrLf & vbCrLf & "Please configure your streaming preferences individually via the Options menu to resolve this issue.", "Stream Unavailable")
                    RaiseEvent ProcessStream(Me, "")
                Else
                    ' The size reply may carry |insufficient_credit and a |rtsp alternative after
                    ' the number; both are stripped so only the number reaches Long.Parse, and
                    ' anything else left there throws into the outer handler.
                    Dim streamSize As String = _parent.getStreamSize(episode)
                    If streamSize = "unavailable" Then
                        RaiseEvent ErrorMessage(Me, "Unable to access the media stream requested. The " & _applicationName & " server could not open the stream.")
                        RaiseEvent ProcessStream(Me, "")
                    Else
                        'Determine if live TV services are available
                        Dim insufficientCredit As Boolean = False
                        If streamSize.IndexOf("|insufficient_credit") > -1 Then
                            'Content can use the server, but has insufficient credit resources remaining
                            insufficientCredit = True
                            streamSize = streamSize.Replace("|insufficient_credit", "")
                        End If

                        Dim rtsplink As String = ""
                        ' With the reply 120000|rtspX the alternative link is rtspX and the size
                        ' 120000; the link starts one character past the |, so it keeps the rtsp
                        ' text itself.
                        If streamSize.IndexOf("|rtsp") > -1 Then
                            'Connection is via WIFI or mobile streaming is unavailable
                            'An alternate direct rtsp link is available
                            rtsplink = streamSize.Substring(streamSize.IndexOf("|rtsp") + 1)
                            streamSize = streamSize.Substring(0, streamSize.IndexOf("|rtsp"))

                            ' An alternative link is accepted only with the wifi server setting;
                            ' hd is reported as High quality and any other setting as Low.
                            If _options.defaultStreamServer <> "wifi" Then
                                'The server is only capable of accessing high quality streams
                                Dim quality As String = "Low"
                                If _options.defaultStreamServer = "hd" Then
                                    quality = "High"
                                End If
                                RaiseEvent InfoMessage(Me, quality & " quality streaming through the myPlayer server is only accessible with the CorePlayer application." & vbCrLf & vbCrLf & "Please set the server stream quality to standard via the Options menu or select CorePlayer via the Player Configuration panel for this media type.", "Stream Unavailable")
                                RaiseEvent ProcessStream(Me, "")
                                Exit Sub
                            End If
                        Else
                            ' Without an alternative, a player path lacking coreplayer is refused
                            ' here, unless credit is already short, in which case the credit
                            ' message below is shown instead.
                            If mypath.ToLower.IndexOf("coreplayer") = -1 And Not insufficientCredit Then
                                'Content cannot be access directly via rtsp - CorePlayer is required. inform the user and cease operation
                                RaiseEvent InfoMessage(Me, "There is no alternative media stream available for this episode. Primary content streamed via the myPlayer server can only be viewed with the CorePlayer application." & vbCrLf & vbCrLf & "We recommend installing CorePlayer v1.3.6 or later for the best results." & vbCrLf & vbCrLf & "http://www.coreplayer.com/", "Stream Unavailable")
                                RaiseEvent ProcessStream(Me, "")
                                Exit Sub
                            End If
                        End If

                        Dim episodeSize As Long = Long.Parse(streamSize)
                        Dim credit As String = _parent.getCredit("", True)

                        Dim creditAvailable As Long = 0
                        Dim creditUsed As Long = 0
                        ' Credit comes as available|used and the usable amount is their
                        ' difference: 600000|150000 gives 450000. An unavailable or malformed
                        ' reply leaves 0, which always fails the check below.
                        If credit.IndexOf("|") > -1 And credit.IndexOf("unavailable") = -1 Then
                            creditAvailable = Long.Parse(credit.Substring(0, credit.IndexOf("|")))
                            creditUsed = Long.Parse(credit.Substring(credit.IndexOf("|") + 1))
                        End If
                        creditAvailable -= creditUsed

                        ' Streaming needs usable credit that covers the episode size and exceeds
                        ' 50000, with no insufficient_credit flag: size 120000 against credit
                        ' 450000 passes, and even a size of 0 still needs more than 50000.
                        If creditAvailable >= episodeSize And creditAvailable > 50000 And Not insufficientCredit Then
                            'The user has sufficient credit to stream via the myPlayer server
                            If rtsplink <> "" Then
                                'CorePlayer stream is available
                                RaiseEvent ProcessStream(Me, """" & rtsplink & """")
                            ElseIf authenticate Then
                                'The episode is streamed directly from the myPlayer media server
                                Dim adjustedEpisode As String = episode.Replace("\", "|")
                                ' Backslashes become | so the path fits in one query value, a
                                ' non-wifi setting is inserted before .mp4, and the extension is
                                ' then removed: [vlc]-a\b.mp4 with hd gives [vlc]-a|b[hd].
                                If _options.defaultStreamServer <> "wifi" Then
                                    adjustedEpisode = adjustedEpisode.Replace(".mp4", "[" & _options.defaultStreamServer & "].mp4")
                                End If

                                adjustedEpisode = adjustedEpisode.Replace(".mp4", "")

                                Dim logAccess As String = ""
                                If _options.debugmode Then
                                    logAccess = "&log=1"
                                End If

                                RaiseEvent ProcessStream(Me, """" & "http://203.0.113.10/php/stream.php?file=" & adjustedEpisode & logAccess & "&devId=" & _deviceGuid & "&player=" & mypath.Replace("\", "|") & """")
                            Else
                                If _deviceGuid <> "" Then
                                    ' Port-failure warnings appear only while note_commError is
                                    ' False: four to six failures give the general message and
                                    ' seven or more the blocked-ports message. Either way the
                                    ' request still goes on to the server.
                                    If _parent.getPortFailures() > 3 And _parent.getPortFailures() < 7 And _options.note_commError = False Then
                                        Dim status As String = "Your device is unable to communicate with the " & _applicationName & " server at this time. The server may be full or the stream may be temporarily unavailable." & vbCrLf & vbCrLf
                                        If (_baseURL.StartsWith("http://www.bbc.co.uk/mobile/iplayer") Or _baseURL.IndexOf("channel=iplayer") > -1) And _baseURL.IndexOf(_parent.urlLiveTV) = -1 And _baseURL.IndexOf(_parent.urlLiveRadio) = -1 Then
                                            status += "As an alternative, download the high quality version of this iPlayer episode via the 'Info' panel."
                                        Else
                                            status += "Please try again in a few minutes or revert to direct access - via the 'Player Configuration' button on the Options menu."
                                        End If
                                        RaiseEvent InfoMessage(Me, status, "Communication Error")
                                    ElseIf _parent.getPortFailures() > 6 And _options.note_commError = False Then
                                        RaiseEvent InfoMessage(Me, "Your device seems to be unable to communicate with the " & _applicationName & " media server. The streaming ports required may be blocked (eg. by a firewall). If possible - please open the port range 6801 to 6809." & vbCrLf & vbCrLf & "If you are unable to open the ports required it is advised that you switch back to direct access. For further support contact: support@vendor.example", "Communication Error")
                                    End If

                                    ' The server request always carries the [vlc]- prefix.
                                    If episode.StartsWith("[vlc]-") = False Then
                                        episode = "[vlc]-" & episode
                                    End If
                                    requestStreamViaSQL(episode)
                                Else
                                    RaiseEvent ErrorMessage(Me, "Unable to connect to the " & _applicationName & " server - device authentication failed. Please contact support@vendor.example for further assistance.")
                                    RaiseEvent ProcessStream(Me, "")
                                End If
                            End If
                        Else
                            Dim status As String = ""

                            If credit.IndexOf("unavailable") > -1 Then
                                status = "Your device could not be successfully authenticated on the server." & vbCrLf & vbCrLf & "Please contact support@vendor.example for assistance if this problem persists."

                                ' The device id is quoted as a reference unless it is empty or the
                                ' [unobtainable] marker.
                                If _deviceGuid <> "[unobtainable]" And _deviceGuid <> "" Then
                                    status += " quoting the reference number:" & vbCrLf & vbCrLf & _deviceGuid
                                Else
                                    status += "."
                                End If
                                RaiseEvent InfoMessage(Me, status, "Authentication Failure")
                            Else
                                status = "You do not have sufficient streaming credit available to view this stream via the myPlayer server." & vbCrLf & vbCrLf
                                If episodeSize > 0 Then
                                    status += "Stream size: " & _parent.formatKiloBytes(CStr(episodeSize)) & " KB" & vbCrLf
                                Else
                                    status += vbCrLf
                                End If
                                status += "Credit remaining: " & _parent.formatKiloBytes(CStr(creditAvailable)) & " KB" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf
                                ' Pro and Premium get a reset notice for the first of next month,
                                ' with quotas of 500,000 and 2,000,000 KB; the month wraps, so a
                                ' December request names January of the next year.
                                If _applicationType = "Pro" Or _applicationType = "Premium" Then
                                    Dim quota As String = "500,000"
                                    If _applicationType = "Premium" Then
                                        quota = "2,000,000"
                                    End If
                                    Dim resetMonth As Integer = System.DateTime.Now.Month
                                    Dim resetYear As Integer = System.DateTime.Now.Year
                                    resetMonth += 1
                                    If resetMonth = 13 Then
                                        resetMonth = 1
                                        resetYear += 1
                                    End If
                                    status += "Your credit will reset to " & quota & " KB on the 1st " & _parent.parseMonth(resetMonth) & " " & resetYear & "."
                                Else
                                    status += "Upgrade to myPlayer Pro / Premium for a monthly credit refresh: www.vendor.example/upgrade"
                                End If
                                RaiseEvent InfoMessage(Me, status, "Insufficient Credit")
                            End If

                            RaiseEvent ProcessStream(Me, "")
                        End If
                    End If
                End If
            ElseIf episode.StartsWith("[vlc]-") Then
                Dim reason As String = ""
                ' Each test overwrites reason, so when several channel keys appear the last one
                ' tested wins; with none, the message starts directly with can only be streamed.
                If _baseURL.IndexOf("channel=itv") > -1 Then
                    reason = "ITV Player content "
                End If
                If _baseURL.IndexOf("channel=five") > -1 Then
                    reason = "Five On Demand episodes "
                End If
                If _baseURL.IndexOf("channel=msn") > -1 Then
                    reason = "MSN Video content "
                End If
                If _baseURL.IndexOf("channel=premleague") > -1 Then
                    reason = "Premier League highlights "
                End If
                reason += "can only be streamed via the myPlayer server as additional decoding is required." & vbCrLf & vbCrLf & "Please select 'Stream via myPlayer media server' for this media type on the 'Player Configuration' screen via the Options menu."
                RaiseEvent InfoMessage(Me, reason, "Stream Unavailable")
                RaiseEvent ProcessStream(Me, "")
            Else
                'Alternate streams for this episode
                Dim streamlink As String = ""
                ' Links already in playable form are used as they are; other links are first
                ' resolved by one of the helpers below.
                If episode.StartsWith("rtsp://") Or episode.StartsWith("youtube://") Or episode = "http://127.0.0.1:8902" Or episode.StartsWith("mms") Then
                    streamlink = episode
                Else
                    If episode.StartsWith("http://medialocator.itv.com/") Then
                        streamlink = getHTML(episode)
                        If streamlink.IndexOf("http://") > -1 Then
                            episode = streamlink.Substring(streamlink.IndexOf("http://"))
                            If episode.IndexOf("?") > -1 Then
                                episode = episode.Substring(0, episode.IndexOf("?"))
                            Else
                                episode = episode.Substring(0, episode.IndexOf(".", episode.IndexOf("/", 7) + 1) + 4)
                            End If
                            episode = episode.Replace("http://", "mms://")
                        End If
                    ElseIf episode.StartsWith("http://www.todaypda.com/") Then
                        ' The resolved reference is lowercased again and replaces the episode;
                        ' streamlink stays empty, so only the episode tests below decide whether
                        ' it is played.
                        episode = getHTML(episode).ToLower
                    ElseIf episode.IndexOf(".sdp") > -1 Then
                        episode = parseSDP(episode)
                        streamlink = episode
                    ElseIf episode.StartsWith("http://") And (_baseURL.IndexOf(_parent.urlLiveTV) > -1 Or _baseURL.StartsWith(_parent.urlSBS)) Then
                        streamlink = episode
                    Else
                        Dim streamid As String = _parent.getBBCStreamId(episode)
                        streamlink = streamid
                    End If
                End If

                Dim newlink As String = ""
                ' And binds tighter than Or, so the last http test holds only together with the
                ' live TV, television listing or urlSBS base checks. Anything that passes none of
                ' these tests ends with an empty result.
                If streamlink.IndexOf("rtsp://") > -1 Or episode.StartsWith("youtube://") Or episode = "http://127.0.0.1:8902" Or episode.StartsWith("mms") Or _baseURL.IndexOf(_parent.urlLiveRadio) > -1 Or episode.StartsWith("http://") And (_baseURL.IndexOf(_parent.urlLiveTV) > -1 Or _baseURL.StartsWith("http://www.todaypda.com/en/stream/television") Or _baseURL.StartsWith(_parent.urlSBS)) Then
                    'This is a direct media link - do not process with VLC
                    Try
                        If episode.StartsWith("rtsp://") Or episode.StartsWith("youtube://") Or episode = "http://127.0.0.1:8902" Or episode.StartsWith("mms") Or _baseURL.IndexOf(_parent.urlLiveRadio) > -1 Or episode.StartsWith("http://") And (_baseURL.IndexOf(_parent.urlLiveTV) > -1 Or _baseURL.StartsWith("http://www.todaypda.com/en/stream/television") Or _baseURL.StartsWith(_parent.urlSBS)) Then
                            newlink = episode
                        Else
                            streamlink = streamlink.Substring(streamlink.IndexOf("rtsp://"))
                            If streamlink.IndexOf(".3gp") > -1 Then
                                newlink = streamlink.Substring(0, streamlink.IndexOf(".3gp") + 4)
                                If _options.defaultStream = "3g" Then
                                    ' Under the 3g stream setting the wifi path segment is swapped
                                    ' for the 3g one.
                                    newlink = newlink.Replace("iPlayer/wifi", "iPlayer/3g")
                                End If
                            ElseIf streamlink.IndexOf(".mp4") > -1 Then
                                newlink = streamlink.Substring(0, streamlink.IndexOf(".mp4") + 4)
                            End If
                        End If

                        Dim finalStream As String = newlink
                        ' Relaying happens only under the private setting, never for links
                        ' containing /aac/, and with mandatoryOnly set only for rtsp requests. It
                        ' stops any old broadcast, waits 6 seconds, starts the new one and returns
                        ' the server's public address and port, then waits 2 more seconds, and 15
                        ' more for rtsp sources.
                        If myStreamDownload = "private" And finalStream.IndexOf("/aac/") = -1 And (_options.mandatoryOnly = False Or episode.StartsWith("rtsp://")) Then
                            If telnetVLC(newlink, "stop") Then
                                Thread.Sleep(6000)
                                If telnetVLC(newlink, "play") Then
                                    finalStream = "http://" & _options.serverpublicIP & ":" & _options.streamingPort & "/"
                                    Thread.Sleep(2000)
                                    If episode.StartsWith("rtsp://") Then
                                        'Wait to ensure connection is on
                                        Thread.Sleep(15000)
                                    End If
                                Else
                                    ' A failed stop or play gives an empty result, which follows
                                    ' the error telnetVLC has already raised.
                                    finalStream = ""
                                End If
                            Else
                                finalStream = ""
                            End If
                        End If

                        ' The youtube warning doesn't stop the request; the link is still handed
                        ' on.
                        If finalStream.StartsWith("youtube://") And mypath.ToLower.IndexOf("coreplayer") = -1 Then
                            RaiseEvent ErrorMessage(Me, "YouTube highlights are currently only accessible via CorePlayer." & vbCrLf & vbCrLf & "Other media players may not support the streaming protocol required.")
                        End If

                        RaiseEvent ProcessStream(Me, finalStream)
                    Catch ex As Exception
                        RaiseEvent ErrorMessage(Me, ex.ToString)
                        RaiseEvent ProcessStream(Me, "")
                    End Try
                Else
                    RaiseEvent ProcessStream(Me, "")
                End If
            End If
        Catch ex As Exception
            RaiseEvent ErrorMessage(Me, ex.ToString)
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Entry point after initThread: the --STOP-- request only stops the relay and raises no
    ''' ProcessStream, and every other request goes through getEpisode. The call is synchronous and
    ''' can block for tens of seconds through sleeps and polling.
    ''' </summary>
    Friend Sub execThread()
        If _episode = "--STOP--" Then
            telnetVLC("", "stop")
        Else
            getEpisode(_episode)
        End If
    End Sub

End Class
