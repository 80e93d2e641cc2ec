Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports KS.Forms.Controls
Imports OpenNETCF.Windows.Forms

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Multiplies by scaleX and then widens in steps: landscape by 1.333 and widescreen by 1.25,
    ''' each step rounded up. Assigning back to the Integer parameter converts each intermediate
    ''' result to a whole number. Example: 100 with scaleX 2 gives 200, landscape gives ceil(266.6)
    ''' = 267, and widescreen then gives ceil(333.75) = 334.
    ''' </summary>
    Private Function getScaledWidth(ByVal width As Integer) As Integer

        width = width * scaleX
        If landscape Then width = Math.Ceiling(width * 1.333)
        If widescreen Then width = Math.Ceiling(width * 1.25)

        Return width

    End Function

    ''' <summary>
    ''' Linear search that returns the first channel whose name matches, or Nothing if none does.
    ''' Only "tv" selects the live TV list; any other type searches the radio station list.
    ''' </summary>
    Private Function getChannelByName(name As String, type As String) As addChannel

        Dim retChannel As addChannel = Nothing

        If type = "tv" Then
            For z As Integer = 0 To _additionalLiveTVChannels.Count - 1
                If CType(_additionalLiveTVChannels(z), addChannel).name = name Then
                    retChannel = CType(_additionalLiveTVChannels(z), addChannel)
                    Exit For
                End If
            Next
        Else
            For z As Integer = 0 To _additionalLiveRadioStations.Count - 1
                If CType(_additionalLiveRadioStations(z), addChannel).name = name Then
                    retChannel = CType(_additionalLiveRadioStations(z), addChannel)
                    Exit For
                End If
            Next
        End If

        Return retChannel

    End Function

    ''' <summary>
    ''' Same lookup as getChannelByName, but matches on the stream field; only the first match is
    ''' returned, so duplicate streams hide later entries.
    ''' </summary>
    Private Function getChannelByStream(stream As String, type As String) As addChannel

        Dim retChannel As addChannel = Nothing

        If type = "tv" Then
            For z As Integer = 0 To _additionalLiveTVChannels.Count - 1
                If CType(_additionalLiveTVChannels(z), addChannel).stream = stream Then
                    retChannel = CType(_additionalLiveTVChannels(z), addChannel)
                    Exit For
                End If
            Next
        Else
            For z As Integer = 0 To _additionalLiveRadioStations.Count - 1
                If CType(_additionalLiveRadioStations(z), addChannel).stream = stream Then
                    retChannel = CType(_additionalLiveRadioStations(z), addChannel)
                    Exit For
                End If
            Next
        End If

        Return retChannel

    End Function

    ''' <summary>
    ''' The files of a folder, their paths with "\" as the library code expects them (Mono lists
    ''' them with "/").
    ''' </summary>
    Private Function getFolderFiles(ByVal folder As String) As String()
        Return Array.ConvertAll(Directory.GetFiles(folder), Function(f As String) f.Replace("/", "\"))
    End Function

    ''' <summary>
    ''' Inserts thousands separators into a digit string by counting from the right, for at most
    ''' three commas. Example: "1234567" becomes "1234,567", then "1,234,567". For "-123456" the
    ''' second pass puts a comma straight after the sign ("-,123,456"), and the Replace below
    ''' removes it.
    ''' </summary>
    Private Function formatBytes(ByVal bytes As String) As String

        If bytes.Length > 3 Then
            bytes = bytes.Substring(0, bytes.Length - 3) & "," & bytes.Substring(bytes.Length - 3)
            If bytes.Length > 7 Then
                bytes = bytes.Substring(0, bytes.Length - 7) & "," & bytes.Substring(bytes.Length - 7)
                If bytes.Length > 11 Then
                    bytes = bytes.Substring(0, bytes.Length - 11) & "," & bytes.Substring(bytes.Length - 11)
                End If
            End If
        End If
        bytes = bytes.Replace("-,", "-")

        Return bytes

    End Function

    ''' <summary>
    ''' Turns a byte count into whole kilobytes by formatting it with commas and then dropping the
    ''' last ",ddd" group, which truncates rather than rounds. Example: "1234567" becomes
    ''' "1,234,567", then "1,234". Anything shorter than five characters after formatting (under
    ''' 1000) becomes "0".
    ''' </summary>
    Friend Function formatKiloBytes(ByVal bytes As String) As String

        Try

            bytes = formatBytes(bytes)
            If bytes.Length < 5 Then
                bytes = "0"
            Else
                bytes = bytes.Substring(0, bytes.Length - 4)
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

        Return bytes


    End Function

    ''' <summary>
    ''' Polls the server for the device's credit and returns a "|"-joined string; the default
    ''' "unavailable|unavailable" survives any failure because exceptions are swallowed.
    ''' </summary>
    Friend Function getCredit(ByVal episode As String, ByVal session As Boolean) As String

        Dim sr As IO.StreamReader = Nothing
        Dim ret As String = "unavailable|unavailable"

        Try

            Dim url As String = "http://www.media-vendor.example/comm/appcomm.aspx?device=" & encryptDeviceGuid() & "&poll=credit"
            If episode <> "" Then url = url & "&episode=" & episode

            Dim wr As Net.HttpWebRequest = Net.HttpWebRequest.Create(url)
            Dim [response] As Net.HttpWebResponse = wr.GetResponse
            sr = New IO.StreamReader([response].GetResponseStream)

            Dim s As String = sr.ReadToEnd
            sr.Close()
            [response].Close()

            ' Example: the reply "[credit=50|session=3][monthlyusage=20]" gives "50|20" when
            ' session is False, and "50|3" when it is True, because the session path keeps
            ' everything up to "]" and strips the "session=" label.
            If s.IndexOf("[credit=") > -1 Then
                ret = s.Substring(s.IndexOf("[credit=") + 8)
                If s.IndexOf("[monthlyusage=") > -1 And session = False Then
                    ret = ret.Substring(0, ret.IndexOf("|"))
                    Dim usage As String = s.Substring(s.IndexOf("monthlyusage=") + 13)
                    usage = usage.Substring(0, usage.IndexOf("]"))
                    ret = ret & "|" & usage
                Else
                    ret = ret.Substring(0, ret.IndexOf("]"))
                    ret = ret.Replace("session=", "")
                End If
            End If

            ' Independent of the credit parse, so "[prev]" can be appended even to the default
            ' "unavailable|unavailable".
            If s.IndexOf("[prevdownload=") > -1 Then
                Dim prevDownload As String = s.Substring(s.IndexOf("[prevdownload=") + 14)
                prevDownload = prevDownload.Substring(0, prevDownload.IndexOf("]"))
                If prevDownload.ToLower = "true" Then
                    ret = ret & "[prev]"
                End If
            End If

        Catch ex As Exception
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Returns the failed-port count reported by the server. A missing tag, a non-numeric value or
    ''' any network error all leave the result at 0.
    ''' </summary>
    Friend Function getPortFailures() As Integer

        Dim portsFailed As Integer = 0
        Dim sr As IO.StreamReader = Nothing

        Try

            Dim url As String = "http://www.media-vendor.example/comm/appcomm.aspx?poll=ports&device=" & encryptDeviceGuid()

            Dim wr As Net.HttpWebRequest = Net.HttpWebRequest.Create(url)
            Dim [response] As Net.HttpWebResponse = wr.GetResponse
            sr = New IO.StreamReader([response].GetResponseStream)

            Dim s As String = sr.ReadToEnd
            If s.IndexOf("[portsfailed=") > -1 Then

                s = s.Substring(s.IndexOf("[portsfailed=") + 13)
                portsFailed = Integer.Parse(s.Substring(0, s.IndexOf("]")))

            End If

            sr.Close()
            [response].Close()

        Catch ex As Exception
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

        Return portsFailed

    End Function

    ''' <summary>
    ''' Asks the stream server for the size of a file. Non-.mp4 names return "0" without a request,
    ''' and a failed request returns "unavailable". "|insufficient_credit" is appended when the
    ''' reply carries that flag, even if no size was found.
    ''' </summary>
    Friend Function getStreamSize(ByVal filename As String) As String

        Dim sr As IO.StreamReader = Nothing
        Dim ret As String = "unavailable"

        Try

            If filename.IndexOf(".mp4") = -1 Then
                ret = 0
            Else

                ' The player setting is used here both to pick the file extension and as a query
                ' value. The filename is then rewritten the way the server names it: .3gp unless
                ' the player setting contains the checked name, no "[vlc]-" prefix, underscores
                ' for spaces except under "itv\", and a bracketed server suffix for any server
                ' other than wifi.
                Dim player As String = getPlayerSetting(False)
                If player.ToLower.IndexOf("coreplayer") = -1 Then filename = filename.Replace(".mp4", ".3gp")

                filename = filename.Replace("[vlc]-", "")
                If filename.ToLower.IndexOf("itv\") = -1 Then filename = filename.Replace(" ", "_")
                If _options.defaultStreamServer <> "wifi" Then filename = filename & "[" & _options.defaultStreamServer & "]"

                Dim url As String = "http://203.0.113.10/content.aspx?streamsize=" & filename & "&device=" & encryptDeviceGuid() & "&player=" & player

                Dim wr As Net.HttpWebRequest = Net.HttpWebRequest.Create(url)
                Dim [response] As Net.HttpWebResponse = wr.GetResponse
                sr = New IO.StreamReader([response].GetResponseStream)

                Dim s As String = sr.ReadToEnd
                sr.Close()
                [response].Close()

                If s.IndexOf("[streamsize=") > -1 Then
                    ret = s.Substring(s.IndexOf("[streamsize=") + 12)
                    ret = ret.Substring(0, ret.IndexOf("]"))
                End If

                If s.IndexOf("[insufficient_credit]") > -1 Then
                    ret = ret & "|insufficient_credit"
                End If

            End If

        Catch ex As Exception
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Reports a completed credit purchase to the server. The reply is read but not examined, and
    ''' every failure is silently ignored, so callers get no confirmation either way.
    ''' </summary>
    Private Sub updateCredit(ByVal credit As Long, ByVal feeGBP As Double, ByVal feePaid As Double, ByVal currency As String, ByVal email As String, ByVal pwd As String, ByVal transId As String)

        Dim sr As IO.StreamReader = Nothing

        Try

            Dim url As String = "http://www.media-vendor.example/comm/appcomm.aspx?device=" & encryptDeviceGuid()
            url = url & "&credit=" & credit
            url = url & "&feeGBP=" & feeGBP
            url = url & "&paid=" & feePaid
            url = url & "&curr=" & currency
            url = url & "&email=" & email
            url = url & "&transId=" & transId
            url = url & "&ptype=myPlayer_v" & _version
            ' Email and password are each encoded with encryptParam and joined by an uppercase
            ' "S", which encryptParam never emits because it only outputs digits and lowercase
            ' letters.
            url = url & "&param=" & encryptParam(email) & "S" & encryptParam(pwd)

            Dim wr As Net.HttpWebRequest = Net.HttpWebRequest.Create(url)
            Dim [response] As Net.HttpWebResponse = wr.GetResponse
            sr = New IO.StreamReader([response].GetResponseStream)

            Dim s As String = sr.ReadToEnd
            sr.Close()
            [response].Close()

        Catch ex As Exception
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes each character's numeric code in decimal, followed by one random lowercase letter
    ''' that acts as a terminator. Example: "ab" could become "97x98q". The output differs on every
    ''' call, and an empty input gives "".
    ''' </summary>
    Friend Function encryptParam(ByVal param As String) As String

        Dim ret As String = ""

        Try

            Dim r As Random = New Random
            For z As Integer = 0 To param.Length - 1
                ret = ret & Convert.ToInt32(param.Chars(z))
                ret = ret & Chr((r.Next() Mod 26) + 97)
            Next

        Catch ex As Exception
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Reverses encryptParam by collecting runs of digits and emitting a character each time a
    ''' non-digit ends a run. Example: "97x98q" gives "a" then "b". A trailing run of digits with no
    ''' letter after it is never emitted.
    ''' </summary>
    Private Function decryptParam(ByVal param As String) As String

        Dim ret As String = ""
        Dim bld As String = ""
        For z As Integer = 0 To param.Length - 1
            If Char.IsDigit(param.Chars(z)) Then
                bld = bld & param.Chars(z)
            Else
                If bld <> "" Then ret = ret & Chr(Integer.Parse(bld))
                bld = ""
            End If
        Next

        Return ret

    End Function

    ''' <summary>
    ''' Builds the device token sent with every server request: the last eight characters of
    ''' _deviceGuid followed by 100000 + _deviceId in hexadecimal. Example: id 5 gives 100005, which
    ''' is "186A5". The placeholder guid is replaced by an eight-character value so it still
    ''' qualifies. Shorter guids, or an exception, return "".
    ''' </summary>
    Friend Function encryptDeviceGuid() As String

        Dim retVal As String = ""

        Try

            Dim target As String = _deviceGuid
            If target = "[myPlayer.exe]" Then target = "00000000"
            If target.Length > 7 Then retVal = target.Substring(target.Length - 8, 8) & (100000 + _deviceId).ToString("X")

        Catch ex As Exception
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Only the "custom" player preference picks a per-content setting. For other preferences, and
    ''' for URLs that match none of the branches, the general _options.streamSetting is returned.
    ''' </summary>
    Friend Function getStreamSetting(ByVal download As Boolean) As String

        Dim streamSetting As String = _options.streamSetting
        If _options.playerPref = "custom" Then
            ' Branch order matters: a URL containing the live HD TV marker but not the live TV
            ' marker is checked first and split by the DTV preference (rtmp for "hd", tv
            ' otherwise). Only then do live TV or the fixed site prefix map to tv, and live radio
            ' map to radio.
            If _baseURL.IndexOf(urlLiveHDTV) > -1 And _baseURL.IndexOf(urlLiveTV) = -1 And _
            _options.defaultStreamDTV <> "hd" Then
                streamSetting = _options.tv_streamSetting
            ElseIf _baseURL.IndexOf(urlLiveHDTV) > -1 And _baseURL.IndexOf(urlLiveTV) = -1 And _
            _options.defaultStreamDTV = "hd" Then
                streamSetting = _options.rtmp_streamSetting
            ElseIf _baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.StartsWith("http://www.todaypda.com/") Then
                streamSetting = _options.tv_streamSetting
            ElseIf _baseURL.IndexOf(urlLiveRadio) > -1 Then
                streamSetting = _options.radio_streamSetting
            End If
        End If

        Return streamSetting

    End Function

    ''' <summary>
    ''' Mirrors getStreamSetting branch for branch, but returns the matching player command line.
    ''' The two must stay in step so that a stream setting is always paired with its player.
    ''' </summary>
    Friend Function getPlayerSetting(ByVal download As Boolean) As String

        Dim cmdLine As String = _options.cmdline

        If _options.playerPref = "custom" Then

            If _baseURL.IndexOf(urlLiveHDTV) > -1 And _baseURL.IndexOf(urlLiveTV) = -1 And _
            _options.defaultStreamDTV <> "hd" Then
                cmdLine = _options.tv_cmdline
            ElseIf _baseURL.IndexOf(urlLiveHDTV) > -1 And _baseURL.IndexOf(urlLiveTV) = -1 And _
            _options.defaultStreamDTV = "hd" Then
                cmdLine = _options.rtmp_cmdline

            ElseIf _baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.StartsWith("http://www.todaypda.com/") Then
                cmdLine = _options.tv_cmdline
            ElseIf _baseURL.IndexOf(urlLiveRadio) > -1 Then
                cmdLine = _options.radio_cmdline
            End If

        End If

        Return cmdLine

    End Function

    ''' <summary>
    ''' Checks a download with the authentication server and returns False only when the server
    ''' reports the version as out of date or unverified. Network errors, and devices with no usable
    ''' identity, leave the result True.
    ''' </summary>
    Private Function authenticateDownload(ByVal episode As String, ByVal episodesize As Long) As Boolean

        Dim retVal As Boolean = True

        Dim sr As IO.StreamReader = Nothing
        Try

            ' A request is sent only if there is some identity: a non-empty guid without "[", the
            ' placeholder guid, device info, or an email.
            If ((_deviceGuid.IndexOf("[") = -1) And (_deviceGuid <> "")) Or (_deviceGuid = "[myPlayer.exe]") Or _
            _deviceInfo <> "" Or _deviceEmail <> "" Then

                Dim src As String = getStreamSetting(False)
                Dim dest As String = getPlayerSetting(False)
                Dim programPath As String = dest
                Dim streamPath As String = src
                ' "&" and "'" are replaced by "[amp]" and a backtick in the episode and both paths
                ' so they don't split or break the query string; the other fields are appended as
                ' they are.
                episode = episode.Replace("&", "[amp]").Replace("'", "`")
                programPath = programPath.Replace("&", "[amp]").Replace("'", "`")
                streamPath = streamPath.Replace("&", "[amp]").Replace("'", "`")

                Dim url As String = "http://www.media-vendor.example/auth/appauth.aspx" & _
                    "?devId=" & _deviceGuid & _
                    "&devInfo=" & _deviceInfo & _
                    "&devEmail=" & _deviceEmail & _
                    "&ep=[dwn]-" & episode & "&path=" & programPath & "&src=" & streamPath & "&app=" & _
                    _applicationName & "&ver=" & _version & "&key=" & _key & "&reg=" & _options.registrationKey & _
                    "&filesize=" & episodesize
                Dim [request] As Net.HttpWebRequest
                Dim [response] As Net.HttpWebResponse
                Try

                    [request] = Net.HttpWebRequest.Create(url)
                    [response] = [request].GetResponse
                    sr = New IO.StreamReader([response].GetResponseStream)

                    Dim strResp As String = sr.ReadToEnd
                    sr.Close()
                    [response].Close()

                    If (strResp.IndexOf("[version_out_of_date]") > -1) Or (strResp.IndexOf("[unverified_version]") > -1) Then

                        ' Besides returning False, this locks the application and shows the about
                        ' screen with the update flagged as mandatory.
                        _updateMandatory = True
                        disableApplication()
                        showAbout()
                        retVal = False

                    End If

                Catch exp As Exception
                    'don't show error
                End Try

            End If

        Catch ex As Exception
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Reports whether a named panel is showing. Once any check throws, _updateError makes every
    ''' later call return False. An unknown panel name also gives False.
    ''' </summary>
    Friend Function panelActive(ByVal panel As String, ByVal name As String)

        If _updateError Then
            Return False
        Else

            Dim ret As Boolean = False

            Try

                Select Case panel
                    Case "_optionsPanel"
                        ' The options panel must also carry the given name, while the info panel
                        ' only has to exist and the loading panel must be visible.
                        If Not _optionsPanel Is Nothing Then
                            If _optionsPanel.Name = name Then ret = True
                        End If
                    Case "_infoPanel"
                        If Not _infoPanel Is Nothing Then
                            ret = True
                        End If
                    Case "_loadingPanel"
                        If Not _loadingPanel Is Nothing Then
                            ret = _loadingPanel.Visible
                        End If
                End Select

            Catch ex As Exception

                _updateError = True
                If _options.debugmode Then showError(ex.ToString)

            End Try

            Return ret

        End If

    End Function

    ''' <summary>
    ''' Hides the plain text fallback that showError uses when its info panel can't be built.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Button1.Visible = False
        TextBox1.Visible = False

    End Sub

    ''' <summary>
    ''' Can be called from any thread: it re-invokes itself on the UI thread through Invoke.
    ''' </summary>
    Private Sub showError(ByVal myerror As String)
        Dim newPanel As Panel
        If InvokeRequired Then
            Invoke(New showErrorDelegate(AddressOf showError), New Object() {myerror})
        Else

            Try

                ' Flags aThread to stop and disposes the old info panel before building the error
                ' panel. What gets added to Controls is _infoPanel, so nothing is shown unless it
                ' is non-null after loadInfoPanel returns.
                If Not aThread Is Nothing Then aThread.terminate = True
                If Not _infoPanel Is Nothing Then _infoPanel.Dispose()
                newPanel = loadInfoPanel(_applicationName & " Exception", _version, "", "", _
                                    myerror, "", "")
                If Not _infoPanel Is Nothing Then
                    Controls.Add(_infoPanel)
                    _infoPanel.BringToFront()
                End If

            Catch ex As Exception

                ' Fallback when the panel can't be shown: the message goes into TextBox1, and
                ' Button1 hides it again. If even that fails, the message box reports the panel
                ' exception, not the original error.
                Try

                    TextBox1.Text = myerror.ToString
                    TextBox1.Visible = True
                    Button1.Visible = True

                Catch ex2 As Exception
                    MsgBox("error: " & ex.ToString)
                End Try

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same panel sequence as showError but with a caller-chosen title, and without the thread
    ''' check, so it must run on the UI thread. Any failure is passed to showError.
    ''' </summary>
    Private Sub showInfo(ByVal msg As String, ByVal title As String)

        Try

            If Not aThread Is Nothing Then aThread.terminate = True
            If Not _infoPanel Is Nothing Then _infoPanel.Dispose()
            Dim newPanel As Panel = loadInfoPanel(title, _version, "", "", _
                                msg, "", "")
            If Not _infoPanel Is Nothing Then
                Controls.Add(_infoPanel)
                _infoPanel.BringToFront()
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites options.ini under programPath with one key=value line per option. programPath is
    ''' joined without a separator, so it must already end with one. regkey is written only when
    ''' set.
    ''' </summary>
    Private Sub saveOptionsToFile()

        Dim sw As IO.StreamWriter = Nothing

        Try

            sw = New IO.StreamWriter(programPath & "options.ini", False)
            If _options.registrationKey <> "" Then sw.Write("regkey=" & _options.registrationKey & vbCrLf)

            sw.Write("playerpref=" & _options.playerPref & vbCrLf)
            sw.Write("player=" & _options.cmdline & vbCrLf)
            sw.Write("arguments=" & _options.cmdlineArgs & vbCrLf)
            sw.Write("stream=" & _options.defaultStream & vbCrLf)
            sw.Write("streamserver=" & _options.defaultStreamServer & vbCrLf)
            sw.Write("streamdtv=" & _options.defaultStreamDTV & vbCrLf)

            ' Thumbnail sizes are stored as quality names; a size not in this list writes no
            ' thumbquality line at all.
            Select Case _options.thumbQuality
                Case "86_48"
                    sw.Write("thumbquality=low" & vbCrLf)
                Case "120_68"
                    sw.Write("thumbquality=medium" & vbCrLf)
                Case "178_100"
                    sw.Write("thumbquality=high" & vbCrLf)
                Case "512_288"
                    sw.Write("thumbquality=veryhigh" & vbCrLf)
            End Select
            sw.Write("defaultview=" & _options.defaultView & vbCrLf)
            sw.Write("nownext=" & _options.loadNowNext & vbCrLf)
            sw.Write("fontsize=" & _options.fontSize & vbCrLf)
            sw.Write("labelspacing=" & _options.labelSpacing & vbCrLf)
            sw.Write("autoupdate=" & _options.autoUpdate & vbCrLf)
            sw.Write("touchflo=" & _options.touchFlo & vbCrLf)
            sw.Write("itvmax=" & _options.itvPlayerMax & vbCrLf)
            sw.Write("showbbctv=" & _options.showBBCLiveTV & vbCrLf)
            sw.Write("limitfeeds=" & _options.limitTVFeeds & vbCrLf)

            sw.Write("rtmp_player=" & _options.rtmp_cmdline & vbCrLf)
            sw.Write("rtmp_arguments=" & _options.rtmp_cmdlineArgs & vbCrLf)
            sw.Write("rtmp_streamsetting=" & _options.rtmp_streamSetting & vbCrLf)

            sw.Write("tv_player=" & _options.tv_cmdline & vbCrLf)
            sw.Write("tv_arguments=" & _options.tv_cmdlineArgs & vbCrLf)
            sw.Write("tv_streamsetting=" & _options.tv_streamSetting & vbCrLf)
            sw.Write("radio_player=" & _options.radio_cmdline & vbCrLf)
            sw.Write("radio_arguments=" & _options.radio_cmdlineArgs & vbCrLf)
            sw.Write("radio_streamsetting=" & _options.radio_streamSetting & vbCrLf)
            sw.Write("download_path=" & _options.downloadPath & vbCrLf)
            sw.Write("download_onstart=" & _options.resumeDownloadOnStart & vbCrLf)
            sw.Write("download_resumenext=" & _options.resumeNextOnCompletion & vbCrLf)
            sw.Write("auto_reconnect=" & _options.autoReconnect & vbCrLf)
            sw.Write("keep_alive=" & _options.keepAlive & vbCrLf)
            sw.Write("library_sortorder=" & _options.librarySortOrder & vbCrLf)
            sw.Write("note_globaltv=" & _options.note_globalTV & vbCrLf)
            sw.Write("note_commerror=" & _options.note_commError & vbCrLf)
            sw.Write("note_dwnlocal=" & _options.note_iPlayerDownloadLocal & vbCrLf)
            sw.Write("note_dwnserver=" & _options.note_iPlayerDownloadServer & vbCrLf)
            sw.Write("note_eplhighlights=" & _options.note_EPLHighlights & vbCrLf)
            sw.Write("note_gprsusage=" & _options.note_GPRSUsage & vbCrLf)
            sw.Write("note_digitaltv=" & _options.note_digitalTV & vbCrLf)
            sw.Write("note_wifidtv=" & _options.note_wifiDTV & vbCrLf)
            sw.Write("spotify_user=" & _options.spotifyUser & vbCrLf)
            sw.Write("spotify_pwd=" & _options.spotifyPwd & vbCrLf)
            sw.Write("album_artwork=" & _options.showAlbumCovers & vbCrLf)
            sw.Write("max_results=" & _options.maxSpotifyResults & vbCrLf)
            sw.Close()

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            If Not sw Is Nothing Then
                sw.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Adds the "|"-separated ids from notesread.ini to _notesRead, skipping empty entries. A
    ''' missing file adds nothing. The list is not cleared first, so loading twice duplicates
    ''' entries.
    ''' </summary>
    Friend Sub loadReadNotifications()

        Dim sr As IO.StreamReader = Nothing

        Try

            If IO.File.Exists(programPath & "notesread.ini") Then

                sr = New IO.StreamReader(programPath & "notesread.ini")
                Dim wholeLine As String = sr.ReadToEnd
                sr.Close()

                Dim notes As String() = wholeLine.Split("|"c)
                For z As Integer = 0 To notes.Length - 1
                    If notes(z) <> "" Then _notesRead.Add(notes(z))
                Next

            End If

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites notesread.ini from the whole of _notesRead, so the dismissed note must already be
    ''' in that list. Each id is followed by "|", and the empty entry this leaves at the end is
    ''' skipped by loadReadNotifications.
    ''' </summary>
    Private Sub dismissNotification()

        Dim sw As IO.StreamWriter = Nothing

        Try

            sw = New IO.StreamWriter(programPath & "notesread.ini", False)

            For z As Integer = 0 To _notesRead.Count - 1
                sw.Write(_notesRead(z).ToString & "|")
            Next

            sw.Close()

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            If Not sw Is Nothing Then
                sw.Close()
            End If
        End Try


    End Sub

End Class
