''' <summary>
''' A small telnet client for the VLC telnet interface: it connects when created and sends each
''' command as one line, reading what the server has answered in between.
''' </summary>
Friend Class Telnet
    Private _client As Net.Sockets.TcpClient = Nothing

    Friend Sub New(ByVal host As String, ByVal port As Integer)
        Try
            _client = New Net.Sockets.TcpClient(host, port)
        Catch ex As Exception
            _client = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends command and a line end. False when there is no connection or it has been closed or
    ''' fails; "exit" closes it after sending.
    ''' </summary>
    Friend Function writeCommand(ByVal command As String) As Boolean
        Try
            If _client Is Nothing Then Return False
            Dim stream As Net.Sockets.NetworkStream = _client.GetStream
            readReply(stream)
            Dim line As Byte() = Text.Encoding.ASCII.GetBytes(command & vbCrLf)
            stream.Write(line, 0, line.Length)
            If command = "exit" Then closeConnection()
            Return True
        Catch ex As Exception
            closeConnection()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads what the server sent (prompts, answers) until it pauses for a moment; a connection
    ''' the server has closed throws.
    ''' </summary>
    Private Sub readReply(ByVal stream As Net.Sockets.NetworkStream)
        Dim buffer(1023) As Byte
        Do While _client.Client.Poll(200000, Net.Sockets.SelectMode.SelectRead)
            If stream.Read(buffer, 0, buffer.Length) = 0 Then Throw New IOException("connection closed")
        Loop
    End Sub

    Private Sub closeConnection()
        If Not _client Is Nothing Then _client.Close()
        _client = Nothing
    End Sub
End Class
