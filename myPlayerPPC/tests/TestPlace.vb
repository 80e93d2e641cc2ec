''' <summary>
''' Base of the test classes: each test runs in a fresh working folder of its own, as programPath is
''' "" (options.ini, notesread.ini, searches.txt, channels.txt … land there), and the runner's
''' folder comes back after it. Unless a class asks for a plain folder, the folder holds what a user
''' has who has read the release's notice and the Digital TV note and turned automatic updates off,
''' so the start opens no About panel or note over the first page.
''' </summary>
Public MustInherit Class TestPlace
    Implements IDisposable

    ''' <summary>The checkout's root, five folders above the tests' assembly.</summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetDirectoryName(GetType(TestPlace).Assembly.Location), "..", "..", "..", "..", "..")

    ''' <summary>The stand-in server's catalogue, stubs/server/catalogue.xml.</summary>
    Friend Shared ReadOnly Catalogue As XElement = XElement.Load(Path.Combine(Root, "stubs", "server", "catalogue.xml"))

    ''' <summary>The stand-in player (stubs/player).</summary>
    Friend Shared ReadOnly Player As String = Path.GetFullPath(Path.Combine(Root, "stubs", "player", "bin", "Debug", "net48", "CorePlayer.exe"))

    Private ReadOnly _oldDir As String = Environment.CurrentDirectory
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "playertests-" & Guid.NewGuid().ToString("N"))

    Protected Sub New(Optional ByVal plain As Boolean = False)
        Directory.CreateDirectory(_dir)
        Environment.CurrentDirectory = _dir
        If plain Then Return
        File.WriteAllText("options.ini", "autoupdate=False" & vbCrLf & "note_digitaltv=True" & vbCrLf)
        File.WriteAllText("notesread.ini", "http://www.player-site.example/myPlayer/notification.aspx?id=" & Catalogue.Element("release").@version & "|")
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Settle()
        Environment.CurrentDirectory = _oldDir
        Try : Directory.Delete(_dir, True) : Catch : End Try
    End Sub

    ''' <summary>
    ''' The form (a new one unless given, or if Mono fails to make the given one) shown as Main
    ''' shows it, once its first page is there (the splash gone) and InitThread has built the menu,
    ''' its last call on the form.
    ''' </summary>
    Friend Shared Function Started(Optional ByVal form As myPlayerPPC.myPlayerPPC = Nothing) As myPlayerPPC.myPlayerPPC
        For attempt As Integer = 1 To 3
            Settle()
            If form Is Nothing Then form = New myPlayerPPC.myPlayerPPC
            Try
                form.Show()
                Exit For
            Catch ex As NullReferenceException When ex.StackTrace.Contains("XplatUIX11.SetMenu")
                ' Mono's X11 driver now and then loses a new window's record before it sets the
                ' window's menu; such a form never loads, so a new one is taken.
                form.Dispose()
                form = Nothing
            End Try
        Next
        Dim splash As PictureBox = Field(form, "_splashScreen")
        Assert.True(WaitFor(Function() Not splash.Visible AndAlso form.Menu.MenuItems.Count = 2 AndAlso form.Menu.MenuItems(1).Text = "View"), "the first page did not load")
        Return form
    End Function

    ''' <summary>
    ''' Frees the fonts, images and windows of forms gone before, while no form is drawing or being
    ''' made, and handles their last window messages: libgdiplus here can abort the process when its
    ''' finalizer frees a font while another is being made, and Mono's X11 driver can lose the menu
    ''' of a window made while an old one is still going.
    ''' </summary>
    Private Shared Sub Settle()
        For pass As Integer = 1 To 2
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>Pumps the form's messages until condition holds or seconds have passed; whether it holds.</summary>
    Friend Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition() OrElse DateTime.Now > deadline
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return condition()
    End Function

    ''' <summary>Clicks the menu item at path (e.g. "View", "TV Streams", "Favourites") and waits for the page it loads.</summary>
    Friend Shared Sub ClickMenu(ByVal form As myPlayerPPC.myPlayerPPC, ByVal ParamArray path As String())
        MenuAt(form, path).PerformClick()
        Dim loading As Panel = Field(form, "_loadingPanel")
        WaitFor(Function() Not loading.Visible, 10)
    End Sub

    ''' <summary>Sets the billing stand-in's credit (host stub.control, for tests only).</summary>
    Friend Shared Sub SetCredit(ByVal amount As Long)
        WebRequest.Create("http://stub.control/credit?amount=" & amount).GetResponse().Close()
    End Sub

    ''' <summary>Every control on c and below it, none for Nothing.</summary>
    Friend Shared Function All(ByVal c As Control) As IEnumerable(Of Control)
        If c Is Nothing Then Return New Control() {}
        Return c.Controls.OfType(Of Control).SelectMany(Function(child) (New Control() {child}).Concat(All(child)))
    End Function

    ''' <summary>The form's menu item at path, the one item with each text on its level.</summary>
    Friend Shared Function MenuAt(ByVal form As Form, ByVal ParamArray path As String()) As MenuItem
        Dim items As Menu.MenuItemCollection = form.Menu.MenuItems
        Dim found As MenuItem = Nothing
        For Each text As String In path
            found = items.Cast(Of MenuItem).SingleOrDefault(Function(m) m.Text = text)
            Assert.True(found IsNot Nothing, "no menu " & text)
            items = found.MenuItems
        Next
        Return found
    End Function

    ''' <summary>A private field of target, read by reflection.</summary>
    Friend Shared Function Field(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Friend Shared Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub

    ''' <summary>Calls a private method of target by reflection.</summary>
    Friend Shared Function Run(ByVal target As Object, ByVal method As String, ByVal ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function
End Class
