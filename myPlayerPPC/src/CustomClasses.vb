Imports System
Imports System.IO
Imports System.Collections
Imports System.Net

Imports OFDlg


''' <summary>
''' Fetches a TV channel's stream for one channel. It first tries to find an RTSP link and leaves it
''' in rtspStream. If none is found, it works out an HLS-style playlist and appends up to 361
''' numbered media segments to a local file. Call initThread first, because execThread reads only
''' the fields that initThread fills in. With the default empty download path, execThread does
''' nothing but return.
''' </summary>
Class BufferThread

    ''' <summary>
    ''' Polled once before each segment request and after every read chunk. When it is True, the
    ''' download loop stops, and a half-read segment is dropped rather than written.
    ''' </summary>
    Friend terminate As Boolean = False
    Private _parentName As String = ""
    Private _debugMode As Boolean = False
    Private _deviceGuid As String = ""
    Private _downloadPath As String = ""
    Private _userAgent As String = ""
    Private _tvcuser As String = ""
    Private _tvcpwd As String = ""
    Private _tvcsession As String = ""
    Private _tvcserver As String = ""
    Private _channel As String = ""
    Private _sourceURL As String = ""
    Private _quality As String = ""
    ''' <summary>
    ''' Passed as the "c" query value of the direct-connection URL. It is not used anywhere else in
    ''' this class.
    ''' </summary>
    Private _channelNum As Integer = 1
    ''' <summary>
    ''' Cleared at the start of every execThread run. It is set only when the direct connection
    ''' finds an RTSP link that matches _quality. An empty value after the run means that path
    ''' failed or the segment download was used instead.
    ''' </summary>
    Friend rtspStream As String = ""

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only copies its arguments into the private fields. It must run before execThread, or
    ''' execThread sees the empty defaults and skips all work, since Directory.Exists("") is False.
    ''' </summary>
    Friend Sub initThread(ByVal parentName As String, ByVal debugMode As Boolean, ByVal deviceGuid As String, ByVal downloadPath As String, ByVal userAgent As String, ByVal tvcuser As String, ByVal tvcpwd As String, ByVal tvcsession As String, ByVal tvcserver As String, ByVal channel As String, ByVal sourceURL As String, ByVal quality As String, ByVal channelNum As Integer)
        _parentName = parentName
        _debugMode = debugMode
        _deviceGuid = deviceGuid
        _downloadPath = downloadPath
        _userAgent = userAgent
        _tvcuser = tvcuser
        _tvcpwd = tvcpwd
        _tvcsession = tvcsession
        _tvcserver = tvcserver
        _channel = channel
        _sourceURL = sourceURL
        _quality = quality
        _channelNum = channelNum
    End Sub
    ''' <summary>
    ''' Appends one line to ts_log.txt inside _downloadPath, opening and closing the file on every
    ''' call. If the directory is missing, nothing is written. Any exception while writing is
    ''' swallowed, so logging can never abort the caller. The Finally block still closes a writer
    ''' that was opened before the failure.
    ''' </summary>
    Private Sub writeBufferLog(ByVal logtxt As String)
        Dim objWriter As System.IO.StreamWriter = Nothing
        Try
            If System.IO.Directory.Exists(_downloadPath) Then
                objWriter = New System.IO.StreamWriter(_downloadPath & "\ts_log.txt", True)
                objWriter.Write(logtxt & vbCrLf)
            End If
        Catch ex As Exception
        Finally
            If objWriter IsNot Nothing Then
                objWriter.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps each single decimal digit to a fixed letter. Any other input, including "" or
    ''' multi-character strings, falls through the Select and returns "".
    ''' </summary>
    Private Function digitToChar(ByVal digit As String) As String
        Dim mychar As String = ""
        Select Case digit
            Case "0"
                mychar = "q"
            Case "1"
                mychar = "X"
            Case "2"
                mychar = "m"
            Case "3"
                mychar = "g"
            Case "4"
                mychar = "e"
            Case "5"
                mychar = "P"
            Case "6"
                mychar = "o"
            Case "7"
                mychar = "w"
            Case "8"
                mychar = "t"
            Case "9"
                mychar = "Y"
        End Select
        Return (mychar)
    End Function
    Private Function encryptRTSP(ByVal stream As String) As String
        Try
            Dim myrnd As New Random()
            Dim hexstring As String
            Dim slug As String
            stream = stream.Replace("rtsp://", "")
            ' Takes the text before the first "/" once the scheme is removed, which is the host
            ' (and port, if any). The colon and port digits are handled by the same per-character
            ' rules below.
            hexstring = stream.Substring(0, stream.IndexOf("/"))

            slug = ""
            For i As Integer = 0 To hexstring.Length - 1
                If (CStr(hexstring(i)) = ".") Then
                    ' Random.Next() is never negative, so Mod 99 yields 0 to 98. The slug is
                    ' therefore different on every call for the same input.
                    slug &= CStr(myrnd.Next() Mod 99)
                Else
                    slug &= digitToChar(CStr(hexstring(i)))
                End If
            Next
            stream = stream.Replace(hexstring, slug)

            Dim userid As String = ""
            Dim _useridnew As String = ""
            Dim accesskey As String = ""

            If (stream.IndexOf("userID=") > -1) Then
                ' Skips past the 7 characters of "userID=" and then keeps the text up to the next
                ' "&". The result is built in reverse below, so "123&" becomes "321".
                userid = stream.Substring(stream.IndexOf("userID=") + 7)
                userid = userid.Substring(0, userid.IndexOf("&"))
                For i As Integer = userid.Length - 1 To 0 Step -1
                    _useridnew &= CStr(userid(i))
                Next
            End If
            If (stream.IndexOf("accessKey=") > -1) Then
                ' Same extraction for accessKey, with 10 being the length of "accessKey=". The
                ' value is used as is, without reversal.
                accesskey = stream.Substring(stream.IndexOf("accessKey=") + 10)
                accesskey = accesskey.Substring(0, accesskey.IndexOf("&"))
            End If
            Dim _low As Boolean = False
            If (stream.IndexOf("_low.sdp") > -1) Then
                _low = True
            End If

            ' Replaces the whole stream value, so the earlier host substitution in stream only
            ' matters through slug. The "_low" suffix is appended to the chan value when the
            ' source link was a low-quality .sdp.
            stream = "http://203.0.113.10/php/stream_test.php?devId=" & _deviceGuid & "&src=" & slug & "&chan=" & _channel
            If (_low = True) Then
                stream &= "_low"
            End If
            stream = stream & "&hash=" & accesskey & "-" & _useridnew
        Catch ex As Exception
        End Try
        Return (stream)
    End Function

    Friend Sub execThread()
        Dim objWriter As System.IO.FileStream = Nothing
        Dim request As System.Net.HttpWebRequest = Nothing
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim responseStream As System.IO.Stream = Nothing
        ' Despite its name, this holds whichever URL is being requested at each stage. The error
        ' logs print it next to resp.
        Dim userid As String = ""
        Dim resp As String = ""

        Try
            rtspStream = ""
            If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] BufferThread started")
            If System.IO.Directory.Exists(_downloadPath) And _sourceURL <> "" Then

                Dim wifiRtspStream As String = ""
                Dim gprsRtspStream As String = ""

                'attempt direct connection
                Try
                    If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] attempting direct connnection ...")
                    ' The password and session are masked in the log, while the user and server
                    ' values are written in plain text.
                    If _debugMode Then writeBufferLog("user [" & _tvcuser & "] pwd [*****]")
                    If _debugMode Then writeBufferLog("session [*****] server [" & _tvcserver & "]")
                    userid = "http://m.tvcatchup.com/?c=" & _channelNum & "&quality=unknown"

                    request = DirectCast(System.Net.WebRequest.Create(userid), HttpWebRequest)
                    ' The fixed Android browser user agent is sent only on this first request.
                    ' Every later request uses the _userAgent passed to initThread.
                    request.UserAgent = "Mozilla/5.0 (Linux; U; Android 2.1-update1; en-gb; Desire_A8181 Build/ERE27) AppleWebKit/530.17 (KHTML, like Gecko) Version/4.0 Mobile Safari/530.17"
                    request.Method = "GET"
                    request.Accept = "*/*"

                    ' Credentials are sent as a raw Cookie header, so the values must not contain
                    ' ";" or they would split into extra cookies.
                    request.Headers.Add("Cookie: iphone-bbuserid=" & _tvcuser & "; iphone-bbpassword=" & _tvcpwd & "; PHPSESSID=" & _tvcsession & "; SERVERID=" & _tvcserver & ";")

                    response = DirectCast(request.GetResponse(), HttpWebResponse)
                    Dim streamReader As New System.IO.StreamReader(response.GetResponseStream())
                    resp = streamReader.ReadToEnd()
                    streamReader.Close()

                    response.Close()
                    Try
                        If (resp.IndexOf(".sdp") > -1) Then
                            wifiRtspStream = resp.Substring(0, resp.IndexOf(".sdp"))
                            wifiRtspStream = wifiRtspStream.Substring(wifiRtspStream.LastIndexOf("rtsp://"))
                            wifiRtspStream = resp.Substring(resp.LastIndexOf(wifiRtspStream))
                            wifiRtspStream = wifiRtspStream.Substring(0, wifiRtspStream.IndexOf(""""))
                        End If
                        ' Same extraction, anchored on "_low.sdp", giving the low-bandwidth link.
                        If (resp.IndexOf("_low.sdp") > -1) Then
                            gprsRtspStream = resp.Substring(0, resp.IndexOf("_low.sdp"))
                            gprsRtspStream = gprsRtspStream.Substring(gprsRtspStream.LastIndexOf("rtsp://"))
                            gprsRtspStream = resp.Substring(resp.LastIndexOf(gprsRtspStream))
                            gprsRtspStream = gprsRtspStream.Substring(0, gprsRtspStream.IndexOf(""""))
                        End If
                    Catch ex As Exception
                        If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] ERROR: " & ex.ToString())
                        wifiRtspStream = ""
                        gprsRtspStream = ""
                    End Try

                    'assign stream based on quality
                    If (_quality = "wifi" And Not wifiRtspStream = "") Then
                        rtspStream = wifiRtspStream
                    ElseIf ((_quality = "3g" And Not gprsRtspStream = "") Or (_quality = "wifi" And wifiRtspStream = "" And Not gprsRtspStream = "")) Then
                        rtspStream = gprsRtspStream
                    End If

                    ' When no RTSP link is chosen, resp is replaced with the body of _sourceURL,
                    ' and that body is what the playlist parsing below searches. If the first
                    ' request threw, control jumps to the outer catch before this point, and resp
                    ' stays empty.
                    If rtspStream = "" Then
                        userid = _sourceURL
                        request = DirectCast(System.Net.WebRequest.Create(userid), HttpWebRequest)
                        request.UserAgent = _userAgent
                        request.Method = "GET"
                        request.Accept = "*/*"

                        request.Headers.Add("Cookie: iphone-bbuserid=" & _tvcuser & "; iphone-bbpassword=" & _tvcpwd & "; PHPSESSID=" & _tvcsession & "; SERVERID=" & _tvcserver & ";")
                        Dim origResponse As System.Net.HttpWebResponse
                        Dim origstreamReader As System.IO.StreamReader
                        resp = ""
                        origResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                        Try
                            origstreamReader = New System.IO.StreamReader(origResponse.GetResponseStream())
                            resp = origstreamReader.ReadToEnd()

                            origstreamReader.Close()
                        Finally
                            ' The Finally here closes the response even if reading its body fails.
                            ' The exception itself still reaches the catch below.
                            origResponse.Close()
                        End Try
                    End If
                Catch ex As Exception
                    If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] ERROR: " & ex.ToString())
                End Try

                If rtspStream = "" Then
                    If resp.IndexOf("http://84") > -1 And (resp.IndexOf("playlist.m3u8") > -1 Or resp.IndexOf("device=mobile") > -1) Then
                        ' Everything from the link to the end of the page, with line breaks
                        ' removed, becomes the request URL. The base keeps only the part before
                        ' the marker, to which segment names are later appended.
                        userid = resp.Substring(resp.IndexOf("http://84")).Replace(vbCr, "").Replace(vbLf, "")
                        Dim base As String = userid
                        If resp.IndexOf("playlist.m3u8") > -1 Then
                            base = base.Substring(0, base.IndexOf("playlist.m3u8"))
                        Else
                            base = base.Substring(0, base.IndexOf("device=mobile"))
                        End If
                        If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] requesting [" & userid & "] ...")

                        resp = ""
                        Try
                            ' Failures here are only logged. resp then stays empty, so the
                            ' "media_" test fails and the "unexpected response" branch runs.
                            request = DirectCast(System.Net.WebRequest.Create(userid), HttpWebRequest)
                            request.UserAgent = _userAgent
                            request.Method = "GET"
                            request.Accept = "*/*"

                            request.Headers.Add("Cookie: iphone-bbuserid=" & _tvcuser & "; iphone-bbpassword=" & _tvcpwd & "; PHPSESSID=" & _tvcsession & "; SERVERID=" & _tvcserver & ";")
                            Dim origResponse As System.Net.HttpWebResponse
                            Dim origstreamReader As System.IO.StreamReader
                            origResponse = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)

                            origstreamReader = New System.IO.StreamReader(origResponse.GetResponseStream())
                            resp = origstreamReader.ReadToEnd()

                            origstreamReader.Close()
                            origResponse.Close()
                        Catch ex As Exception
                            If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] ERROR: " & ex.ToString())
                        End Try

                        If resp.IndexOf("media_") > -1 Then
                            Dim _startFileIndex As Integer
                            Dim _mediaseq As String = "1"
                            If resp.IndexOf("MEDIA-SEQUENCE:") > -1 Then
                                ' Skips the 15 characters of "MEDIA-SEQUENCE:" and keeps text up
                                ' to the next "#". With line breaks removed,
                                ' "MEDIA-SEQUENCE:1234\n#EXTINF" gives "1234". When the tag is
                                ' absent, the start number defaults to "1".
                                _mediaseq = resp.Substring(resp.IndexOf("MEDIA-SEQUENCE:") + 15).Replace(vbCr, "").Replace(vbLf, "")
                                _mediaseq = _mediaseq.Substring(0, _mediaseq.IndexOf("#"))
                            End If
                            ' Takes the first segment name from "media_" up to the next "#", such
                            ' as "media_1234.ts". This is the template for every generated URL.
                            Dim _resolution As String = resp.Substring(resp.IndexOf("media_")).Replace(vbCr, "").Replace(vbLf, "")
                            If _resolution.IndexOf("#") > -1 Then
                                _resolution = _resolution.Substring(0, _resolution.IndexOf("#"))
                            End If

                            ' A non-numeric sequence value throws here and ends the run through
                            ' the outer catch.
                            _startFileIndex = Integer.Parse(_mediaseq)
                            Dim myArray As ArrayList = New ArrayList()
                            ' The range is inclusive, so 361 URLs are built. For start 1234,
                            ' "media_1234.ts" is rewritten to media_1234 through media_1595, each
                            ' prefixed with base. Each entry ends with vbCrLf.
                            For i As Integer = _startFileIndex To _startFileIndex + 360
                                myArray.Add(base & _resolution.Replace("media_" & _mediaseq, "media_" & i) & vbCrLf)
                            Next
                            If System.IO.Directory.Exists(_downloadPath) And myArray.Count > 0 Then
                                If _debugMode Then writeBufferLog(vbCrLf & "[" & System.DateTime.Now.ToString & "] connection successful [" & myArray(0).ToString() & "] (" & myArray.Count & ")" & vbCrLf)
                                Dim failCount As Integer = 0
                                Dim available As Long = 0
                                Dim total As Long = 0

                                Dim bytestoread As Integer
                                Dim totalbytesread As Integer
                                Dim bytesread As Integer

                                For i As Integer = 0 To myArray.Count - 1
                                    If (terminate = True) Then
                                        Exit For
                                    End If
                                    available = 0
                                    total = 0
                                    OpenFileDialogEx.MemoryStatus.GetStorageInfo(_downloadPath, available, total)
                                    ' Stops before the next segment when the total storage
                                    ' reported for _downloadPath is under 100 × 1024 × 1024 =
                                    ' 104,857,600 bytes. This applies only when _parentName
                                    ' contains "PPC", so other parents skip the check.
                                    If (total < 100 * 1024 * 1024 And _parentName.IndexOf("PPC") > -1) Then
                                        If _debugMode Then writeBufferLog(vbCrLf & "[" & System.DateTime.Now.ToString & "] insufficient memory (" & total & ")" & vbCrLf)
                                        Exit For
                                    End If
                                    Try
                                        request = DirectCast(System.Net.WebRequest.Create(myArray(i).ToString()), HttpWebRequest)
                                        ' With redirects disabled, a 3xx reply arrives as a non-OK
                                        ' status and takes the retry branch rather than being
                                        ' followed.
                                        request.AllowAutoRedirect = False
                                        request.UserAgent = _userAgent
                                        response = DirectCast(request.GetResponse(), HttpWebResponse)

                                        If response.StatusCode = HttpStatusCode.OK Then
                                            responseStream = response.GetResponseStream()
                                            If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] " & myArray(i).ToString())
                                            ' A VB array declared with upper bound 1000000 has
                                            ' 1,000,001 bytes. bytestoread never shrinks, so the
                                            ' loop ends only when Read returns 0 or terminate is
                                            ' set.
                                            Dim buff(1000000) As Byte
                                            ' The whole segment is collected in memory first. The
                                            ' output file is opened only after a complete read, so
                                            ' an aborted segment leaves no partial data on disk.
                                            Dim segment As New System.IO.MemoryStream()
                                            bytestoread = buff.Length
                                            totalbytesread = 0
                                            While bytestoread > 0
                                                bytesread = responseStream.Read(buff, 0, bytestoread)
                                                If bytesread = 0 Then Exit While
                                                totalbytesread += bytesread
                                                segment.Write(buff, 0, bytesread)
                                                If (terminate = True) Then
                                                    GoTo ENDOFCYCLE
                                                End If
                                            End While
                                            If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] " & totalbytesread & " bytes written")
                                            ' Opens the file in Append mode, so segments are
                                            ' joined in order into a single <channel
                                            ' lowercased>.mps file. A later run keeps adding to
                                            ' any file left by an earlier one.
                                            objWriter = New System.IO.FileStream(_downloadPath & "\" & _channel.ToLower() & ".mps", System.IO.FileMode.Append, System.IO.FileAccess.Write)
                                            segment.WriteTo(objWriter)
                                            responseStream.Close()
                                            response.Close()
                                            objWriter.Close()
                                            ' The counter tracks consecutive failures only. Each
                                            ' successful segment resets it, so 20 retries are
                                            ' allowed per segment rather than per run.
                                            failCount = 0
                                        Else
                                            response.Close()
                                            If failCount < 20 Then
                                                failCount += 1
                                                System.Threading.Thread.Sleep(1000)
                                                ' Decrementing i makes the For loop retry the same
                                                ' URL after a one-second pause. The 21st consecutive
                                                ' failure ends the download.
                                                i -= 1
                                            Else
                                                Exit For
                                            End If
                                        End If

                                    Catch ex As Exception
                                        If responseStream IsNot Nothing Then responseStream.Close()
                                        If response IsNot Nothing Then response.Close()
                                        If objWriter IsNot Nothing Then objWriter.Close()
                                        If failCount < 20 Then
                                            failCount += 1
                                            System.Threading.Thread.Sleep(1000)
                                            ' Same retry rule as a non-OK status, after closing
                                            ' whatever the failed attempt opened. The full error
                                            ' is logged only when retries run out.
                                            i -= 1
                                        Else
                                            If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] ERROR: " & ex.ToString() & vbCrLf & vbCrLf & myArray(i).ToString())
                                            Exit For
                                        End If
                                    End Try
                                Next
