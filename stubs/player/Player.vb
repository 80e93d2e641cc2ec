' Stand-in for the media player the program starts (by default CorePlayer, hence the name
' CorePlayer.exe). It plays nothing: it appends the command line it was started with, one line a
' start, to player.log in its working folder (the program's), and ends.
Module Player
    Sub Main(ByVal args As String())
        File.AppendAllText("player.log", String.Join(" ", args) & vbLf)
    End Sub
End Module
