<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Holds designer-created components. InitializeComponent never assigns it, so it stays Nothing
    ''' and Dispose goes straight to the base class.
    ''' </summary>

    ''' <summary>
    ''' Entry point. Application.Run runs the form's message loop and returns only when that form
    ''' closes.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(myPlayerPPC)
    End Sub

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Builds the designer controls. Everything declared later in the class is set up by field
    ''' initializers, which run before this body.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only when called from Dispose(True), not from finalization, and
        ' only if the container exists.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(myPlayerPPC))
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuRoot = New System.Windows.Forms.MenuItem
        Me.MenuExit = New System.Windows.Forms.MenuItem
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuRoot)
        '
        'MenuRoot
        '
        Me.MenuRoot.MenuItems.Add(Me.MenuExit)
        Me.MenuRoot.Text = "Menu"
        '
        'MenuExit
        '
        Me.MenuExit.Text = "Exit"
        '
        'TextBox1
        '
        Me.TextBox1.AcceptsReturn = True
        Me.TextBox1.Location = New System.Drawing.Point(20, 24)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(202, 214)
        Me.TextBox1.TabIndex = 1
        Me.TextBox1.Text = "TextBox1"
        Me.TextBox1.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(80, 240)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(78, 24)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "OK"
        Me.Button1.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 10
        '
        'myPlayerPPC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TextBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Menu = Me.mainMenu1
        Me.Name = "myPlayerPPC"
        Me.Text = "myPlayer"
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Several channel URLs below append this value as a query parameter. Changing it changes what
    ''' the server receives on each of those requests.
    ''' </summary>
    Private _version As String = "1.700"
    Private _key As String = "YOUR_APP_KEY"
