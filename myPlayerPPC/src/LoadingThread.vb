''' <summary>
''' Loads one page on a worker thread: fetches the URL, builds the lists parseHTML reads and
''' fetches their pictures into the form's imageCache/imageURLs, then raises LoadComplete. A page
''' that cannot be fetched comes back empty, which loadComplete shows as "[ Retry Connection ]";
''' any other failure raises ErrorMessage. Once terminate is set nothing more is raised.
''' </summary>
Friend Class LoadingThread
    Friend terminate As Boolean = False
    Private _parent As myPlayerPPC
    Private _baseURL As String = ""
    Private _options As optionSettings = Nothing

    Friend Event LoadComplete(ByVal sender As Object, ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)
    Friend Event ErrorMessage(ByVal sender As Object, ByVal msg As String)

    Friend Sub initThread(ByVal parent As myPlayerPPC, ByVal baseURL As String, ByVal options As optionSettings)
        _parent = parent
        _baseURL = baseURL
        _options = options
    End Sub

    Friend Sub execThread()
        Dim reader As StreamReader = Nothing
        Dim myhtml As String = ""
        Dim proginfo As New ArrayList
        Dim imagelist As New ArrayList
        Dim episodelist As New ArrayList
        Try
            Try
                Dim request As HttpWebRequest = WebRequest.Create(_baseURL)
                Dim response As HttpWebResponse = request.GetResponse
                reader = New StreamReader(response.GetResponseStream)
                myhtml = reader.ReadToEnd
                reader.Close()
                response.Close()
            Catch ex As WebException
                myhtml = ""
            End Try

            If myhtml <> "" Then
                readPage(myhtml, proginfo, imagelist, episodelist)
                loadImages(imagelist)
            End If
            If Not terminate Then RaiseEvent LoadComplete(Me, myhtml, proginfo, imagelist, episodelist)
        Catch ex As Exception
            If Not terminate Then RaiseEvent ErrorMessage(Me, ex.ToString)
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the lists in the order parseHTML takes them. Entry 0 of imagelist and episodelist is
    ''' the header logo: the first picture on a line before the first programme row ("" if none);
    ''' on highlights pages, which parseHTML gives two header pictures, entry 1 is the second.
    ''' Then each line that parseHTML draws as a programme row adds its picture (img src, or the
    ''' ItemMediaUrl text) to imagelist, its link (href; a /mobile/iplayer/ link keeps what follows,
    ''' e.g. "episode/b00x1234") to episodelist, and to proginfo the row's title and text, found
    ''' from that line up to the next row, as "&lt;h3&gt;title&lt;/h3&gt;&lt;p&gt;text&lt;/p&gt;".
    ''' </summary>
    Friend Sub readPage(ByVal myhtml As String, ByVal proginfo As ArrayList, ByVal imagelist As ArrayList, ByVal episodelist As ArrayList)
        Dim lines() As String = myhtml.Split(New Char(0) {ChrW(10)})
        Dim rows As New ArrayList
        Dim logos As New ArrayList
        Dim headers As Integer = 1
        If _baseURL.StartsWith(_parent.urlHighlights) Then headers = 2
        Dim foundLine As Boolean = False
        Dim itvCount As Integer = 0
        For n As Integer = 0 To lines.Length - 1
            If isProgrammeRow(lines, n, foundLine, itvCount) Then
                rows.Add(n)
            ElseIf rows.Count = 0 And logos.Count < headers And lines(n).IndexOf("<img") > -1 Then
                logos.Add(getText(lines(n), "src=""", """"))
            End If
        Next

        Do While logos.Count < headers
            logos.Add("")
        Loop
        For Each logo As String In logos
            imagelist.Add(logo)
            episodelist.Add("")
        Next
        For r As Integer = 0 To rows.Count - 1
            Dim first As Integer = rows(r)
            Dim last As Integer = lines.Length - 1
            If r < rows.Count - 1 Then last = CInt(rows(r + 1)) - 1
            Dim row As String = lines(first)
            Dim block As String = String.Join(vbLf, lines, first, last - first + 1)

            Dim image As String
            If row.IndexOf("<ItemMediaUrl>") > -1 Then
                image = getText(row, "<ItemMediaUrl>", "</")
            Else
                image = getText(row, "src=""", """")
            End If
            ' Thumbnails come in the size chosen under Options (saveOptions reloads the page
            ' when it changes), e.g. "..._86_48.jpg" becomes "..._178_100.jpg".
            imagelist.Add(image.Replace("_86_48", "_" & _options.thumbQuality))

            Dim tag As String = getText(block, "href=""", """")
            If tag.IndexOf("/mobile/iplayer/") > -1 Then tag = tag.Substring(tag.IndexOf("/mobile/iplayer/") + 16)
            episodelist.Add(tag)

            Dim info As String = ""
            If block.IndexOf("<h3>") > -1 Then info = "<h3>" & getText(block, "<h3>", "</h3>") & "</h3>"
            If block.IndexOf("<p>") > -1 Then info &= "<p>" & getText(block, "<p>", "</p>") & "</p>"
            proginfo.Add(info)
        Next
    End Sub

    ''' <summary>
    ''' Whether parseHTML draws line n as a programme row. The tests run in parseHTML's order, as
    ''' an earlier one takes the line: end marker, first line of a live page, heading, paging,
    ''' category link, then pictures and ItemMediaUrl lines (up to itvmax). Pictures that
    ''' parseHTML passes over without counting (an audio_rollover line follows on listing pages,
    ''' or BBC live channels while they are hidden) are no rows.
    ''' </summary>
    Private Function isProgrammeRow(ByVal lines() As String, ByVal n As Integer, ByRef foundLine As Boolean, ByRef itvCount As Integer) As Boolean
        Dim line As String = lines(n)
        Dim live As Boolean = _baseURL.IndexOf(_parent.urlLiveTV) > -1 Or _baseURL.IndexOf(_parent.urlLiveRadio) > -1
        If line.IndexOf("<p>&copy; BBC") > -1 Or line.IndexOf("iPlayer Mobile - BBC") > -1 Or (line.IndexOf("</ITVCatchUps>") > -1 And n > lines.Length - 10) Or line.IndexOf("<footer />") > -1 Then
            Return False
        ElseIf live And Not foundLine Then
            foundLine = True
            Return False
        ElseIf (line.IndexOf("</h2>") > -1 And line.IndexOf("Last Played") = -1 And Not live) Or line.IndexOf("<ITVCatchUps>") > -1 Then
            Return False
        ElseIf (line.IndexOf("Next</a>") > -1 Or line.IndexOf("Previous</a>") > -1) And _baseURL.IndexOf("http://www.bbc.co.uk/") > -1 Then
            Return False
        ElseIf line.IndexOf("href=""/mobile/iplayer/categories/") > -1 Or line.IndexOf("href=""/mobile/iplayer/list/") > -1 Or _
                (line.IndexOf("href=""categories/") > -1 And (_baseURL.IndexOf(_parent.urlHighlights) > -1 Or _baseURL.IndexOf(_parent.urlPremLeague) > -1 Or _
                _baseURL.IndexOf(_parent.urlITV) > -1 Or _baseURL.IndexOf(_parent.urlFourOnDemand) > -1 Or _baseURL.IndexOf(_parent.urlFiveOnDemand) > -1 Or _
                _baseURL.IndexOf(_parent.urlMSNVideo) > -1 Or _baseURL.IndexOf(_parent.urlSBS) > -1 Or _baseURL.IndexOf(_parent.urlHulu) > -1 Or _
                _baseURL.IndexOf(_parent.urlLiveHDTV) > -1 Or _baseURL.StartsWith("http://www.todaypda.com/"))) Then
            Return False
        ElseIf line.IndexOf("<img src=") > -1 And (line.IndexOf("images/episode/") > -1 Or _
                (line.IndexOf(".png") > -1 And line.IndexOf("bbc_iplayer.png") = -1 And live) Or _
                _baseURL.StartsWith(_parent.urlHighlights) Or _baseURL.StartsWith(_parent.urlPremLeague) Or _baseURL.StartsWith(_parent.urlFourOnDemand) Or _
                _baseURL.StartsWith(_parent.urlFiveOnDemand) Or _baseURL.StartsWith(_parent.urlMSNVideo) Or _baseURL.StartsWith(_parent.urlHulu) Or _
                _baseURL.StartsWith(_parent.urlSpotify) Or _baseURL.StartsWith(_parent.urlSBS) Or _baseURL.StartsWith(_parent.urlLiveHDTV)) Then
            If _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/tv/highlights") > -1 Or _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/tv/mostpopular") > -1 Or _
                    _baseURL.IndexOf("http://www.bbc.co.uk/mobile/iplayer/search") > -1 Or _baseURL.IndexOf("category=search") > -1 Then
                Return Not (n < lines.Length - 1 AndAlso lines(n + 1).IndexOf("audio_rollover") > -1)
            ElseIf _baseURL.IndexOf(_parent.urlLiveTV) > -1 And Not _options.showBBCLiveTV And line.IndexOf("http://static.bbc.co.uk/mobile") > -1 Then
                Return False
            End If
            Return True
        ElseIf line.IndexOf("<ItemMediaUrl>") > -1 Then
            itvCount += 1
            Return itvCount <= _options.itvPlayerMax
        End If
        Return False
    End Function

    ''' <summary>The text between the first start and the next finish after it, "" if absent.</summary>
    Private Function getText(ByVal html As String, ByVal start As String, ByVal finish As String) As String
        If html.IndexOf(start) = -1 Then Return ""
        Dim text As String = html.Substring(html.IndexOf(start) + start.Length)
        If text.IndexOf(finish) = -1 Then Return ""
        Return text.Substring(0, text.IndexOf(finish))
    End Function

    ''' <summary>
    ''' Fetches each picture not yet in the form's cache and adds it to imageCache, imageResized
    ''' (False: kept as served) and imageURLs, which share an index. A picture that cannot be
    ''' fetched stays out, so parseHTML leaves its thumbnail blank and untagged.
    ''' </summary>
    Private Sub loadImages(ByVal imagelist As ArrayList)
        For Each url As String In imagelist
            If terminate Then Exit Sub
            If url <> "" And _parent.imageURLs.IndexOf(url) = -1 Then
                Try
                    Dim request As HttpWebRequest = WebRequest.Create(url)
                    Dim response As HttpWebResponse = request.GetResponse
                    Dim picture As New MemoryStream
                    response.GetResponseStream.CopyTo(picture)
                    response.Close()
                    Dim img As New Bitmap(picture)
                    ' The URL goes in last, so whoever finds it finds the image at its index.
                    SyncLock _parent.imageURLs
                        _parent.imageCache.Add(img)
                        _parent.imageResized.Add(False)
                        _parent.imageURLs.Add(url)
                    End SyncLock
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub
End Class
