Imports System.Threading
Imports System.IO
Imports System.Net

''' <summary>
''' Resolves a live channel's stream address and then appends its media segments to a local file.
''' Callers set it up with initThread, run execThread, and read rtspStream afterwards; set terminate
''' to stop a running download.
''' </summary>
Friend Class BufferThread

    ''' <summary>
    ''' Checked before each segment and after each chunk read in execThread. Setting it True from
    ''' another thread ends the download, and the bytes already appended stay in the file.
    ''' </summary>
    Friend terminate As Boolean = False
    Private _parentName As String = ""
    Private _debugMode As Boolean = False
    ''' <summary>
    ''' Defaults to True. While True, debug logging writes only status and timing lines, and leaves
    ''' out user names, URLs, response bodies and segment addresses.
    ''' </summary>
    Private _debugPublic As Boolean = True
    Private _deviceGuid As String = ""
    Private _downloadPath As String = ""
    Private _iphoneAgent As String = ""
    Private _androidAgent As String = ""
    Private _tvcuser As String = ""
    Private _tvcpwd As String = ""
    Private _iphoneauthkey As String = ""
    Private _tvcsession As String = ""
    Private _tvcserver As String = ""
    Private _ipadserver As String = ""
    Private _ipadauthkey As String = ""
    Private _channel As String = ""
    Private _sourceURL As String = ""
    Private _quality As String = ""
    ''' <summary>
    ''' The direct address lookup in execThread only runs when this is above zero.
    ''' </summary>
    Private _channelNum As Integer = 1

    ''' <summary>
    ''' The result of execThread. It is cleared at the start of each run and holds the chosen RTSP
    ''' address, or stays empty when the playlist download path is taken instead.
    ''' </summary>
    Friend rtspStream As String = ""

    ''' <summary>
    ''' Copies every setting into the fields as given, with no checks. It must run before
    ''' execThread, because an empty download path or source URL makes execThread skip all network
    ''' work.
    ''' </summary>
    Friend Sub initThread(ByVal parentName As String, _
                          ByVal debugMode As Boolean, ByVal debugPublic As Boolean, _
                          ByVal deviceGuid As String, ByVal downloadPath As String, _
                          ByVal iphoneAgent As String, ByVal androidAgent As String, _
                          ByVal tvcuser As String, ByVal tvcpwd As String, _
                          ByVal iphoneauthkey As String, ByVal tvcsession As String, ByVal tvcserver As String, _
                          ByVal ipadserver As String, ByVal ipadauthkey As String, _
                          ByVal channel As String, ByVal sourceURL As String, ByVal quality As String, ByVal channelNum As Integer)

        _parentName = parentName
        _debugMode = debugMode
        _debugPublic = debugPublic
        _deviceGuid = deviceGuid
        _downloadPath = downloadPath
        _iphoneAgent = iphoneAgent
        _androidAgent = androidAgent
        _tvcuser = tvcuser
        _tvcpwd = tvcpwd
        _iphoneauthkey = iphoneauthkey
        _tvcsession = tvcsession
        _tvcserver = tvcserver
        _ipadserver = ipadserver
        _ipadauthkey = ipadauthkey
        _channel = channel
        _sourceURL = sourceURL
        _quality = quality
        _channelNum = channelNum

    End Sub

    ''' <summary>
    ''' Appends one line to ts_log.txt in the download folder, opening and closing the file on each
    ''' call. When the folder does not exist it writes nothing, and any IO error is swallowed so a
    ''' logging failure never stops a download.
    ''' </summary>
    Private Sub writeBufferLog(ByVal logtxt As String)

        Dim SW As StreamWriter = Nothing
        Try
            If (Directory.Exists(_downloadPath)) Then
                SW = New StreamWriter(_downloadPath + "\ts_log.txt", True)
                SW.Write(logtxt + vbCrLf)
            End If
        Catch ex As Exception
        Finally
            ' Closing in Finally releases the file even when Write throws, so the next call can
            ' open it again.
            If (SW IsNot Nothing) Then
                SW.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Maps one digit character to a fixed letter from the table below. Any other character returns
    ''' an empty string, so that character drops out of the caller's output.
    ''' </summary>
    Private Function digitToChar(ByVal digit As String) As String

        Dim myChar As String = ""
        Select Case digit
            Case "0"
                myChar = "q"
            Case "1"
                myChar = "X"
            Case "2"
                myChar = "m"
            Case "3"
                myChar = "g"
            Case "4"
                myChar = "e"
            Case "5"
                myChar = "P"
            Case "6"
                myChar = "o"
            Case "7"
                myChar = "w"
            Case "8"
                myChar = "t"
            Case "9"
                myChar = "Y"
        End Select

        Return myChar

    End Function

    ''' <summary>
    ''' Rebuilds an RTSP address as an HTTP query. Each host digit goes through digitToChar and each
    ''' dot becomes a random number, so two calls on the same input give different src values. The
    ''' userID is reversed, the accessKey is copied unchanged, and a low-quality marker is appended
    ''' to the channel. For example, host "1.2" becomes the letter for 1, then something like 42,
    ''' then the letter for 2.
    ''' </summary>
    Private Function encryptRTSP(ByVal stream As String) As String

        Try
            'translate to temp rtsp stream
            Dim ranObj As New Random
            stream = stream.Replace("rtsp://", "")
            ' Needs a "/" after the scheme. Without one, IndexOf gives -1, Substring throws, and
            ' the Catch returns the stream with only the scheme removed.
            Dim ip_old As String = stream.Substring(0, stream.IndexOf("/"))
            Dim ip_temp As String = ""
            For i = 0 To ip_old.Length - 1
                If ip_old(i) = "." Then
                    ' Random.Next is never negative, so Mod 99 gives 0 to 98, written as one or
                    ' two digits.
                    ip_temp &= ranObj.Next Mod 99
                Else
                    ip_temp &= digitToChar(ip_old(i))
                End If
            Next
            ' Replace swaps every occurrence of the host text anywhere in the stream, not only the
            ' first one.
            stream = stream.Replace(ip_old, ip_temp)

            'strip userID and accessKey from temp rtsp stream
            'change userID to reverse
            Dim userID As String = ""
            Dim userID_r As String = ""
            Dim accessKey As String = ""
            If (stream.IndexOf("userID=") > -1) Then
                ' Adding 7 skips past "userID=". The value must be followed by "&", otherwise
                ' Substring(0, -1) throws and the Catch returns the partly rewritten stream.
                userID = stream.Substring(stream.IndexOf("userID=") + 7)
                userID = userID.Substring(0, userID.IndexOf("&"))
                For i = userID.Length - 1 To 0 Step -1
                    userID_r &= userID(i)
                Next
            End If
            If (stream.IndexOf("accessKey=") > -1) Then
                ' Adding 10 skips past "accessKey="; the same trailing "&" is required.
                accessKey = stream.Substring(stream.IndexOf("accessKey=") + 10)
                accessKey = accessKey.Substring(0, accessKey.IndexOf("&"))
            End If

            Dim isLow As Boolean = False
            If (stream.IndexOf("_low.sdp") > -1) Then
                isLow = True
            End If

            ' The rest of the original path is discarded; only the rewritten host, the device id,
            ' the channel and the extracted values are kept.
            stream = "http://203.0.113.10/php/stream_test.php?devId=" & _deviceGuid & "&src=" & ip_temp & "&chan=" & _channel

            If (isLow) Then
                stream &= "_low"
            End If
            ' The hash is accessKey, a hyphen, then the reversed userID. When both parameters are
            ' missing it is just "-".
            stream &= "&hash=" & accessKey & "-" & userID_r

        Catch ex As Exception
        End Try

        ' After an exception this returns whatever the stream held when the failure happened.
        Return stream

    End Function

    ''' <summary>
    ''' Runs three stages in order. First, for 3g or wifi quality, two GETs with different quality
    ''' cookies are scanned for 240p and 160p RTSP addresses. If none is found, a two-step redirect
    ''' chain with the iPhone agent fetches a page. If there is still no RTSP address, that page
    ''' leads to an HLS playlist whose numbered segments are downloaded one by one and appended to a
    ''' file. It blocks until the download ends, fails or is terminated.
    ''' </summary>
    Friend Sub execThread()

        Dim myRequest As HttpWebRequest = Nothing
        Dim myResponse As HttpWebResponse = Nothing
        Dim myStream As Stream = Nothing
        Dim output As FileStream = Nothing
        Dim myurl As String = ""
        Dim myhtml As String = ""
        Dim mySR As StreamReader = Nothing
        Try

            ' Clearing this first keeps an earlier run's address from being read as this run's
            ' result.
            rtspStream = ""
            If (_debugMode) Then
                writeBufferLog("[" + DateTime.Now.ToString + "] BufferThread started")
            End If

            ' Without an existing folder and a source URL, the only output is the started and
            ' terminated log lines.
            If (Directory.Exists(_downloadPath) And _sourceURL <> "") Then

                Dim highstream_240p As String = ""
                Dim lowstream_160p As String = ""

                If (_debugMode) Then
                    writeBufferLog("[" + DateTime.Now.ToString + "] attempting direct connnection ...")
                    ' Secrets are still masked here: each one is logged as "****" when set and as
                    ' empty when not, while the user name and server names are printed as they
                    ' are.
                    If (Not _debugPublic) Then
                        'username and password
                        writeBufferLog("user [" + _tvcuser + "] pwd [" + If(_tvcpwd <> "", "****", "") + "]")
                        'iphone auth key
                        writeBufferLog("iphoneauth [" + If(_iphoneauthkey <> "", "****", "") + "]")
                        'tvcatchup server & web session
                        writeBufferLog("session [" + If(_tvcsession <> "", "****", "") + "] server [" + _tvcserver + "]")
                        'ipad auth key & server
                        writeBufferLog("ipadauth [" + If(_ipadauthkey <> "", "****", "") + "] ipadserver [" + _ipadserver + "]")
                        writeBufferLog("")
                        'quality and channel number
                        writeBufferLog("quality [" & _quality & "] channelNum [" & _channelNum & "]")
                    End If
                End If

                ' Headers.Add(String) takes a "name: value" line, so the whole Cookie header,
                ' including its prefix, is built as one string. The trailing quality=wifi is later
                ' swapped to mobile for the second request.
                Dim myheader As String = "Cookie: SERVERID=" + _tvcserver
                If (_tvcsession <> "") Then
                    myheader &= "; PHPSESSID=" & _tvcsession
                End If
                If (_tvcuser <> "") Then
                    myheader &= "; bb_userid=" & _tvcuser & "; bb_password=" & _tvcpwd
                End If
                If (_ipadauthkey <> "") Then
                    myheader &= "; user=" & _ipadauthkey
                End If
                myheader &= "; quality=wifi"
                Try
                    ' Because of the And, a zero or negative channel number skips the direct
                    ' lookup and goes straight to the fallback.
                    If (_quality = "3g" Or _quality = "wifi") And _channelNum > 0 Then

                        myurl = _sourceURL.Replace("?c=", "?chan=").Replace("&quality=unknown", "")
                        myurl = myurl.Replace("84.234.16.45", "m.tvcatchup.com")
                        If (_debugMode And Not _debugPublic) Then
                            writeBufferLog("myurl: <" + myurl + ">")
                        End If
                        myRequest = WebRequest.Create(myurl)
                        myRequest.UserAgent = _androidAgent
                        myRequest.Method = "GET"
                        myRequest.Accept = "*/*"
                        myRequest.Headers.Add(myheader)
                        ' With redirects turned off, the Location header of this response can be
                        ' read. It is wrapped in "[location: ...]" and put in front of the
                        ' accumulated text, so the address search below also covers it.
                        myRequest.AllowAutoRedirect = False
                        myResponse = myRequest.GetResponse()
                        myhtml = "[location: " + myResponse.GetResponseHeader("Location").ToString + "] " + myhtml
                        mySR = New StreamReader(myResponse.GetResponseStream())
                        myhtml &= mySR.ReadToEnd()
                        mySR.Close()
                        myResponse.Close()

                        If (myhtml.IndexOf("_240p") > -1) Then
                            highstream_240p = myhtml
                            highstream_240p = highstream_240p.Substring(0, highstream_240p.IndexOf("_240p"))
                            highstream_240p = highstream_240p.Substring(highstream_240p.LastIndexOf("rtsp://"))
                            highstream_240p = myhtml.Substring(myhtml.LastIndexOf(highstream_240p & "_240p"))
                            highstream_240p = highstream_240p.Substring(0, highstream_240p.IndexOf("]"))
                            If (_debugMode And Not _debugPublic) Then
                                writeBufferLog(vbCrLf + "highstream (" + "240p" + "): [" + highstream_240p + "]")
                            End If
                        End If

                        myRequest = WebRequest.Create(myurl)
                        myRequest.UserAgent = _androidAgent
                        myRequest.Method = "GET"
                        myRequest.Accept = "*/*"
                        ' The same request with the mobile quality cookie, to get the 160p
                        ' address.
                        myRequest.Headers.Add(myheader.Replace("quality=wifi", "quality=mobile"))
                        myRequest.AllowAutoRedirect = False
                        myResponse = myRequest.GetResponse()
                        ' myhtml still holds the first response, so the 160p search runs over both
                        ' responses together.
                        myhtml = "[location: " + myResponse.GetResponseHeader("Location").ToString + "] " + myhtml
                        mySR = New StreamReader(myResponse.GetResponseStream())
                        myhtml &= mySR.ReadToEnd()
                        mySR.Close()
                        myResponse.Close()

                        If (myhtml.IndexOf("_160p") > -1) Then
                            lowstream_160p = myhtml
                            lowstream_160p = lowstream_160p.Substring(0, lowstream_160p.IndexOf("_160p"))
                            lowstream_160p = lowstream_160p.Substring(lowstream_160p.LastIndexOf("rtsp://"))
                            lowstream_160p = myhtml.Substring(myhtml.LastIndexOf(lowstream_160p & "_160p"))
                            lowstream_160p = lowstream_160p.Substring(0, lowstream_160p.IndexOf("]"))
                            If (_debugMode And Not _debugPublic) Then
                                writeBufferLog(vbCrLf + "lowstream (" + "160p" + "): [" + lowstream_160p + "]")
                            End If
                        End If

                        ' Cases: wifi uses 240p when found and otherwise 160p. 3g uses 160p when
                        ' it was found and otherwise 240p. When neither was found, rtspStream
                        ' stays empty.
                        If (highstream_240p <> "" And
                            (_quality <> "3g" Or lowstream_160p = "")) Then
                            rtspStream = highstream_240p
                        Else
                            rtspStream = lowstream_160p
                        End If

                    End If

                    ' Replaces the literal host word with a fixed escaped form; an empty string is
                    ' left as it is.
                    rtspStream = rtspStream.Replace("tvcatchup", "%74%76%63%61%74%63%68%75%70")

                    ' The fallback runs when the direct lookup was skipped or found nothing. The
                    ' body of its second response becomes myhtml for the playlist stage.
                    If (rtspStream = "") Then

                        myurl = _sourceURL.Replace("?c=", "?chan=").Replace("&quality=unknown", "")
                        If (_iphoneauthkey <> "") Then
                            ' The auth key is sent as c. This does not clash with the channel,
                            ' because the original ?c= was renamed to ?chan= just above.
                            myurl &= "&c=" & _iphoneauthkey
                        End If
                        myRequest = WebRequest.Create(myurl)
                        myRequest.UserAgent = _iphoneAgent
                        myRequest.Method = "GET"
                        myRequest.Accept = "*/*"
                        myRequest.Headers.Add(myheader)
                        myRequest.AllowAutoRedirect = False
                        If (_debugMode And Not _debugPublic) Then
                            writeBufferLog("myurl: [" + myurl + "]")
                        End If
                        myResponse = myRequest.GetResponse()
                        mySR = New StreamReader(myResponse.GetResponseStream())
                        myhtml = mySR.ReadToEnd()
                        mySR.Close()

                        'Now follow the set of responses
                        myurl = myResponse.Headers("Location").ToString
                        ' The Location value is read before the response is closed. The next
                        ' request follows it by hand, because automatic redirects are off.
                        myResponse.Close()
                        myurl = myurl.Replace("tvcatchup", "%74%76%63%61%74%63%68%75%70")
                        myRequest = WebRequest.Create(myurl)
                        myRequest.UserAgent = _iphoneAgent
                        myRequest.Method = "GET"
                        myRequest.Accept = "*/*"
                        myRequest.Headers.Add(myheader)
                        myRequest.AllowAutoRedirect = False
                        If (_debugMode And Not _debugPublic) Then
                            writeBufferLog("myurl: [" + myurl + "]")
                        End If
                        myResponse = myRequest.GetResponse()
                        mySR = New StreamReader(myResponse.GetResponseStream())
                        myhtml = mySR.ReadToEnd()
                        mySR.Close()
                        myResponse.Close()
                    End If

                Catch ex As Exception
                    ' Failures in the lookup stages are logged only in private debug mode.
                    ' Execution then continues with whatever rtspStream and myhtml hold.
                    If (_debugMode And Not _debugPublic) Then
                        writeBufferLog("ERROR: " + ex.ToString)
                    End If
                End Try
                If (_debugMode And Not _debugPublic) Then
                    writeBufferLog(vbCrLf + "rtspStream: [" + rtspStream + "]")
                End If

                ' When an RTSP address was found, the playlist stage is skipped and the address is
                ' left in rtspStream.
                If (rtspStream = "") Then

                    ' The text must contain the fixed URL prefix searched for below, plus a
                    ' playlist or device marker. Otherwise the run ends with "invalid response".
                    If (myhtml.IndexOf("http://84") > -1 And
                        (myhtml.IndexOf("playlist.m3u8") > -1 Or
                         myhtml.IndexOf("device=mobile") > -1 Or
                         myhtml.IndexOf("device=ipad") > -1)) Then

                        Dim retry As Integer = 0
                        Dim listfirst As String = ""
                        ' Runs at most twice: one request, plus one retry when the reply is
                        ' another link instead of a playlist. Any exception ends the loop.
                        While 0 = 0
                            ' Takes everything from the first matching URL to the end of the text
                            ' as one line. When "device=iphone" is present, the URL is cut just
                            ' after it; 13 is the length of that marker.
                            myurl = myhtml.Substring(myhtml.IndexOf("http://84")).Replace(vbCr, "").Replace(vbLf, "")
                            If (myurl.IndexOf("device=iphone") > -1) Then
                                myurl = myurl.Substring(0, myurl.IndexOf("device=iphone") + 13)
                            End If
                            myurl = myurl.Replace("tvcatchup", "%74%76%63%61%74%63%68%75%70")

                            listfirst = myurl
                            If (myhtml.IndexOf("playlist.m3u8") > -1) Then
                                listfirst = listfirst.Substring(0, listfirst.IndexOf("playlist.m3u8"))
                            ElseIf (listfirst.IndexOf("device=mobile") > -1) Then
                                listfirst = listfirst.Substring(0, listfirst.IndexOf("device=mobile"))
                            ElseIf (listfirst.IndexOf("device=ipad") > -1) Then
                                listfirst = listfirst.Substring(0, listfirst.IndexOf("device=ipad"))
                            End If

                            If (_debugMode And Not _debugPublic) Then
                                writeBufferLog("[" + DateTime.Now.ToString + "] requesting [" + myurl + "] ...")
                            End If
                            ' Cleared so that a failed request leaves no old text for the "media_"
                            ' check below.
                            myhtml = ""
                            Try
                                If (_channelNum < 0) Then _channelNum *= -1

                                myRequest = WebRequest.Create(myurl)
                                myRequest.UserAgent = _iphoneAgent
                                myRequest.Method = "GET"
                                myRequest.Accept = "*/*"
                                myRequest.Headers.Add(myheader)
                                If (_debugMode And Not _debugPublic) Then
                                    writeBufferLog("media_url: [" + myurl + "]")
                                End If

                                myResponse = myRequest.GetResponse()
                                mySR = New StreamReader(myResponse.GetResponseStream())
                                myhtml = mySR.ReadToEnd()
                                mySR.Close()
                                myResponse.Close()

                                'retry once if non playlist is returned
                                If (myhtml.IndexOf("media_") = -1 And myhtml.IndexOf("http://84") > -1 And retry = 0) Then
                                    retry += 1
                                    If (_debugMode) Then
                                        writeBufferLog("<<retrying>>")
                                    End If
                                    Continue While
                                End If

                                Exit While
                            Catch ex As Exception
                                Exit While
                            End Try

                        End While

                        If myhtml.IndexOf("media_") > -1 Then

                            Dim mediaSeq As String = "1"
                            If (myhtml.IndexOf("MEDIA-SEQUENCE:") > -1) Then
                                ' Adding 15 skips past "MEDIA-SEQUENCE:". Line breaks are removed,
                                ' so the number runs up to the next tag. For example,
                                ' "MEDIA-SEQUENCE:812\n#EXTINF" gives "812". Without the tag, the
                                ' sequence defaults to "1".
                                mediaSeq = myhtml.Substring(myhtml.IndexOf("MEDIA-SEQUENCE:") + 15).Replace(vbCr, "").Replace(vbLf, "")
                                mediaSeq = mediaSeq.Substring(0, mediaSeq.IndexOf("#"))
                            End If

                            ' The first segment entry, up to the next "#" tag, for example
                            ' "media_812.ts".
                            Dim mediaLine As String = myhtml.Substring(myhtml.IndexOf("media_")).Replace(vbCr, "").Replace(vbLf, "")
                            If (mediaLine.IndexOf("#") > -1) Then
                                mediaLine = mediaLine.Substring(0, mediaLine.IndexOf("#"))
                            End If

                            ' Integer.Parse throws on text that is not a number; the outer Catch
                            ' logs it.
                            Dim seq As Integer = Integer.Parse(mediaSeq)

                            'build the urls of the current and the next 360 segments
                            Dim myArr As New ArrayList
                            ' The range is inclusive, so it builds 361 URLs. With seq 812 they run
                            ' from media_812 to media_1172. The substitution assumes the first
                            ' entry's number equals the media sequence.
                            For i = seq To seq + 360
                                myArr.Add(listfirst + mediaLine.Replace("media_" + mediaSeq, "media_" + i.ToString) + vbCrLf)
                            Next

                            If (Directory.Exists(_downloadPath) And myArr.Count > 0) Then

                                Dim mymsg As String = vbCrLf + "[" + DateTime.Now.ToString + "] connection successful"
                                If (Not _debugPublic) Then
                                    mymsg &= " [" + myArr(0).ToString + "] (" + myArr.Count.ToString + ")" + vbCrLf
                                End If
                                If (_debugMode) Then
                                    writeBufferLog(mymsg)
                                End If

                                ' Counts consecutive failures on the current segment. A success
                                ' resets it, and more than 20 failures ends the download.
                                Dim retries As Integer = 0
                                For i = 0 To myArr.Count - 1
                                    If (terminate) Then Exit For

                                    'exit if memory is critical (about 100mb)
                                    Dim TotalNumberOfBytes As Long = 0
                                    Dim FreeBytesAvailable As Long = 0
                                    ' Free space is checked before every segment. 104857600 bytes
                                    ' is 100 MiB, and the limit applies only when the parent name
                                    ' contains "PPC".
                                    OFDlg.OpenFileDialogEx.MemoryStatus.GetStorageInfo(_downloadPath, TotalNumberOfBytes, FreeBytesAvailable)
                                    If (FreeBytesAvailable < 104857600 And _parentName.IndexOf("PPC") > -1) Then
                                        If (_debugMode) Then
                                            writeBufferLog(vbCrLf + "[" + DateTime.Now.ToString + "] insufficient memory (" + FreeBytesAvailable.ToString + ")" + vbCrLf)
                                        End If
                                        Exit For
                                    End If

                                    Try
                                        myRequest = WebRequest.Create(myArr(i).ToString())
                                        myRequest.AllowAutoRedirect = False
                                        myRequest.UserAgent = _iphoneAgent
                                        myResponse = myRequest.GetResponse()
                                        If (myResponse.StatusCode = HttpStatusCode.OK) Then
                                            myStream = myResponse.GetResponseStream()
                                            If (_debugMode And Not _debugPublic) Then
                                                writeBufferLog("[" + DateTime.Now.ToString + "] " + myArr(i).ToString)
                                            End If

                                            ' VB array bounds are inclusive, so this buffer holds
                                            ' 1,000,001 bytes. Reads are gathered into a
                                            ' MemoryStream until Read returns 0, so each whole
                                            ' segment is in memory before it is written.
                                            Dim blog As Byte() = New [Byte](1000000) {}
                                            Dim segment As New MemoryStream()
                                            Dim ibLen As Integer = blog.Length
                                            Dim ibCurPos As Integer = 0
                                            Do While ibLen > 0
                                                Dim ibRead As Integer = myStream.Read(blog, 0, ibLen)
                                                If (ibRead = 0) Then
                                                    Exit Do
                                                End If
                                                ibCurPos += ibRead
                                                segment.Write(blog, 0, ibRead)
                                                If (terminate = True) Then
                                                    ' Leaves both loops at once. The segment that was
                                                    ' being read is not written, and the outer Finally
                                                    ' closes the stream and the response.
                                                    GoTo exitFor
                                                End If
                                            Loop

                                            If (_debugMode) Then
                                                writeBufferLog("[" + DateTime.Now.ToString + "] " + ibCurPos.ToString + " bytes written")
                                            End If
                                            ' Append mode joins every segment onto one file named
                                            ' after the lower-cased channel. Data from an earlier
                                            ' run stays in front of the new data.
                                            output = New FileStream(_downloadPath + "\" + _channel.ToLower + ".mps", FileMode.Append, FileAccess.Write)
                                            segment.WriteTo(output)
                                            myStream.Close()
                                            myResponse.Close()
                                            output.Close()
                                            retries = 0

                                        Else
                                            ' A status other than OK, such as a redirect, since
                                            ' redirects are not followed, waits one second and
                                            ' retries the same segment. The i -= 1 cancels the For
                                            ' step.
                                            myResponse.Close()
                                            If (retries >= 20) Then Exit For
                                            retries += 1
                                            Thread.Sleep(1000)
                                            i -= 1
                                        End If

                                    Catch ex As Exception
                                        ' Closes whatever this attempt opened before it is retried
                                        ' or abandoned.
                                        If (myStream IsNot Nothing) Then
                                            myStream.Close()
                                        End If
                                        If (myResponse IsNot Nothing) Then
                                            myResponse.Close()
                                        End If
                                        If (output IsNot Nothing) Then
                                            output.Close()
                                        End If
                                        If (retries < 20) Then
                                            retries += 1
                                            Thread.Sleep(1000)
                                            i -= 1
                                        Else
                                            ' After more than 20 failures in a row, the error is
                                            ' logged, with the segment URL in private mode, and
                                            ' the download stops.
                                            mymsg = "[" + DateTime.Now.ToString + "] ERROR: " +
                                                    ex.ToString + vbCrLf + vbCrLf
                                            If (Not _debugPublic) Then
                                                mymsg &= myArr(i).ToString
                                            End If
                                            If (_debugMode) Then
                                                writeBufferLog(mymsg)
                                            End If
                                            Exit For
                                        End If
                                    End Try
                                Next
' Target of the terminate jump, which skips the rest of the segment loop.
exitFor:
                            Else
                                If (_debugMode And myArr.Count = 0) Then
                                    writeBufferLog(vbCrLf + "[" + DateTime.Now.ToString + "] ERROR: failed to retrieve media stream" + vbCrLf)
                                End If
                            End If

                        Else
                            ' The playlist stage got a reply that has no segment entries.
                            If (_debugMode) Then
                                writeBufferLog(vbCrLf + "[" + DateTime.Now.ToString + "] unexpected response")
                            End If
                            If (_debugMode And Not _debugPublic) Then
                                writeBufferLog(myurl + vbCrLf + myhtml + vbCrLf)
                            End If
                        End If
                    Else
                        If (_debugMode) Then
                            writeBufferLog(vbCrLf + "[" + DateTime.Now.ToString + "] invalid response")
                        End If
                        If (_debugMode And Not _debugPublic) Then
                            writeBufferLog(myurl + vbCrLf + myhtml + vbCrLf)
                        End If
                    End If

                End If
            End If

            If (_debugMode) Then
                writeBufferLog("[" + DateTime.Now.ToString + "] BufferThread terminated")
            End If

        Catch ex As Exception
            ' Catches failures outside the inner handlers, such as a malformed playlist. In
            ' private mode the last response text is added to the log entry.
            Dim mymsg As String = "[" + DateTime.Now.ToString + "] ERROR:" + vbCrLf +
                        ex.ToString + vbCrLf + vbCrLf
            If (Not _debugPublic) Then
                mymsg &= "myhtml = [" + myhtml + "]"
            End If
            If (_debugMode) Then
                writeBufferLog(mymsg)
            End If

        Finally

            ' Closes whatever the last request left open, including after the terminate jump.
            If (myStream IsNot Nothing) Then
                myStream.Close()
            End If
            If (myResponse IsNot Nothing) Then
                myResponse.Close()
            End If
            If (output IsNot Nothing) Then
                output.Close()
            End If

        End Try

    End Sub

End Class