' Target of the GoTo used when terminate is set mid-read. It skips the write and the remaining
' segments, so execution continues at the final "terminated" log line.
ENDOFCYCLE:
                            Else
                                If _debugMode And myArray.Count = 0 Then writeBufferLog(vbCrLf & "[" & System.DateTime.Now.ToString & "] ERROR: failed to retrieve media stream" & vbCrLf)
                            End If

                        Else
                            ' The playlist request returned nothing usable. Logging the URL and
                            ' body shows what the server sent instead.
                            If _debugMode Then writeBufferLog(vbCrLf & "[" & System.DateTime.Now.ToString & "] unexpected response")
                            If _debugMode Then writeBufferLog(userid & vbCrLf & resp & vbCrLf)
                        End If
                    Else

                        If _debugMode Then writeBufferLog(vbCrLf & "[" & System.DateTime.Now.ToString & "] invalid response")
                        If _debugMode Then writeBufferLog(userid & vbCrLf & resp & vbCrLf)
                    End If
                End If
            End If
            ' Also logged after a terminate request or a storage stop, because both leave through
            ' the normal path.
            If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] BufferThread terminated")
        Catch ex As Exception
            ' Includes the last response body in the log, which is useful when a Substring or
            ' Parse on server text throws.
            If _debugMode Then writeBufferLog("[" & System.DateTime.Now.ToString & "] ERROR:" & vbCrLf & ex.ToString() & vbCrLf & vbCrLf & "myhtml = [" & resp & "]")
        Finally
            ' Closes any request objects still referenced whichever way the method ended. Each one
            ' is checked for Nothing because an early failure may have left it unassigned.
            If responseStream IsNot Nothing Then
                responseStream.Close()
            End If
            If response IsNot Nothing Then
                response.Close()
            End If
            If objWriter IsNot Nothing Then
                objWriter.Close()
            End If
        End Try
    End Sub
