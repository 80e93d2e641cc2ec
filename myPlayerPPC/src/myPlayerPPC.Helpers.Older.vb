Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports kscroll

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Helper routines for the player form. They cover channel lookups over the additional TV and
    ''' radio lists, text formatting of byte counts, and blocking HTTP polls to the service for
    ''' credit, port failures, stream size, purchases and download authorisation. Those polls build
    ''' their query strings from the device id made by encryptDeviceGuid and from the per-source
    ''' player and stream settings chosen by getPlayerSetting and getStreamSetting, both of which
    ''' branch on the current _baseURL. Replies are scanned for bracketed [name=value] tags, and
    ''' most network or parse failures are caught silently, so callers get a default such as
    ''' "unavailable", 0 or True. The rest shows errors and info panels, reports panel state, and
    ''' writes options.ini and reads notesread.ini under programPath.
    ''' </summary>
    Private Function getChannelByName(ByVal name As String, ByVal type As String) As addChannel

        ' Stays Nothing when no entry matches, so callers get Nothing for an unknown name.
        Dim channel As addChannel = Nothing

        ' Only the exact lowercase "tv" selects the TV list; any other type string, including "TV"
        ' or an empty string, searches the radio stations.
        If type = "tv" Then

            ' Linear scan that stops at the first channel whose name matches exactly; each item is
            ' cast to addChannel, so an entry of another type raises InvalidCastException.
            For i = 0 To _additionalLiveTVChannels.Count - 1
                If DirectCast(_additionalLiveTVChannels(i), addChannel).name = name Then
                    channel = DirectCast(_additionalLiveTVChannels(i), addChannel)
                    Exit For
                End If
            Next

        Else
            For i = 0 To _additionalLiveRadioStations.Count - 1
                If DirectCast(_additionalLiveRadioStations(i), addChannel).name = name Then
                    channel = DirectCast(_additionalLiveRadioStations(i), addChannel)
                    Exit For
                End If
            Next

        End If

        Return channel

    End Function
    ''' <summary>
    ''' Same lookup as getChannelByName but keyed on the stream string; if two entries share a
    ''' stream, the earliest one in the list wins.
    ''' </summary>
    Private Function getChannelByStream(ByVal stream As String, ByVal type As String) As addChannel

        Dim channel As addChannel = Nothing

        If type = "tv" Then

            For i = 0 To _additionalLiveTVChannels.Count - 1
                If DirectCast(_additionalLiveTVChannels(i), addChannel).stream = stream Then
                    channel = DirectCast(_additionalLiveTVChannels(i), addChannel)
                    Exit For
                End If
            Next

        Else
            For i = 0 To _additionalLiveRadioStations.Count - 1
                If DirectCast(_additionalLiveRadioStations(i), addChannel).stream = stream Then
                    channel = DirectCast(_additionalLiveRadioStations(i), addChannel)
                    Exit For
                End If
            Next

        End If

        Return channel

    End Function
    ''' <summary>
    ''' Inserts thousands separators into a decimal digit string, working from the right. For
    ''' example, "1234567" becomes "1234,567", which has length 8 &gt; 7, and then "1,234,567". At
    ''' most three commas are added, so strings of up to 12 digits are fully grouped.
    ''' </summary>
    Private Function formatBytes(ByVal bytes As String) As String

        ' Each threshold (3, 7, 11) is the length of the already grouped tail including its
        ' commas, so each step accounts for the commas added before it.
        If bytes.Length > 3 Then
            bytes = bytes.Substring(0, bytes.Length - 3) & "," & bytes.Substring(bytes.Length - 3)
            If bytes.Length > 7 Then
                bytes = bytes.Substring(0, bytes.Length - 7) & "," & bytes.Substring(bytes.Length - 7)
                If bytes.Length > 11 Then
                    bytes = bytes.Substring(0, bytes.Length - 11) & "," & bytes.Substring(bytes.Length - 11)
                End If
            End If
        End If

        ' A leading minus can end up in front of a comma: "-123456" becomes "-123,456" (length 8)
        ' and then "-,123,456"; this replace removes that stray comma.
        bytes = bytes.Replace("-,", "-")

        Return bytes

    End Function
    ''' <summary>
    ''' Divides by 1000 as text: the value is formatted with commas and then the last comma and
    ''' three digits are dropped, so "1234567" gives "1,234". A result of four characters or fewer
    ''' after formatting, such as "999", yields "0".
    ''' </summary>
    Friend Function formatKiloBytes(ByVal bytes As String) As String

        Try
            bytes = formatBytes(bytes)
            If bytes.Length < 5 Then bytes = "0" Else bytes = bytes.Substring(0, bytes.Length - 4)
        Catch ex As Exception
            ' On an exception the error panel is shown, and the partly processed string is still
            ' returned.
            showError(ex.ToString)
        End Try

        Return bytes

    End Function
    ''' <summary>
    ''' Polls the service for the credit balance. Returns "unavailable|unavailable" unless the reply
    ''' carries a credit tag; a failure part-way through the parsing leaves whatever value was
    ''' assigned by then.
    ''' </summary>
    Friend Function getCredit(ByVal episode As String, ByVal session As Boolean) As String

        Dim sr As StreamReader = Nothing
        getCredit = "unavailable|unavailable"

        Try

            ' The device id comes from encryptDeviceGuid; the episode parameter is added only when
            ' it is non-empty.
            Dim sURL As String = "http://www.vendor-service.example/SNSComm/appcomm.aspx?device=" & encryptDeviceGuid() & "&poll=credit"
            If episode <> "" Then sURL &= "&episode=" & episode
            Dim request As HttpWebRequest = WebRequest.Create(sURL)
            Dim response As HttpWebResponse = request.GetResponse
            sr = New StreamReader(response.GetResponseStream())
            Dim results As String = sr.ReadToEnd
            sr.Close()
            response.Close()

            If results.IndexOf("[credit=") > -1 Then

                ' Everything after "[credit=" is kept, including any later tags, and is then cut
                ' down by one of the two branches below.
                getCredit = results.Substring(results.IndexOf("[credit=") + 8)

                ' Worked example: for a reply "[credit=500|session=20][monthlyusage=300]", a
                ' non-session call keeps "500" before the pipe and appends the usage, giving
                ' "500|300". A session call takes the text up to "]" and strips "session=", giving
                ' "500|20".
                If results.IndexOf("[monthlyusage=") > -1 And Not session Then
                    ' If the credit text has no "|", IndexOf returns -1 and Substring throws; the
                    ' empty Catch then returns the partly assigned value.
                    getCredit = getCredit.Substring(0, getCredit.IndexOf("|"))
                    ' The search here omits the opening bracket, and the offset of 13 equals the
                    ' length of "monthlyusage=".
                    Dim usage As String = results.Substring(results.IndexOf("monthlyusage=") + 13)
                    usage = usage.Substring(0, usage.IndexOf("]"))
                    getCredit = getCredit & "|" & usage
                Else
                    getCredit = getCredit.Substring(0, getCredit.IndexOf("]"))
                    getCredit = getCredit.Replace("session=", "")
                End If

            End If

            ' This check is independent of the credit tag, so "[prev]" can be appended even to the
            ' unavailable default.
            If results.IndexOf("[prevdownload=") > -1 Then
                Dim prevDwn As String = results.Substring(results.IndexOf("[prevdownload=") + 14)
                prevDwn = prevDwn.Substring(0, prevDwn.IndexOf("]"))
                If prevDwn.ToLower = "true" Then getCredit &= "[prev]"
            End If


        Catch

        Finally

            If sr IsNot Nothing Then sr.Close()

        End Try

    End Function
    ''' <summary>
    ''' Asks for the number of failed ports. Returns 0 when the request fails, the tag is missing,
    ''' or the value is not a valid integer.
    ''' </summary>
    Friend Function getPortFailures() As Integer

        Dim failures As Integer = 0

        Dim sr As StreamReader = Nothing

        Try

            Dim sURL As String = "http://www.vendor-service.example/SNSComm/appcomm.aspx?poll=ports&device=" & encryptDeviceGuid()
            Dim request As HttpWebRequest = WebRequest.Create(sURL)
            Dim response As HttpWebResponse = request.GetResponse
            sr = New StreamReader(response.GetResponseStream())
            Dim results As String = sr.ReadToEnd

            If results.IndexOf("[portsfailed=") > -1 Then
                results = results.Substring(results.IndexOf("[portsfailed=") + 13)
                ' Integer.Parse throws on non-numeric text; the Catch then leaves failures at 0.
                failures = Integer.Parse(results.Substring(0, results.IndexOf("]")))
            End If

            sr.Close()
            response.Close()

        Catch

        Finally

            If sr IsNot Nothing Then sr.Close()

        End Try

        Return failures

    End Function
    ''' <summary>
    ''' Asks the content server for an episode's stream size, as text. The result is "unavailable"
    ''' on failure or when the tag is missing, otherwise the reported size, with
    ''' "|insufficient_credit" appended when the reply flags it.
    ''' </summary>
    Friend Function getStreamSize(ByVal filename As String) As String

        Dim sr As StreamReader = Nothing
        Dim streamSize As String = "unavailable"

        Try

            ' Names without ".mp4" skip the request: the 0 is converted to the string "0", and
            ' Exit Try still runs the Finally block.
            If filename.IndexOf(".mp4") = -1 Then streamSize = 0 : Exit Try

            ' The player setting depends on _baseURL through getPlayerSetting, and it is also sent
            ' as the player parameter.
            Dim player As String = getPlayerSetting(False)

            ' Unless the player command line contains the player name checked here (compared
            ' case-insensitively), the .mp4 file is requested as .3gp.
            If player.ToLower.IndexOf("coreplayer") = -1 Then
                filename = filename.Replace(".mp4", ".3gp")
            End If

            filename = filename.Replace("[vlc]-", "")

            ' Spaces become underscores, except in names that contain the folder prefix tested
            ' here.
            If filename.ToLower.IndexOf("itv\") = -1 Then
                filename = filename.Replace(" ", "_")
            End If

            ' Any server choice other than "wifi" is appended in brackets; for example, a setting
            ' of 3g turns name into name[3g].
            If _options.defaultStreamServer <> "wifi" Then filename &= "[" & _options.defaultStreamServer & "]"

            Dim sURL As String = "http://203.0.113.10/content.aspx?streamsize=" & filename & "&device=" & encryptDeviceGuid() & "&player=" & player
            Dim request As HttpWebRequest = WebRequest.Create(sURL)
            Dim response As HttpWebResponse = request.GetResponse
            sr = New StreamReader(response.GetResponseStream())
            Dim results As String = sr.ReadToEnd
            sr.Close()
            response.Close()

            If results.IndexOf("[streamsize=") > -1 Then
                streamSize = results.Substring(results.IndexOf("[streamsize=") + 12)
                streamSize = streamSize.Substring(0, streamSize.IndexOf("]"))
            End If

            If results.IndexOf("[insufficient_credit]") > -1 Then
                streamSize &= "|insufficient_credit"
            End If


        Catch

        Finally

            If sr IsNot Nothing Then sr.Close()

        End Try

        Return streamSize

    End Function
    ''' <summary>
    ''' Reports a completed purchase to the service. The reply is read but its content is not
    ''' examined, and every failure is ignored, so callers get no indication of the outcome.
    ''' </summary>
    Private Sub updateCredit(ByVal credit As Long, ByVal feeGBP As Double, ByVal feePaid As Double, ByVal currency As String, ByVal email As String, ByVal pwd As String, ByVal transId As String)

        Dim sr As StreamReader = Nothing

        Try

            ' The uppercase "S" separates the two encoded values; encryptParam emits only digits
            ' and lowercase letters, so the separator cannot be mistaken for part of either value.
            Dim sURL As String = "http://www.vendor-service.example/SNSComm/appcomm.aspx?device=" & encryptDeviceGuid() & _
                    "&credit=" & credit & _
                    "&feeGBP=" & feeGBP & _
                    "&paid=" & feePaid & _
                    "&curr=" & currency & _
                    "&email=" & email & _
                    "&transId=" & transId & _
                    "&ptype=myPlayer_v" & _version & _
                    "&param=" & encryptParam(email) & "S" & encryptParam(pwd)
            Dim request As HttpWebRequest = WebRequest.Create(sURL)
            Dim response As HttpWebResponse = request.GetResponse
            sr = New StreamReader(response.GetResponseStream())
            Dim result As String = sr.ReadToEnd
            sr.Close()
            response.Close()

        Catch

        Finally

            If sr IsNot Nothing Then sr.Close()

        End Try

    End Sub
    ''' <summary>
    ''' Encodes each character as its decimal code followed by one random lowercase letter. For
    ''' example, "Ab" becomes "65", a letter, "98" and another letter, such as "65k98q". The letters
    ''' vary between calls because a default Random is seeded from the clock, and empty input gives
    ''' "".
    ''' </summary>
    Friend Function encryptParam(ByVal param As String) As String

        encryptParam = ""

        Try

            Dim rndGen As System.Random = New System.Random
            For i As Integer = 0 To param.Length - 1
                encryptParam &= Convert.ToInt32(param.Chars(i))
                ' rndGen.Next is never negative, so Mod 26 gives 0–25, and adding 97 maps that to
                ' "a"–"z".
                encryptParam &= Chr(rndGen.Next Mod 26 + 97)
            Next i

        Catch

        End Try

    End Function
    ''' <summary>
    ''' Reverses encryptParam. Digits accumulate until a non-digit appears, which flushes them as
    ''' one character code, so "65k98q" gives "Ab". A trailing run of digits with no letter after it
    ''' is dropped; encryptParam output always ends with a letter.
    ''' </summary>
    Private Function decryptParam(ByVal param As String) As String

        decryptParam = ""

        Dim nums As String = ""

        For i As Integer = 0 To param.Length - 1
            If (Char.IsDigit(param.Chars(i))) Then
                nums &= param.Chars(i)
            Else
                If nums <> "" Then decryptParam &= Chr(Integer.Parse(nums))
                nums = ""
            End If

        Next i

    End Function
    ''' <summary>
    ''' Builds the device id sent to the service: the last eight characters of _deviceGuid, followed
    ''' by 100000 + _deviceId in uppercase hex. For example, a _deviceId of 5 gives 100005, which is
    ''' "186A5". A guid shorter than eight characters yields "".
    ''' </summary>
    Friend Function encryptDeviceGuid() As String

        Dim devGuid As String = ""
        encryptDeviceGuid = ""

        Try
            devGuid = _deviceGuid
            ' The executable placeholder guid is replaced by a fixed eight-character value, so the
            ' length test below passes.
            If devGuid = "[myPlayer.exe]" Then devGuid = "00000000"
            If devGuid.Length > 7 Then encryptDeviceGuid = devGuid.Substring(devGuid.Length - 8, 8) & (100000 + _deviceId).ToString("X")
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Chooses the stream setting. It returns the global value unless playerPref is "custom"; in
    ''' that case the download flag, or the first _baseURL pattern that matches, selects a
    ''' per-source setting, with the bbc value as the fallback. getPlayerSetting uses the same
    ''' branch order, so the two should stay in step.
    ''' </summary>
    Friend Function getStreamSetting(ByVal download As Boolean) As String

        getStreamSetting = _options.streamSetting

        If _options.playerPref = "custom" Then

            If download Then
                getStreamSetting = _options.download_streamSetting
            ElseIf _baseURL.IndexOf(urlHighlights) > -1 Or (_baseURL.IndexOf(urlLiveHDTV) > -1 And _baseURL.IndexOf(urlLiveTV) = -1) Then
                getStreamSetting = _options.youtube_streamSetting
            ElseIf _baseURL.IndexOf(urlITV) > -1 Or _baseURL.IndexOf(urlFourOnDemand) > -1 Or _baseURL.IndexOf(urlFiveOnDemand) > -1 Or _baseURL.IndexOf(urlMSNVideo) > -1 Or _baseURL.IndexOf(urlHulu) > -1 Or _baseURL.IndexOf(urlPremLeague) > -1 Then
                getStreamSetting = _options.rtmp_streamSetting
            ElseIf _baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.StartsWith("http://www.mobile-portal.example/") Then
                getStreamSetting = _options.tv_streamSetting
            ElseIf _baseURL.IndexOf(urlLiveRadio) > -1 Then
                getStreamSetting = _options.radio_streamSetting
            ElseIf _baseURL.IndexOf(urlSBS) > -1 Then
                getStreamSetting = _options.flash_streamSetting
            Else
                getStreamSetting = _options.bbc_streamSetting
            End If

        End If

    End Function
    ''' <summary>
    ''' Same selection as getStreamSetting, but it returns the player command line;
    ''' authenticateDownload calls both with download set to False.
    ''' </summary>
    Friend Function getPlayerSetting(ByVal download As Boolean) As String

        getPlayerSetting = _options.cmdline

        If _options.playerPref = "custom" Then

            If download Then
                getPlayerSetting = _options.download_cmdline
            ElseIf _baseURL.IndexOf(urlHighlights) > -1 Or (_baseURL.IndexOf(urlLiveHDTV) > -1 And _baseURL.IndexOf(urlLiveTV) = -1) Then
                getPlayerSetting = _options.youtube_cmdline
            ElseIf _baseURL.IndexOf(urlITV) > -1 Or _baseURL.IndexOf(urlFourOnDemand) > -1 Or _baseURL.IndexOf(urlFiveOnDemand) > -1 Or _baseURL.IndexOf(urlMSNVideo) > -1 Or _baseURL.IndexOf(urlHulu) > -1 Or _baseURL.IndexOf(urlPremLeague) > -1 Then
                getPlayerSetting = _options.rtmp_cmdline
            ElseIf _baseURL.IndexOf(urlLiveTV) > -1 Or _baseURL.StartsWith("http://www.mobile-portal.example/") Then
                getPlayerSetting = _options.tv_cmdline
            ElseIf _baseURL.IndexOf(urlLiveRadio) > -1 Then
                getPlayerSetting = _options.radio_cmdline
            ElseIf _baseURL.IndexOf(urlSBS) > -1 Then
                getPlayerSetting = _options.flash_cmdline
            Else
                getPlayerSetting = _options.bbc_cmdline
            End If

        End If

    End Function
    ''' <summary>
    ''' Reports a download to the auth service. It returns True unless the reply says the version is
    ''' out of date or unverified. Network or parse failures, and devices with no identity details,
    ''' also yield True.
    ''' </summary>
    Private Function authenticateDownload(ByVal episode As String, ByVal episodesize As Long) As Boolean

        authenticateDownload = True

        Dim sr As StreamReader = Nothing

        Try

            ' The request is only made when the guid is non-empty and has no "[", or is the
            ' executable placeholder, or when device info or email is set.
            If (_deviceGuid.IndexOf("[") = -1 And _deviceGuid <> "") _
                Or _deviceGuid = "[myPlayer.exe]" _
                Or _deviceInfo <> "" _
                Or _deviceEmail <> "" Then

                Dim streamsetting As String = getStreamSetting(False)
                Dim playersetting As String = getPlayerSetting(False)

                Dim path As String = playersetting
                Dim source As String = streamsetting
                ' In the episode, player path and stream source, "&" and "'" are rewritten as
                ' "[amp]" and a backtick so they do not break the query string; the other values
                ' are sent unchanged.
                episode = episode.Replace("&", "[amp]").Replace("'", "`")
                path = path.Replace("&", "[amp]").Replace("'", "`")
                source = source.Replace("&", "[amp]").Replace("'", "`")

                Dim sURL As String = "http://www.vendor-service.example/SNSAuth/appauth.aspx?devId=" & _deviceGuid & _
                                                                                        "&devInfo=" & _deviceInfo & _
                                                                                        "&devEmail=" & _deviceEmail & _
                                                                                        "&ep=[dwn]-" & episode & _
                                                                                        "&path=" & path & _
                                                                                        "&src=" & source & _
                                                                                        "&app=" & _applicationName & _
                                                                                        "&ver=" & _version & _
                                                                                        "&key=" & _key & _
                                                                                        "&reg=" & _options.registrationKey & _
                                                                                        "&filesize=" & episodesize

                Try
                    Dim request As HttpWebRequest = WebRequest.Create(sURL)
                    Dim response As HttpWebResponse = request.GetResponse
                    sr = New StreamReader(response.GetResponseStream())
                    Dim auth As String = sr.ReadToEnd
                    sr.Close()
                    response.Close()

                    ' Either flag makes the update mandatory: the application is disabled and the
                    ' about screen is shown before returning False.
                    If auth.IndexOf("[version_out_of_date]") > -1 Or auth.IndexOf("[unverified_version]") > -1 Then
                        _updateMandatory = True
                        disableApplication()
                        showAbout()
                        Return False
                    End If

                Catch

                End Try

            End If

        Catch

        Finally

            If sr IsNot Nothing Then sr.Close()

        End Try


    End Function
    ''' <summary>
    ''' There is no declared return type, so the result is an Object holding a Boolean. Once any
    ''' exception here sets _updateError, every later call returns False.
    ''' </summary>
    Friend Function panelActive(ByVal panel As String, ByVal name As String)

        If _updateError Then Return False

        Dim active As Boolean = False

        Try

            ' Each panel has its own test. The options panel must exist and carry the given name,
            ' the info panel only has to exist, and the loading panel must be visible; any other
            ' panel string gives False.
            Select Case panel

                Case "_optionsPanel"

                    If Not _optionsPanel Is Nothing AndAlso _optionsPanel.Name = name Then active = True

                Case "_infoPanel"

                    If Not _infoPanel Is Nothing Then active = True

                Case "_loadingPanel"

                    If Not _loadingPanel Is Nothing Then active = _loadingPanel.Visible

            End Select


        Catch ex As Exception
            _updateError = True
            If _options.debugmode Then showError(ex.ToString)
        End Try

        Return active

    End Function


    ''' <summary>
    ''' Hides the fallback error text box and button that showError displays when the info panel
    ''' cannot be built.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Button1.Visible = False
        TextBox1.Visible = False

    End Sub
    ''' <summary>
    ''' Shows an error in the info panel. When called from a worker thread it first marshals the
    ''' call through Invoke, so the controls are touched only on the UI thread.
    ''' </summary>
    Private Sub showError(ByVal myerror As String)

        If Me.InvokeRequired Then
            Dim d As New showErrorDelegate(AddressOf showError)
            Me.Invoke(d, New Object() {myerror})
        Else
            Try

                ' Tells aThread to stop before the info panel replaces the current view.
                If Not aThread Is Nothing Then aThread.terminate = True

                If Not _infoPanel Is Nothing Then _infoPanel.Dispose()

                ' The code below adds _infoPanel to the form only if it is non-null after this
                ' call.
                Dim cPanel As Panel = loadInfoPanel(_applicationName & " Exception", _version, "", "", myerror, "", "")

                If Not _infoPanel Is Nothing Then
                    Me.Controls.Add(_infoPanel)
                    _infoPanel.BringToFront()
                End If

            Catch ex As Exception

                ' Fallback path: if building the panel failed, the message goes into the form's
                ' own text box. If even that fails, a message box shows the exception from the
                ' panel attempt.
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
    ''' Works like showError but takes a caller-supplied title and does no thread marshalling, so it
    ''' expects to run on the UI thread. Its own failures are routed to showError.
    ''' </summary>
    Private Sub showInfo(ByVal msg As String, ByVal title As String)

        Try
            If Not aThread Is Nothing Then aThread.terminate = True
            If Not _infoPanel Is Nothing Then _infoPanel.Dispose()
            Dim cPanel As Panel = loadInfoPanel(title, _version, "", "", msg, "", "")
            If Not _infoPanel Is Nothing Then
                Me.Controls.Add(_infoPanel)
                _infoPanel.BringToFront()
            End If

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Rewrites options.ini under programPath from scratch, with one key=value line per setting,
    ''' each ending in CRLF. The key names here have to match whatever reads the file back.
    ''' </summary>
    Private Sub saveOptionsToFile()

        Dim sFile As StreamWriter = Nothing

        Try

            sFile = New StreamWriter(programPath & "options.ini", False)

            ' The regkey line is written only when a registration key is set.
            If _options.registrationKey <> "" Then sFile.Write("regkey=" & _options.registrationKey & vbCrLf)

            sFile.Write("playerpref=" & _options.playerPref & vbCrLf)
            sFile.Write("player=" & _options.cmdline & vbCrLf)
            sFile.Write("arguments=" & _options.cmdlineArgs & vbCrLf)
            sFile.Write("stream=" & _options.defaultStream & vbCrLf)
            sFile.Write("streamserver=" & _options.defaultStreamServer & vbCrLf)
            sFile.Write("streamdtv=" & _options.defaultStreamDTV & vbCrLf)
            ' Thumbnail sizes are stored as quality labels; any other size value writes no
            ' thumbquality line at all.
            Select Case _options.thumbQuality
                Case "86_48" : sFile.Write("thumbquality=low" & vbCrLf)
                Case "120_68" : sFile.Write("thumbquality=medium" & vbCrLf)
                Case "178_100" : sFile.Write("thumbquality=high" & vbCrLf)
                Case "512_288" : sFile.Write("thumbquality=veryhigh" & vbCrLf)
            End Select
            sFile.Write("defaultview=" & _options.defaultView & vbCrLf)
            sFile.Write("nownext=" & _options.loadNowNext & vbCrLf)
            sFile.Write("fontsize=" & _options.fontSize & vbCrLf)
            sFile.Write("labelspacing=" & _options.labelSpacing & vbCrLf)
            sFile.Write("autoupdate=" & _options.autoUpdate & vbCrLf)
            sFile.Write("touchflo=" & _options.touchFlo & vbCrLf)
            sFile.Write("itvmax=" & _options.itvPlayerMax & vbCrLf)
            sFile.Write("showbbctv=" & _options.showBBCLiveTV & vbCrLf)

            sFile.Write("bbc_player=" & _options.bbc_cmdline & vbCrLf)
            sFile.Write("bbc_arguments=" & _options.bbc_cmdlineArgs & vbCrLf)
            sFile.Write("bbc_streamsetting=" & _options.bbc_streamSetting & vbCrLf)

            sFile.Write("youtube_player=" & _options.youtube_cmdline & vbCrLf)
            sFile.Write("youtube_arguments=" & _options.youtube_cmdlineArgs & vbCrLf)
            sFile.Write("youtube_streamsetting=" & _options.youtube_streamSetting & vbCrLf)

            sFile.Write("rtmp_player=" & _options.rtmp_cmdline & vbCrLf)
            sFile.Write("rtmp_arguments=" & _options.rtmp_cmdlineArgs & vbCrLf)
            sFile.Write("rtmp_streamsetting=" & _options.rtmp_streamSetting & vbCrLf)

            sFile.Write("tv_player=" & _options.tv_cmdline & vbCrLf)
            sFile.Write("tv_arguments=" & _options.tv_cmdlineArgs & vbCrLf)
            sFile.Write("tv_streamsetting=" & _options.tv_streamSetting & vbCrLf)

            sFile.Write("radio_player=" & _options.radio_cmdline & vbCrLf)
            sFile.Write("radio_arguments=" & _options.radio_cmdlineArgs & vbCrLf)
            sFile.Write("radio_streamsetting=" & _options.radio_streamSetting & vbCrLf)

            sFile.Write("download_player=" & _options.download_cmdline & vbCrLf)
            sFile.Write("download_arguments=" & _options.download_cmdlineArgs & vbCrLf)
            sFile.Write("download_streamsetting=" & _options.download_streamSetting & vbCrLf)

            sFile.Write("flash_player=" & _options.flash_cmdline & vbCrLf)
            sFile.Write("flash_arguments=" & _options.flash_cmdlineArgs & vbCrLf)
            sFile.Write("flash_streamsetting=" & _options.flash_streamSetting & vbCrLf)
            sFile.Write("flash_swf=" & _options.flash_swf & vbCrLf)

            sFile.Write("download_path=" & _options.downloadPath & vbCrLf)
            sFile.Write("download_onstart=" & _options.resumeDownloadOnStart & vbCrLf)
            sFile.Write("download_resumenext=" & _options.resumeNextOnCompletion & vbCrLf)
            sFile.Write("auto_reconnect=" & _options.autoReconnect & vbCrLf)
            sFile.Write("keep_alive=" & _options.keepAlive & vbCrLf)
            sFile.Write("library_sortorder=" & _options.librarySortOrder & vbCrLf)
            sFile.Write("note_globaltv=" & _options.note_globalTV & vbCrLf)
            sFile.Write("note_commerror=" & _options.note_commError & vbCrLf)
            sFile.Write("note_dwnlocal=" & _options.note_iPlayerDownloadLocal & vbCrLf)
            sFile.Write("note_dwnserver=" & _options.note_iPlayerDownloadServer & vbCrLf)
            sFile.Write("note_eplhighlights=" & _options.note_EPLHighlights & vbCrLf)
            sFile.Write("note_gprsusage=" & _options.note_GPRSUsage & vbCrLf)
            sFile.Write("note_digitaltv=" & _options.note_digitalTV & vbCrLf)
            sFile.Write("spotify_user=" & _options.spotifyUser & vbCrLf)
            sFile.Write("spotify_pwd=" & _options.spotifyPwd & vbCrLf)
            sFile.Write("album_artwork=" & _options.showAlbumCovers & vbCrLf)
            sFile.Write("max_results=" & _options.maxSpotifyResults & vbCrLf)

            sFile.Close()

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            If Not sFile Is Nothing Then sFile.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Reads notesread.ini, a single pipe-separated list of identifiers, and adds each entry to
    ''' _notesRead. A missing file leaves the list unchanged, and read errors go to showError.
    ''' </summary>
    Friend Sub loadReadNotifications()

        Dim sFile As StreamReader = Nothing

        Try

            If System.IO.File.Exists(programPath & "notesread.ini") Then

                sFile = New StreamReader(programPath & "notesread.ini")
                Dim lContent As String = sFile.ReadToEnd
                sFile.Close()
                Dim aContent() As String = lContent.Split("|")
                For i As Integer = 0 To aContent.Length - 1
                    ' Empty entries come from leading, trailing or doubled pipes and are skipped.
                    If aContent(i) <> "" Then _notesRead.Add(aContent(i))
                Next

            End If

        Catch ex As Exception
            showError(ex.ToString)
        Finally
            If Not sFile Is Nothing Then sFile.Close()
        End Try

    End Sub

End Class
