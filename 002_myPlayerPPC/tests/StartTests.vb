Public Class StartTests
    ''' <summary>
    ''' The start as Main runs it, against the stand-in server behind http_proxy: once the page has
    ''' loaded (the splash is gone), the Digital TV page has a row for every catalogue channel
    ''' flagged dtv: its name, and a thumbnail tagged with its "[live]-" stream.
    ''' </summary>
    <Fact>
    Public Sub StartShowsDigitalTVChannels()
        Dim form As New myPlayerPPC.myPlayerPPC
        Try
            form.Show()
            Dim splash As PictureBox = Field(form, "_splashScreen")
            Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
            Do While splash.Visible And DateTime.Now < deadline
                Application.DoEvents()
                Thread.Sleep(10)
            Loop

            Dim panel As Panel = Field(form, "_mypanel")
            Dim titles As List(Of String) = panel.Controls.OfType(Of TextBox).Select(Function(t) t.Text).ToList()
            Dim tags As List(Of String) = panel.Controls.OfType(Of PictureBox).Where(Function(p) p.Tag IsNot Nothing).Select(Function(p) p.Tag.ToString()).ToList()
            Dim channels As List(Of XElement) = XElement.Load(Catalogue).Element("channels").Elements("channel").Where(Function(c) c.@dtv = "true").ToList()
            Assert.NotEmpty(channels)
            For Each channel As XElement In channels
                Assert.Contains(channel.@name, titles)
                Assert.Contains(tags, Function(t) t.StartsWith("[live]-" & channel.@id & "_"))
            Next
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub

    ''' <summary>The stand-in server's catalogue, stubs/server/catalogue.xml.</summary>
    Friend Shared ReadOnly Property Catalogue As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(StartTests).Assembly.Location), "..", "..", "..", "..", "..", "stubs", "server", "catalogue.xml")
        End Get
    End Property

    ''' <summary>A private field of the form, read by reflection.</summary>
    Friend Shared Function Field(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function
End Class
