''' <summary>
''' About and update (J17), Help (J18), Upgrade with a registration key (J19) and Exit (J22),
''' through the form as Main runs it, against the stand-in server behind http_proxy: its update file
''' names a newer release, its licence service refuses every key and names the release's
''' notification page. The stand-in browser records what it is asked to open in browser.log.
''' </summary>
Public Class AboutTests
    Inherits TestPlace

    ''' <summary>Why the tests of what opens through the shell (the stand-in browser) are skipped.</summary>
    Private Const NoShell As String = "Mono 6.8 here never runs xdg-open for Process.Start of a URL or file (ShellExecute gives up after finding it)"

    Private ReadOnly _release As XElement = Catalogue.Element("release")

    ''' <summary>A plain working folder: the notice unread, automatic updates on.</summary>
    Public Sub New()
        MyBase.New(plain:=True)
    End Sub

    <Fact>
    Public Sub AboutShowsNotificationAndDownloadsNewerVersion()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Click(form, "About")
            Dim about As Control = Field(form, "_infoPanel")
            Assert.Contains(All(about).OfType(Of TextBox), Function(t) t.Text = _release.Element("notification").Value)

            ' "Do not show this message again" keeps the page's address in notesread.ini.
            Dim check As CheckBox = All(about).OfType(Of CheckBox).Single()
            Assert.Equal("check_notification", check.Name)
            OnClick(check)
            Assert.Contains("notification.aspx?id=" & _release.@version & "|", File.ReadAllText("notesread.ini"))

            All(about).OfType(Of Button).Single(Function(b) b.Text = "Download myPlayer " & _release.@version).PerformClick()
            Assert.Equal(CLng(Catalogue.Element("site").@cabsize), New FileInfo("myPlayer.cab").Length)
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>The downloaded installer is started through the shell, and the program closes.</summary>
    <Fact(Skip:=NoShell)>
    Public Sub DownloadedInstallerIsStartedAndProgramCloses()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Click(form, "About")
            All(Field(form, "_infoPanel")).OfType(Of Button).Single().PerformClick()
            Assert.Equal({"myPlayer.cab"}, Browsed())
            Assert.True(form.IsDisposed)
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A notification already read (notesread.ini) is not shown again; About then offers the
    ''' automatic update check, whose box is saved to options.ini.
    ''' </summary>
    <Fact>
    Public Sub NotificationReadIsNotShownAgain()
        File.WriteAllText("notesread.ini", "http://www.player-site.example/myPlayer/notification.aspx?id=" & _release.@version & "|")
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Assert.Equal("", Field(form, "_notificationURL"))
            Click(form, "About")
            Dim check As CheckBox = All(Field(form, "_infoPanel")).OfType(Of CheckBox).Single()
            Assert.Equal("check_update", check.Name)
            Assert.True(check.Checked)
            OnClick(check)
            Assert.Contains("autoupdate=False", File.ReadAllText("options.ini"))
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Versions compare as the update file spells them: with the running version the latest,
    ''' About offers no download but links to the web site.
    ''' </summary>
    <Fact>
    Public Sub AboutWithLatestVersionLinksToWebSite()
        File.WriteAllText("notesread.ini", "http://www.player-site.example/myPlayer/notification.aspx?id=" & _release.@version & "|")
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            SetField(form, "_latestVersion", "2.300")
            Click(form, "About")
            Dim about As Control = Field(form, "_infoPanel")
            Assert.Empty(All(about).OfType(Of Button))
            Assert.Equal("http://www.landarix.example/myPlayer", All(about).OfType(Of TextBox).Single(Function(t) t.Tag IsNot Nothing).Tag)
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    <Fact(Skip:=NoShell)>
    Public Sub HelpOpensSupportPage()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Click(form, "Help")
            Assert.Equal({"http://www.player-site.example/myPlayer/support.aspx?app=myPlayer&ver=2.300"}, Browsed())
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The licence service refuses the key: the program says so and stays Lite. An empty key is
    ''' sent as it is and draws no message. The paste icon's key events (coredll.dll, the device's)
    ''' fail inside the code's own Try and leave the key as it was.
    ''' </summary>
    <Fact>
    Public Sub UpgradeKeyIsRefusedAndProgramStaysLite()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            ' Lite offers Upgrade in the menu and as the advert atop the page: a tap closes the
            ' About the start showed, the next, on the advert, opens the upgrade panel.
            Assert.Contains(Items(form.Menu), Function(m) m.Text = "Upgrade")
            Tap(form, 1, 1)
            Dim advert As TextBox = All(Field(form, "_mypanel")).OfType(Of TextBox).First(Function(t) CStr(t.Tag).StartsWith("[advert]-"))
            Tap(form, advert.Left + 2, advert.Top + 2 - CInt(Field(form, "_slidingY")))
            Dim upgrade As Panel = Field(form, "_optionsPanel")
            Assert.Equal("Upgrade", upgrade.Name)
            Dim key As TextBox = All(upgrade).OfType(Of TextBox).Single(Function(t) t.Name = "upgrade_key")

            key.Text = ""
            Click(form, "Save")
            Assert.Equal("", Field(form, "_regKeyStatus"))
            Assert.DoesNotContain(All(form), Function(c) c.Text = "Invalid Registration Key")

            key.Text = "ABCD 1234 EFGH"
            OnClick(All(upgrade).OfType(Of PictureBox).Single())
            Assert.Equal("ABCD 1234 EFGH", key.Text)
            Click(form, "Save")
            Assert.Equal("unknown_regkey", Field(form, "_regKeyStatus"))
            Assert.Equal("Invalid Registration Key", All(Field(form, "_infoPanel")).Single(Function(c) c.Name = "title_label").Text)
            Assert.Equal("Lite", Field(form, "_applicationType"))
            Assert.Equal("myPlayer Lite", form.Text)
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    <Fact(Skip:=NoShell)>
    Public Sub UpgradeLinkOpensUpgradePage()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Click(form, "Upgrade")
            All(Field(form, "_optionsPanel")).OfType(Of TextBox).Single(Function(t) t.Tag IsNot Nothing).Focus()
            Assert.Equal({"http://www.upgrades.example/myPlayer/upgrade.aspx"}, Browsed())
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The licence answer as logExecution reads it: a key given is unknown, the edition Lite, the
    ''' country and the notification page from the service; without a key there is nothing unknown.
    ''' </summary>
    <Fact>
    Public Sub LicenceAnswerIsRead()
        Using form As New myPlayerPPC.myPlayerPPC
            Dim options As myPlayerPPC.optionSettings = Field(form, "_options")
            options.registrationKey = "ABCD1234"
            form.logExecution()
            Assert.Equal("unknown_regkey", Field(form, "_regKeyStatus"))
            Assert.Equal("Lite", Field(form, "_applicationType"))
            Assert.Equal(Catalogue.Element("site").@country, Field(form, "_IPCountry"))
            Assert.Equal("http://www.player-site.example/myPlayer/notification.aspx?id=" & _release.@version, Field(form, "_notificationURL"))
            options.registrationKey = ""
            form.logExecution()
            Assert.Equal("", Field(form, "_regKeyStatus"))
        End Using
    End Sub

    ''' <summary>Exit closes the program: its workers told to stop, the .mps buffers removed.</summary>
    <Fact>
    Public Sub ExitClosesAndRemovesBuffers()
        Dim form As myPlayerPPC.myPlayerPPC = Started()
        Try
            Dim folder As String = CType(Field(form, "_options"), myPlayerPPC.optionSettings).downloadPath
            Directory.CreateDirectory(folder)
            File.WriteAllText(Path.Combine(folder, "BBC1.mps"), "x")
            File.WriteAllText(Path.Combine(folder, "keep.mp4"), "x")
            Click(form, "Exit")
            Assert.True(form.IsDisposed)
            Assert.True(CType(Field(form, "lThread"), myPlayerPPC.LoadingThread).terminate)
            Assert.False(File.Exists(Path.Combine(folder, "BBC1.mps")))
            Assert.True(File.Exists(Path.Combine(folder, "keep.mp4")))
            File.Delete(Path.Combine(folder, "keep.mp4"))
        Finally
            form.Dispose()
        End Try
    End Sub

    ''' <summary>Clicks the menu item with this text, wherever it sits in the form's menu.</summary>
    Private Shared Sub Click(ByVal form As Form, ByVal text As String)
        Items(form.Menu).First(Function(m) m.Text = text).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Every menu item below this menu, at any depth.</summary>
    Private Shared Function Items(ByVal menu As Menu) As IEnumerable(Of MenuItem)
        Return menu.MenuItems.Cast(Of MenuItem).SelectMany(Function(m) {m}.Concat(Items(m)))
    End Function

    ''' <summary>A tap on the form at x, y: pressed and released there.</summary>
    Private Shared Sub Tap(ByVal form As Form, ByVal x As Integer, ByVal y As Integer)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {e})
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {e})
        Application.DoEvents()
    End Sub

    ''' <summary>A control's click as a tap gives it (a check box toggles first).</summary>
    Private Shared Sub OnClick(ByVal target As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>What the stand-in browser was asked to open, waiting a little for it to start.</summary>
    Private Shared Function Browsed() As String()
        If Not WaitFor(Function() File.Exists("browser.log"), 10) Then Return New String() {}
        Return File.ReadAllLines("browser.log")
    End Function
End Class
