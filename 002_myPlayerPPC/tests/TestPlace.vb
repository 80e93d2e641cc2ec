''' <summary>
''' Base of the test classes: each test runs in a fresh working folder of its own, as programPath is
''' "" (options.ini, notesread.ini, searches.txt, channels.txt … land there), and the runner's
''' folder comes back after it. Unless a class asks for a plain folder, the folder holds what a user
''' has who has read the release's notice and the Digital TV note and turned automatic updates off,
''' so the start opens no About panel or note over the first page.
''' </summary>
Public MustInherit Class TestPlace
    Implements IDisposable

    Private ReadOnly _oldDir As String = Environment.CurrentDirectory
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "playertests-" & Guid.NewGuid().ToString("N"))

    Protected Sub New(Optional ByVal plain As Boolean = False)
        Directory.CreateDirectory(_dir)
        Environment.CurrentDirectory = _dir
        If plain Then Return
        File.WriteAllText("options.ini", "autoupdate=False" & vbCrLf & "note_digitaltv=True" & vbCrLf)
        File.WriteAllText("notesread.ini", "http://www.player-site.example/myPlayer/notification.aspx?id=" & XElement.Load(StartTests.Catalogue).Element("release").@version & "|")
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _oldDir
        Try : Directory.Delete(_dir, True) : Catch : End Try
    End Sub
End Class