End Class

''' <summary>
''' A plain container of settings whose fields start at default values. It has no methods, so
''' reading, storing or checking these values is up to the code that assigns them.
''' </summary>
Public Class optionSettings
    Friend debugmode As Boolean = False
    Friend registrationKey As String = ""
    Friend playerPref As String = "custom"
    Friend shellexecute As Boolean = False
    Friend cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend cmdlineArgs As String = "%link%"
    ''' <summary>
    ''' "3g" and "wifi" are the same strings BufferThread.execThread compares its quality argument
    ''' against when choosing an RTSP link.
    ''' </summary>
    Friend defaultStream As String = "3g"
    Friend defaultStreamServer As String = "wifi"
    Friend defaultStreamDTV As String = "hd"
    Friend thumbQuality As String = "86_48"
    Friend defaultView As String = "iplayer_tv"
    Friend loadNowNext As Boolean = True
    Friend fontSize As String = "normal"
    Friend labelSpacing As String = "normal"
    Friend autoUpdate As Boolean = True
    Friend touchFlo As Boolean = True
    ''' <summary>
    ''' The default is 5. Nothing in this class limits the range.
    ''' </summary>
    Friend itvPlayerMax As Integer = 5
    Friend showBBCLiveTV As Boolean = True
    Friend streamSetting As String = "direct"
    Friend streamVLC As Boolean = False
    Friend mandatoryOnly As Boolean = False
    Friend serverpublicIP As String = ""
    Friend serverprivateIP As String = ""
    Friend streamingCodec As String = "H264"
    ''' <summary>
    ''' Holds the default port numbers only. This class does not check that they are in range.
    ''' </summary>
    Friend streamingPort As Integer = 8080
    Friend telnetPort As Integer = 21
    Friend telnetPwd As String = ""

    ''' <summary>
    ''' Each media category below has its own player path, argument template and stream setting,
    ''' using the same defaults as the general cmdline, cmdlineArgs and streamSetting fields, except
    ''' the rtmp stream setting.
    ''' </summary>
    Friend bbc_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend bbc_cmdlineArgs As String = "%link%"
    Friend bbc_streamSetting As String = "direct"

    Friend youtube_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend youtube_cmdlineArgs As String = "%link%"
    Friend youtube_streamSetting As String = "direct"

    Friend rtmp_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend rtmp_cmdlineArgs As String = "%link%"
    ''' <summary>
    ''' This is the only category whose stream setting defaults to "myplayer" rather than "direct".
    ''' </summary>
    Friend rtmp_streamSetting As String = "myplayer"

    Friend tv_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend tv_cmdlineArgs As String = "%link%"
    Friend tv_streamSetting As String = "direct"

    Friend radio_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend radio_cmdlineArgs As String = "%link%"
    Friend radio_streamSetting As String = "direct"

    Friend download_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend download_cmdlineArgs As String = "%link%"
    Friend download_streamSetting As String = "direct"

    ''' <summary>
    ''' The Flash category defaults to a different executable path from the other categories, and it
    ''' alone has the extra flash_swf size field.
    ''' </summary>
    Friend flash_cmdline As String = "\Program Files\Adobe\Flashlite\appzone.exe"
    Friend flash_cmdlineArgs As String = "%link%"
    Friend flash_streamSetting As String = "direct"
    Friend flash_swf As String = "180_240"

    ''' <summary>
    ''' A relative default with no drive or leading backslash. Code that builds full paths from it
    ''' must add the root itself.
    ''' </summary>
    Friend downloadPath As String = "Downloads"
    Friend resumeDownloadOnStart As Boolean = False
    Friend resumeNextOnCompletion As Boolean = False
    Friend autoReconnect As Boolean = False
    Friend keepAlive As Boolean = False

    Friend librarySortOrder As String = "date"

    Friend spotifyUser As String = ""
    Friend spotifyPwd As String = ""
    Friend showAlbumCovers As Boolean = False
    Friend maxSpotifyResults As Integer = 10

    ''' <summary>
    ''' Every note_ flag defaults to False. Nothing in this class reads or sets them.
    ''' </summary>
    Friend note_globalTV As Boolean = False
    Friend note_commError As Boolean = False
    Friend note_iPlayerDownloadLocal As Boolean = False
    Friend note_iPlayerDownloadServer As Boolean = False
    Friend note_EPLHighlights As Boolean = False
    Friend note_GPRSUsage As Boolean = False
    Friend note_digitalTV As Boolean = False
End Class
