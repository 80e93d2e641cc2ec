' Stand-in server, HTTP part: a small HTTP/1.1 server on 127.0.0.1 (TcpListener) that takes the
' program's requests as an HTTP proxy does, with absolute URIs ("GET http://host/path?query"), and
' hands each to the routing line of Program.Routes that matches its host, path and query.

''' <summary>
''' One request: method, host (lower case, no port), path, raw query and its values. Values are
''' unescaped; a name given twice keeps the last value, as the program appends what it overrides.
''' </summary>
Friend Class Request
    Friend Method As String = "GET"
    Friend Host As String = ""
    Friend Path As String = "/"
    Friend Query As String = ""
    Friend Params As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend Body As String = ""

    Friend ReadOnly Property Url As String
        Get
            Return "http://" & Host & Path & If(Query <> "", "?" & Query, "")
        End Get
    End Property

    ''' <summary>The value of a query parameter, "" when it is absent.</summary>
    Friend Function Param(ByVal name As String) As String
        Dim value As String = ""
        If Params.TryGetValue(name, value) Then Return value
        Return ""
    End Function
End Class

''' <summary>
''' A handler's answer: status, content type, extra headers and the body as a stream of the given
''' length (so large generated bodies need not sit in memory).
''' </summary>
Friend Class Answer
    Friend Status As Integer = 200
    Friend ContentType As String
    Friend Headers As New Dictionary(Of String, String)
    Friend Body As Stream
    Friend Length As Long

    Friend Sub New(ByVal text As String, Optional ByVal contentType As String = "text/html; charset=utf-8")
        Me.New(Encoding.UTF8.GetBytes(text), contentType)
    End Sub

    Friend Sub New(ByVal bytes As Byte(), ByVal contentType As String)
        Me.New(New MemoryStream(bytes), bytes.Length, contentType)
    End Sub

    Friend Sub New(ByVal body As Stream, ByVal length As Long, ByVal contentType As String)
        Me.Body = body
        Me.Length = length
        Me.ContentType = contentType
    End Sub
End Class

''' <summary>
''' One routing line. The pattern is "host/path?name=value&amp;name": host "*" is any host, a path
''' ending in "/" takes everything below it, and each query condition must be present (with that
''' value, when one is given; a value ending in "*" is a prefix). Host and path compare without
''' regard to case.
''' </summary>
Friend Class Route
    Private _host As String
    Private _path As String
    Private _conditions As New List(Of String())
    Friend Handler As Func(Of Request, Answer)

    Friend Sub New(ByVal pattern As String, ByVal handler As Func(Of Request, Answer))
        Me.Handler = handler
        Dim query As String = ""
        If pattern.IndexOf("?") > -1 Then
            query = pattern.Substring(pattern.IndexOf("?") + 1)
            pattern = pattern.Substring(0, pattern.IndexOf("?"))
        End If
        _host = pattern.Substring(0, pattern.IndexOf("/"))
        _path = pattern.Substring(pattern.IndexOf("/"))
        For Each condition As String In query.Split("&"c)
            If condition <> "" Then _conditions.Add(condition.Split(New Char() {"="c}, 2))
        Next
    End Sub

    ''' <summary>-1 when the request does not match, else the number of query conditions met.</summary>
    Friend Function Matches(ByVal req As Request) As Integer
        If _host <> "*" AndAlso Not String.Equals(_host, req.Host, StringComparison.OrdinalIgnoreCase) Then Return -1
        If _path.EndsWith("/") Then
            If Not req.Path.StartsWith(_path, StringComparison.OrdinalIgnoreCase) Then Return -1
        ElseIf Not String.Equals(_path, req.Path, StringComparison.OrdinalIgnoreCase) Then
            Return -1
        End If
        For Each condition As String() In _conditions
            If Not req.Params.ContainsKey(condition(0)) Then Return -1
            If condition.Length = 2 AndAlso condition(1).EndsWith("*") Then
                If Not req.Param(condition(0)).StartsWith(condition(1).TrimEnd("*"c), StringComparison.OrdinalIgnoreCase) Then Return -1
            ElseIf condition.Length = 2 AndAlso Not String.Equals(condition(1), req.Param(condition(0)), StringComparison.OrdinalIgnoreCase) Then
                Return -1
            End If
        Next
        Return _conditions.Count
    End Function
End Class

Friend Module Server
    ''' <summary>
    ''' Listens on 127.0.0.1:port (0 picks a free port), prints the port as the first line on
    ''' stdout, then answers each connection on a pool thread, one request per connection.
    ''' </summary>
    Friend Sub Run(ByVal port As Integer, ByVal routes As Route())
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine(CType(listener.LocalEndpoint, IPEndPoint).Port)
        Console.Out.Flush()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client, routes))
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient, ByVal routes As Route())
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim req As Request = ReadRequest(stream)
                If req Is Nothing Then Exit Sub
                Dim answer As Answer = Nothing
                Dim best As Route = Nothing
                Dim bestScore As Integer = -1
                For Each route As Route In routes
                    Dim score As Integer = route.Matches(req)
                    If score > bestScore Then
                        best = route
                        bestScore = score
                    End If
                Next
                Try
                    If best IsNot Nothing Then answer = best.Handler(req)
                    If answer Is Nothing Then
                        answer = New Answer("Not found: " & req.Url, "text/plain")
                        answer.Status = 404
                    End If
                Catch ex As Exception
                    answer = New Answer(ex.ToString(), "text/plain")
                    answer.Status = 500
                End Try
                WriteAnswer(stream, req, answer)
                Console.Error.WriteLine(req.Method & " " & req.Url & " " & answer.Status)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    Private Function ReadRequest(ByVal stream As Stream) As Request
        ' The head is read byte by byte up to the blank line, so nothing of the body is lost.
        Dim head As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then Return Nothing
            head.Add(CByte(b))
        Loop Until head.Count >= 4 AndAlso head(head.Count - 4) = 13 AndAlso head(head.Count - 3) = 10 AndAlso head(head.Count - 2) = 13 AndAlso head(head.Count - 1) = 10
        Dim lines As String() = Encoding.ASCII.GetString(head.ToArray()).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim first As String() = lines(0).Split(" "c)
        Dim req As New Request
        req.Method = first(0).ToUpperInvariant()
        For i As Integer = 1 To lines.Length - 1
            If lines(i).IndexOf(":") > 0 Then req.Headers(lines(i).Substring(0, lines(i).IndexOf(":")).Trim()) = lines(i).Substring(lines(i).IndexOf(":") + 1).Trim()
        Next

        ' Proxy requests carry "http://host[:port]/path?query"; plain ones "/path?query" and Host.
        Dim target As String = first(1)
        Dim host As String = ""
        If target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
            target = target.Substring(7)
            Dim slash As Integer = target.IndexOf("/")
            If slash = -1 Then
                host = target
                target = "/"
            Else
                host = target.Substring(0, slash)
                target = target.Substring(slash)
            End If
        ElseIf req.Headers.ContainsKey("Host") Then
            host = req.Headers("Host")
        End If
        If host.IndexOf(":") > -1 Then host = host.Substring(0, host.IndexOf(":"))
        req.Host = host.ToLowerInvariant()
        If target.IndexOf("?") > -1 Then
            req.Query = target.Substring(target.IndexOf("?") + 1)
            target = target.Substring(0, target.IndexOf("?"))
        End If
        req.Path = Uri.UnescapeDataString(target)
        For Each pair As String In req.Query.Split("&"c)
            If pair = "" Then Continue For
            Dim parts As String() = pair.Split(New Char() {"="c}, 2)
            req.Params(Uri.UnescapeDataString(parts(0))) = If(parts.Length = 2, Uri.UnescapeDataString(parts(1)), "")
        Next

        Dim length As Integer = 0
        If req.Headers.ContainsKey("Content-Length") Then Integer.TryParse(req.Headers("Content-Length"), length)
        If length > 0 Then
            Dim body(length - 1) As Byte
            Dim read As Integer = 0
            Do While read < length
                Dim n As Integer = stream.Read(body, read, length - read)
                If n <= 0 Then Exit Do
                read += n
            Loop
            req.Body = Encoding.GetEncoding(1252).GetString(body, 0, read)
        End If
        Return req
    End Function

    Private Sub WriteAnswer(ByVal stream As Stream, ByVal req As Request, ByVal answer As Answer)
        Dim head As New StringBuilder
        head.Append("HTTP/1.1 " & answer.Status & " " & If(answer.Status < 300, "OK", If(answer.Status = 404, "Not Found", "Error")) & vbCrLf)
        head.Append("Content-Type: " & answer.ContentType & vbCrLf)
        head.Append("Content-Length: " & answer.Length & vbCrLf)
        For Each header As KeyValuePair(Of String, String) In answer.Headers
            head.Append(header.Key & ": " & header.Value & vbCrLf)
        Next
        ' As the proxy it is, the server says it closes in Proxy-Connection too: Mono's client reads
        ' only that one from a proxy, and would else send its next request on this closed connection.
        head.Append("Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(head.ToString())
        stream.Write(bytes, 0, bytes.Length)
        Using answer.Body
            If req.Method <> "HEAD" Then answer.Body.CopyTo(stream)
        End Using
        stream.Flush()
    End Sub
End Module
