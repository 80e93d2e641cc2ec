' Stand-in for the web browser: the program opens pages through the shell (Process.Start with a
' URL), which under Mono runs xdg-open; the xdg-open beside this file runs this program instead.
' It shows nothing: it appends the URL it was given to browser.log in its working folder (the
' program's), and ends.
Module Browser
    Sub Main(ByVal args As String())
        File.AppendAllText("browser.log", String.Join(" ", args) & vbLf)
    End Sub
End Module