#End Region
    ''' <summary>
    ''' VB runs field initializers in declaration order, and _version is declared above, so the
    ''' version is already set when this URL is built.
    ''' </summary>
    Friend urlPremLeague As String = "http://203.0.113.10/content.aspx?channel=premleague&ver=" & _version
    Friend urlFourOnDemand As String = "http://203.0.113.10/content.aspx?channel=four&ver=" & _version
    Friend urlFiveOnDemand As String = "http://203.0.113.10/content.aspx?channel=five&ver=" & _version
    Friend urlMSNVideo As String = "http://203.0.113.10/content.aspx?channel=msn&ver=" & _version
    Friend urlHulu As String = "http://203.0.113.10/content.aspx?channel=hulu&ver=" & _version
    Friend urlLiveHDTV As String = "http://203.0.113.10/content.aspx?channel=hdtv"
    Friend urlLiveRadio As String = "http://203.0.113.10/content.aspx?channel=radio&category=winmo"
    ''' <summary>
    ''' Key-up flag and virtual-key codes for Control, C and V, in the form keybd_event expects.
    ''' </summary>
    Private Const KEYEVENTF_KEYUP As Byte = &H2
    Private Const VK_CONTROL As Byte = &H11
    Private Const VK_C As Byte = &H43
    Private Const VK_V As Byte = &H56
    ''' <summary>
    ''' The Windows CE native keyboard-input function from coredll.dll. A press followed by the same
    ''' key with KEYEVENTF_KEYUP makes one synthesized keystroke.
    ''' </summary>
    Public Declare Sub keybd_event Lib "coredll.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Int32, ByVal dwExtraInfo As Int32)

#Region "Helper Methods"

    ''' <summary>
    ''' Looks up a stream id for an episode. It first tries the content server; if that gives
    ''' nothing, it gets scrape markers from a second server and searches the public mobile episode
    ''' page with them. Returns an empty string when neither route finds a value.
    ''' </summary>
    Friend Function getBBCStreamId(ByVal episode As String) As String
        Dim streamValue As String = ""
        Dim readResponse As Net.HttpWebResponse = Nothing
        Dim reader As IO.StreamReader = Nothing

        Try
            ' The content server reply is expected to hold the id as "[ep=value]". The text
            ' between the four-character tag and the next "]" is taken.
            Dim readRequest As Net.HttpWebRequest = Net.WebRequest.Create("http://203.0.113.10/content.aspx?episodeId=" & episode)
            readResponse = readRequest.GetResponse
            reader = New IO.StreamReader(readResponse.GetResponseStream())
            Dim html As String = reader.ReadToEnd
            reader.Close()
            readResponse.Close()

            If html.IndexOf("[ep=") > -1 Then
                Dim epValue As String = html.Substring(html.IndexOf("[ep=") + 4)
                If epValue.IndexOf("]") > -1 Then streamValue = epValue.Substring(0, epValue.IndexOf("]"))
            End If

            ' The fallback runs only when the first reply held no id, which costs two more network
            ' round trips.
            If streamValue = "" Then
                Dim vidValue As String = "name=""mediaType"" value=""video"""
                Dim verValue As String = "name=""version"" value="""
                Dim verEndValue As String = """"

                ' Each marker in this reply has the form "NAME=value|". The reply is cut forward
                ' after each match, so BIPver is only searched after BIPvid, and BIPver_end only
                ' after BIPver. A missing marker leaves the default set above.
                readRequest = Net.WebRequest.Create("http://www.vendor.example/AppAuth/appauth.aspx?BIP=true&ver=" & _version)
                readResponse = readRequest.GetResponse
                reader = New IO.StreamReader(readResponse.GetResponseStream())
                html = reader.ReadToEnd
                reader.Close()
                readResponse.Close()

                If html.IndexOf("BIPvid=") > -1 Then
                    html = html.Substring(html.IndexOf("BIPvid=") + 7)
                    vidValue = html.Substring(0, html.IndexOf("|"))

                    If html.IndexOf("BIPver=") > -1 Then
                        html = html.Substring(html.IndexOf("BIPver=") + 7)
                        verValue = html.Substring(0, html.IndexOf("|"))

                        If html.IndexOf("BIPver_end=") > -1 Then
                            html = html.Substring(html.IndexOf("BIPver_end=") + 11)
                            verEndValue = html.Substring(0, html.IndexOf("|"))
                        End If
                    End If
                End If

                ' With the default markers, a page holding name="version" value="abc" yields abc:
                ' the text after the start marker up to the next quote.
                readRequest = Net.WebRequest.Create("http://www.bbc.co.uk/mobile/iplayer/" & episode)
                readRequest.UserAgent = useragentBrowse
                readResponse = readRequest.GetResponse
                reader = New IO.StreamReader(readResponse.GetResponseStream())
                Dim html2 As String = reader.ReadToEnd
                reader.Close()
                readResponse.Close()

                ' The end marker is searched only in the text after the start marker, so an
                ' earlier match elsewhere on the page cannot cut the result short.
                If html2.IndexOf(verValue) > -1 Then
                    Dim verTail As String = html2.Substring(html2.IndexOf(verValue) + verValue.Length)
                    If verTail.IndexOf(verEndValue) > -1 Then streamValue = verTail.Substring(0, verTail.IndexOf(verEndValue))
                End If
            End If
        Catch ex As Exception
            If reader IsNot Nothing Then reader.Close()
            If readResponse IsNot Nothing Then readResponse.Close()
        End Try

        ' All network and parse errors are swallowed above, so this method never throws to its
        ' caller.
        Return streamValue
    End Function

    ''' <summary>
    ''' Asks the content server for a download link for an episode. The reply must hold
    ''' "[downloadURL=value]"; on no match or any error the result is an empty string.
    ''' </summary>
    Friend Function getDownloadURL(ByVal episode As String, ByVal info As Boolean) As String
        Dim streamValue As String = ""
        Dim reader As IO.StreamReader = Nothing

        Try
            Dim readRequest As Net.HttpWebRequest
            Dim readResponse As Net.HttpWebResponse
            Dim html As String
            Try
                ' The info flag is sent as lowercase "true" or "false". The device parameter comes
                ' from encryptDeviceGuid on every call.
                readRequest = Net.WebRequest.Create("http://203.0.113.10/content.aspx?episode=" & episode & "&download=true&device=" & encryptDeviceGuid() & "&info=" & info.ToString.ToLower)
                readResponse = readRequest.GetResponse
                reader = New IO.StreamReader(readResponse.GetResponseStream())
                html = reader.ReadToEnd

                ' 13 is the length of "[downloadURL=", so the substring starts just after the tag
                ' and runs to the next "]".
                If html.IndexOf("[downloadURL=") > -1 Then
                    Dim urlTail As String = html.Substring(html.IndexOf("[downloadURL=") + 13)
                    If urlTail.IndexOf("]") > -1 Then streamValue = urlTail.Substring(0, urlTail.IndexOf("]"))
                End If
            Catch ex As Exception

            End Try

        Finally
            ' The reader is closed even when the request or parse fails, because the inner Catch
            ' swallows the error before this Finally runs.
            If reader IsNot Nothing Then reader.Close()
        End Try

        Return streamValue
    End Function

    ''' <summary>
    ''' Maps 1 to 12 onto English month names. Any other value, including 0, negatives and 13,
    ''' returns "[out_of_range]".
    ''' </summary>
    Friend Function parseMonth(ByVal month As Integer) As String
        Dim monthName As String = "[out_of_range]"

        Try
            Select Case month
                Case 1
                    monthName = "January"
                Case 2
                    monthName = "February"
                Case 3
                    monthName = "March"
                Case 4
                    monthName = "April"
                Case 5
                    monthName = "May"
                Case 6
                    monthName = "June"
                Case 7
                    monthName = "July"
                Case 8
                    monthName = "August"
                Case 9
                    monthName = "September"
                Case 10
                    monthName = "October"
                Case 11
                    monthName = "November"
                Case 12
                    monthName = "December"
            End Select

        Catch ex As Exception

        End Try

        Return monthName
    End Function

    ''' <summary>
    ''' Keeps only ASCII letters and digits, dropping spaces and punctuation. For example, "Top
    ''' Gear: 2" becomes "TopGear2", and an empty input returns an empty string.
    ''' </summary>
    Private Function removeNonAlphaStrict(ByVal value As String) As String
        Dim newString As String = ""
        Dim validChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"

        ' Builds the result one character at a time by concatenation, so the cost grows with the
        ' square of the input length.
        For i As Integer = 0 To value.Length - 1
            If validChars.IndexOf(value(i)) > -1 Then
                newString &= value(i)
            End If
        Next

        Return newString
    End Function

    ''' <summary>
    ''' Keeps characters allowed in file names from a fixed list and turns "&amp;" into "and". For
    ''' example, "Tom &amp; Jerry: Ep 1" becomes "Tom and Jerry Ep 1", with the colon dropped.
    ''' </summary>
    Private Function removeNonFileCompliant(ByVal value As String) As String
        Dim newString As String = ""
        Dim validChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789.-–'()[]£$%, "

        For i As Integer = 0 To value.Length - 1
            If validChars.IndexOf(value(i)) > -1 Then
                newString &= value(i)
            ElseIf value(i) = "&" Then
                newString &= "and"
            End If
        Next

        Return newString
    End Function

    ''' <summary>
    ''' Pulls a number out of text by keeping only digits and dots. For example, "£1,234.50" becomes
    ''' "1234.50" and then 1234.5.
    ''' </summary>
    Private Function getCurrencyValue(ByVal number As String) As Double
        Dim newNumber As Double = 0

        Dim numString As String = ""
        Dim validChars As String = "1234567890."

        For i As Integer = 0 To number.Length - 1
            If validChars.IndexOf(number(i)) > -1 Then
                numString &= number(i)
            End If
        Next

        ' Input with no digits or dots returns 0. Text with two dots, such as "1.2.3", makes
        ' Double.Parse throw, and nothing here catches it.
        If numString <> "" Then newNumber = Double.Parse(numString)

        Return newNumber
    End Function

    ''' <summary>
    ''' Rewrites expiry text into a shorter form: "Available until" becomes "Expires:" and full
    ''' month names become three-letter ones. Matches are plain, case-sensitive substrings anywhere
    ''' in the text.
    ''' </summary>
    Private Function parseAvailability(ByVal availability As String) As String
        ' This runs before the month replacements, so "Available until" followed by "September"
        ' ends up as "Expires:" followed by "Sep".
        availability = availability.Replace("Available until", "Expires:")
        availability = availability.Replace("January", "Jan")
        availability = availability.Replace("February", "Feb")
        availability = availability.Replace("March", "Mar")
        availability = availability.Replace("April", "Apr")
        ' Replaces "May" with itself, so May text is left unchanged.
        availability = availability.Replace("May", "May")
        availability = availability.Replace("June", "Jun")
        availability = availability.Replace("July", "Jul")
        availability = availability.Replace("August", "Aug")
        availability = availability.Replace("September", "Sep")
        availability = availability.Replace("October", "Oct")
        availability = availability.Replace("November", "Nov")
        availability = availability.Replace("December", "Dec")

        Return availability
    End Function

    ''' <summary>
    ''' Reads the programme-guide text for a channel keyword and returns "current|next". For
    ''' example, cells "[7:30-8:00am News]" then "[8:00am Weather]" give "News|8:00 am: Weather". A
    ''' keyword that is not found returns "|".
    ''' </summary>
    Private Function getProgInfo(ByVal keyword As String) As String
        Dim progInfo As String = " | "

        Try
            Dim mainHTML As String = _tvGuideDetails
            Dim startTime As String = ""
            Dim progName As String = ""

            ' Each search below cuts the text forward from its match, so the cells are read
            ' strictly in order after the channel marker.
            If mainHTML.IndexOf("[Click for " & keyword) > -1 Then
                mainHTML = mainHTML.Substring(mainHTML.IndexOf("[Click for " & keyword))

                If mainHTML.IndexOf("<td") > -1 Then
                    mainHTML = mainHTML.Substring(mainHTML.IndexOf("<td") + 3)
                    Dim time2 As String = ""

                    If mainHTML.IndexOf("]") > -1 Then
                        startTime = mainHTML.Substring(0, mainHTML.IndexOf("]"))
                        startTime = startTime.Substring(startTime.IndexOf("[") + 1)

                        ' Takes the am/pm branch only when "am" or "pm" comes before the first
                        ' space, so it is attached to the time range and not part of a title.
                        If startTime.IndexOf("am ") > -1 And startTime.IndexOf("am") < startTime.IndexOf(" ") Then
                            time2 = startTime.Substring(0, startTime.IndexOf("am"))

                            ' Keeps only the end of a range such as "7:30-8:00", which is the time
                            ' the next programme starts.
                            If time2.IndexOf("-") > -1 Then time2 = time2.Substring(time2.IndexOf("-") + 1)

                            time2 &= " am:"
                            startTime = startTime.Substring(startTime.LastIndexOf("am ") + 3)
                        ElseIf startTime.IndexOf("pm ") > -1 And startTime.IndexOf("pm") < startTime.IndexOf(" ") Then
                            time2 = startTime.Substring(0, startTime.IndexOf("pm"))

                            If time2.IndexOf("-") > -1 Then time2 = time2.Substring(time2.IndexOf("-") + 1)

                            time2 &= " pm:"
                            startTime = startTime.Substring(startTime.LastIndexOf("pm ") + 3)
                        End If
                    End If

                    ' The second cell is read for the next programme's name. Text up to the last
                    ' "am " or "pm " is dropped to remove its leading time.
                    If mainHTML.IndexOf("<td") > -1 Then
                        mainHTML = mainHTML.Substring(mainHTML.IndexOf("<td") + 3)

                        If mainHTML.IndexOf("]") > -1 Then
                            progName = mainHTML.Substring(0, mainHTML.IndexOf("]"))

                            If progName.LastIndexOf("am ") > -1 Then
                                progName = progName.Substring(progName.LastIndexOf("am ") + 3)
                            ElseIf progName.LastIndexOf("pm ") > -1 Then
                                progName = progName.Substring(progName.LastIndexOf("pm ") + 3)
                            End If
                        End If
                    End If

                    ' If no am/pm time was found, time2 is empty and the name starts with a single
                    ' space.
                    progName = time2 & " " & progName
                End If
            End If

            ' The " | " default is returned only when an exception skips this line; otherwise the
            ' result always has exactly one "|" separator.
            progInfo = startTime & "|" & progName
        Catch ex As Exception
            ' Errors are passed to showError and not thrown, so callers always get a string.
            showError(ex.ToString)
        End Try

        Return progInfo
    End Function

    ''' <summary>
    ''' Scales a design width in steps. For example, 100 with scaleX 2 gives 200; landscape then
    ''' makes it 267 (266.6 rounded up), and widescreen makes it 334 (333.75 rounded up).
    ''' </summary>
    Private Function getScaledWidth(ByVal width As Integer) As Integer
        width *= scaleX

        ' Math.Ceiling returns a Double, and the assignment converts it back to Integer. The
        ' landscape and widescreen factors multiply together when both are set.
        If landscape Then width = Math.Ceiling(width * 1.333)

        If widescreen Then width = Math.Ceiling(width * 1.25)

        Return width
    End Function

#End Region

End Class
