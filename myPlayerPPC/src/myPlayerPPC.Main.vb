' Hosts the player's main window on a device whose native calls come from coredll. Main runs the
' form's default instance, and InitializeComponent builds a menu holding only Exit, a hidden text
' box and button, and a timer. The many fields hold shared state for navigation, menus, selection,
' scrolling, channel lists, image caching and device identity, all starting at empty or sentinel
' values. The helper functions fetch text over HTTP and cut values out of it by searching for
' marker strings, returning an empty result when a marker is absent. Other helpers clean strings
' for display or file names and turn TV guide text into a time and description.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run first, because every control field is Nothing until it has run.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Shared Sub Main()
        ' Application.Run blocks until the form closes. Because it shows the default instance,
        ' code that uses My.Forms.myPlayerPPC reaches this same window.
        Application.Run(My.Forms.myPlayerPPC)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True only for an explicit Dispose, not finalization. InitializeComponent
        ' never assigns components, so the Nothing check is what keeps this line from throwing.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call must still run when components is Nothing, so that the form releases its
        ' own window resources.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu
    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these controls. The text box and button are
    ''' created hidden with placeholder text, so other code has to show them and fill them in.
    ''' </summary>
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents MenuRoot As System.Windows.Forms.MenuItem
    Friend WithEvents MenuExit As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The interval is 10 ms, but setup never enables the timer, so it ticks only once Enabled is
    ''' set.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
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

    'member variables
    Private WithEvents mypanel As New Panel
    ''' <summary>
    ''' Stays Nothing until a list is created; assigning it to this WithEvents field is what hooks
    ''' its event handlers.
    ''' </summary>
    Private WithEvents klist As Scroller.KList = Nothing

    ''' <summary>
    ''' A bitmap the size of the whole physical screen, not just the client area. It is made once,
    ''' when the form is created.
    ''' </summary>
    Private bufferBitmap As New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
    ''' <summary>
    ''' Nothing until a Graphics object is made for bufferBitmap; code that draws through it needs
    ''' that to have happened.
    ''' </summary>
    Private bufferGraphics As Graphics = Nothing

    Private timerCount As Integer = 0
    Private contentLoaded As Boolean = False

    ''' <summary>
    ''' None of the four worker thread objects exists until one is created and assigned here.
    ''' </summary>
    Private lThread As LoadingThread = Nothing
    Private eThread As EpisodeThread = Nothing
    Private aThread As ActiveThread = Nothing
    Private bThread As BufferThread = Nothing

    Private _updateError As Boolean = False

    ''' <summary>
    ''' Zero and empty strings stand for a device that is not yet identified.
    ''' </summary>
    Private _deviceId As Integer = 0
    Private _deviceGuid As String = ""
    Private _deviceInfo As String = ""
    Private _deviceEmail As String = ""

    ''' <summary>
    ''' fontSize below reads its setting from this object, so it must be created with the form.
    ''' </summary>
    Private _options As New optionSettings

    Private _assemblyName As String = "myPlayerPPC"
    Private _applicationName As String = "myPlayer"

    Private _latestVersion As String = ""
    Private _autoUpdate As Boolean = False
    Private _updateMandatory As Boolean = False
    Private _regKeyStatus As String = ""
    Private _notificationURL As String = ""
    ''' <summary>
    ''' Collections start empty rather than Nothing, so code can add to them without checking first.
    ''' </summary>
    Private _notesRead As New ArrayList
    Private _privateMessage As String = ""
    ''' <summary>
    ''' The product tier defaults to Lite until some other value is set.
    ''' </summary>
    Private _applicationType As String = "Lite"
    Private _restrictionInfo As String = ""
    Private _IPCountry As String = ""


    Private _splashScreen As PictureBox = Nothing
    Private _splashLogo As PictureBox = Nothing
    Private _splashVersion As Label = Nothing

    Private _headerLogo As PictureBox = Nothing
    Private _footerLabel As Label = Nothing

    Private _searchBox As TextBox = Nothing

    Private _baseURL As String = ""

    Private _searchValue As String = ""
    Private _prevPage As String = ""
    Private _pageHistory As New ArrayList

    Private _loadingPanel As New Panel
    Private _optionsPanel As New Panel

    Private _prevPanel As Panel = Nothing
    Private _infoPanel As Panel = Nothing
    Private _accountPanel As Panel = Nothing
    Private _streamPanel As Panel = Nothing

    Private _gifAnimator As New GIFAnimator

    Private _searchHistory As New ArrayList

    Private _hasNext As Boolean = False
    Private _hasPrev As Boolean = False

    Private _dialogVisible As Boolean = False

    Private _tvGuideDetails As String = ""

    Private _additionalLiveTVChannels As New ArrayList
    Private _customLiveTVChannels As New ArrayList

    Private _defaultLiveRadioStations As New ArrayList
    Private _additionalLiveRadioStations As New ArrayList
    Private _customLiveRadioStations As New ArrayList

    Private _selectionFrame As PictureBox = Nothing
    Private _selectionFrameSmall As PictureBox = Nothing
    ''' <summary>
    ''' Index 0 means the first thumbnail starts as the selected one.
    ''' </summary>
    Private _selectionIndex As Integer = 0
    Private _highlight As Control = Nothing
    Private _programmeThumbs As New ArrayList
    Private _programmeCategories As New ArrayList

    Private _moreFrame As PictureBox = Nothing
    ''' <summary>
    ''' Starts at -1, which is outside any list index, so no entry is selected at first.
    ''' </summary>
    Private _moreIndex As Integer = -1
    Private _moreLinks As New ArrayList

    ''' <summary>
    ''' Starts at -1, meaning no split position has been recorded.
    ''' </summary>
    Private _sectionSplit As Integer = -1

    ''' <summary>
    ''' Scroll and drag positions start at zero, so nothing is offset before the first drag.
    ''' </summary>
    Private _scrollOffset As Integer = 0
    Private _slidingY As Integer = 0
    Private _startY As Integer = 0

    Private _menuList As New ArrayList
    Private _processingMenu As Boolean = False
    Private _nonNavigationMenuProcessing As Boolean = False

    Private _menuInterfaceKinetic As New MenuItem
    Private _menuInterfaceStandard As New MenuItem
    Private _refreshPending As Boolean = False
    Private _refreshRetryCount As Integer = 0

    Private _currentHTML As String = ""
    Private _dynamicMenu As New ArrayList


#Region "Global Properties"
    ''' <summary>
    ''' Sent as the UserAgent header when fetching the public mobile episode page in getBBCStreamId.
    ''' </summary>
    Friend useragentBrowse As String = "Mozilla/5.0 (iPhone; U; CPU like Mac OS X; en) AppleWebKit/420.1 (KHTML, like Gecko) Version/3.0 Mobile/3B48b Safari/419.3"
    ''' <summary>
    ''' A separate user agent string is kept for each kind of request: browsing pages, live TV and
    ''' downloads.
    ''' </summary>
    Friend useragentLiveTV As String = "sgh-i900"
    Friend useragentDownload As String = "Apple iPhone v1.1.4 CoreMedia v1.0.0.4A102"

    ''' <summary>
    ''' All of these content addresses use the same server and differ only in their channel and
    ''' category query values.
    ''' </summary>
    Friend urlBBCiPlayer As String = "http://203.0.113.10/content.aspx?channel=iplayer&category=default"
    Friend urlITV As String = "http://203.0.113.10/content.aspx?channel=itv"
    Friend urlHighlights As String = "http://203.0.113.10/content.aspx?channel=highlights"
    Friend urlSpotify As String = "http://203.0.113.10/content.aspx?channel=spotify"
    Friend urlSBS As String = "http://203.0.113.10/content.aspx?channel=sbs"

    Friend urlLiveTV As String = "http://203.0.113.10/content.aspx?channel=hdtv&category=LiveTV"

    Friend programPath As String = ""
    ''' <summary>
    ''' A whole-number multiplier for getScaledWidth. At 1, widths pass through unchanged before any
    ''' landscape or widescreen adjustment.
    ''' </summary>
    Friend scaleX As Integer = 1
    ''' <summary>
    ''' Vertical counterpart of scaleX; it defaults to 1, so heights are unchanged.
    ''' </summary>
    Friend scaleY As Integer = 1
    Friend screenWidth As Integer = 240
    ''' <summary>
    ''' -1 cannot match any real width or height, so a comparison with the first real measurement
    ''' will always register as a change.
    ''' </summary>
    Friend _prevWidth As Integer = -1
    Friend screenHeight As Integer = 320
    Friend _prevHeight As Integer = -1
    ''' <summary>
    ''' Matches the designer ClientSize height of 268, which is the screen height minus the space
    ''' taken by the menu and title bars.
    ''' </summary>
    Friend visibleHeight As Integer = 268
    ''' <summary>
    ''' The point size of the font size option: smallest 6, small 7, large 14, else normal 8.
    ''' </summary>
    Friend ReadOnly Property fontSize() As Integer
        Get
            ' ToLower makes the match case-insensitive, so "Large" gives 14, and any value not
            ' listed, such as "medium", gives 8. A Nothing setting would throw here.
            Select Case _options.fontSize.ToLower
                Case "smallest" : Return 6
                Case "small" : Return 7
                Case "large" : Return 14
                Case Else : Return 8
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Both orientation flags start False, which is the portrait, standard-size layout.
    ''' </summary>
    Friend landscape As Boolean = False
    Friend widescreen As Boolean = False

    ''' <summary>
    ''' Three parallel lists that share an index, with no type checking, so adding to or removing
    ''' from one needs the same change in the others.
    ''' </summary>
    Friend imageCache As New ArrayList
    Friend imageURLs As New ArrayList
    Friend imageResized As New ArrayList

    ''' <summary>
    ''' No telnet connection exists until one is assigned.
    ''' </summary>
    Friend mytelnet As Telnet = Nothing
    Private _customNow As New ArrayList
    Private _customNext As New ArrayList
    Private _itvPlayerEpisodeCount As Integer = 0


#End Region


    Private _processingOptionClick As Boolean = False
    Private _invisibleTextBox As TextBox = Nothing
    ''' <summary>
    ''' Field initializers run in declaration order. _version is declared before the URLs below that
    ''' add it as a ver= query value, so it must stay above them.
    ''' </summary>
    Private _version As String = "2.300"
    Private _key As String = "YOUR_APPLICATION_KEY"
    ''' <summary>
    ''' Each of these addresses gets the version number at construction time, so later changes to
    ''' _version do not reach them.
    ''' </summary>
    Friend urlPremLeague As String = "http://203.0.113.10/content.aspx?channel=premleague&ver=" + _version
    Friend urlFourOnDemand As String = "http://203.0.113.10/content.aspx?channel=four&ver=" + _version
    Friend urlFiveOnDemand As String = "http://203.0.113.10/content.aspx?channel=five&ver=" + _version
    Friend urlMSNVideo As String = "http://203.0.113.10/content.aspx?channel=msn&ver=" + _version
    Friend urlHulu As String = "http://203.0.113.10/content.aspx?channel=hulu&ver=" + _version
    Friend urlLiveHDTV As String = "http://203.0.113.10/content.aspx?channel=hdtv&ver=" + _version
    Friend urlLiveRadio As String = "http://203.0.113.10/content.aspx?channel=radio&platform=WinMobile&ver=" + _version
    Friend IPsite As String = "203.0.113.20"
    Friend IPsignup As String = "203.0.113.30"
    Friend siteuser As String = ""
    Friend sitepwd As String = ""
    ''' <summary>
    ''' Calls the device's native keyboard routine to fake one key press or release as if the user
    ''' had made it.
    ''' </summary>
    Public Declare Sub keybd_event Lib "coredll.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    ''' <summary>
    ''' Passing this flag in dwFlags marks the event as a key release. A Ctrl+C is sent as Ctrl
    ''' down, C down, C up, Ctrl up.
    ''' </summary>
    Private Const KEYEVENTF_KEYUP As Byte = 2
    ''' <summary>
    ''' Standard virtual-key codes for Ctrl, C and V.
    ''' </summary>
    Private Const VK_CONTROL As Byte = 17
    Private Const VK_C As Byte = 67
    Private Const VK_V As Byte = 86

    ''' <summary>
    ''' Returns a stream identifier for an episode, or an empty string on any failure. It first
    ''' tries a lookup on the content server, and if that fails it scrapes the public mobile episode
    ''' page using markers it reads from a configuration response.
    ''' </summary>
    Friend Function getBBCStreamId(ByVal episode As String) As String

        Dim guid As String = ""
        Dim objResponse As Net.HttpWebResponse = Nothing
        Dim objStreamReader As IO.StreamReader = Nothing
        Try
            ' The first attempt asks the content server for a reply that holds a bracketed
            ' [ep=...] tag.
            Dim objRequest As Net.HttpWebRequest = Net.WebRequest.Create("http://203.0.113.10/content.aspx?episodeId=" + episode)
            objResponse = objRequest.GetResponse()
            objStreamReader = New IO.StreamReader(objResponse.GetResponseStream())
            Dim html As String = objStreamReader.ReadToEnd
            objStreamReader.Close()
            objResponse.Close()
            ' The value runs from just after the 4 characters of "[ep=" up to the next "]". For
            ' example, "x[ep=abc12]y" gives "abc12". If there is no "]", guid stays empty and the
            ' fallback runs.
            If html.IndexOf("[ep=") > -1 Then
                Dim epValue As String = html.Substring(html.IndexOf("[ep=") + 4)
                If epValue.IndexOf("]") > -1 Then guid = epValue.Substring(0, epValue.IndexOf("]"))
            End If
            ' The fallback runs only when the first lookup produced nothing.
            If guid = "" Then
                'try legacy method
                Dim strIdentifier As String = "name=""mediaType"" value=""video"""
                Dim strDelimiterStart As String = "name=""version"" value="""
                Dim strDelimiterEnd As String = """"
                ' This configuration reply can replace the markers with pipe-terminated BIPvid=,
                ' BIPver= and BIPver_end= entries.
                objRequest = Net.WebRequest.Create("http://www.appauth.example/Auth/appauth.aspx?BIP=true&ver=" + _version)
                objResponse = objRequest.GetResponse()
                objStreamReader = New IO.StreamReader(objResponse.GetResponseStream())
                html = objStreamReader.ReadToEnd
                objStreamReader.Close()
                objResponse.Close()
                ' Each search works on the text left after the previous one, so the three entries
                ' must come in this order. If an entry has no closing "|", IndexOf gives -1 and
                ' Substring throws. The outer Catch then ends the method with an empty result.
                If html.IndexOf("BIPvid=") > -1 Then
                    html = html.Substring(html.IndexOf("BIPvid=") + 7)
                    strIdentifier = html.Substring(0, html.IndexOf("|"))
                    If html.IndexOf("BIPver=") > -1 Then
                        html = html.Substring(html.IndexOf("BIPver=") + 7)
                        strDelimiterStart = html.Substring(0, html.IndexOf("|"))
                        If html.IndexOf("BIPver_end=") > -1 Then
                            html = html.Substring(html.IndexOf("BIPver_end=") + 11)
                            strDelimiterEnd = html.Substring(0, html.IndexOf("|"))
                        End If
                    End If
                End If
                ' The mobile episode page is fetched with the browse user agent set in the request
                ' header.
                objRequest = Net.WebRequest.Create("http://www.bbc.co.uk/mobile/iplayer/" + episode)
                objRequest.UserAgent = useragentBrowse
                objResponse = objRequest.GetResponse()
                objStreamReader = New IO.StreamReader(objResponse.GetResponseStream())
                Dim tmp As String = objStreamReader.ReadToEnd
                objStreamReader.Close()
                objResponse.Close()
                ' The text between the start and end markers is taken. With the default markers, a
                ' page holding name="version" value="b0abc" gives b0abc.
                If tmp.IndexOf(strDelimiterStart) > -1 Then
                    Dim verTail As String = tmp.Substring(tmp.IndexOf(strDelimiterStart) + strDelimiterStart.Length)
                    If verTail.IndexOf(strDelimiterEnd) > -1 Then guid = verTail.Substring(0, verTail.IndexOf(strDelimiterEnd))
                End If
            End If
        Catch ex As Exception
        Finally
            ' Closes whatever an exception left open. Closing a reader that is already closed has
            ' no further effect.
            If objStreamReader IsNot Nothing Then
                objStreamReader.Close()
            End If
            If objResponse IsNot Nothing Then
                objResponse.Close()
            End If
        End Try
        Return guid

    End Function


    ''' <summary>
    ''' Asks the content server for a download address for the episode, identifying the device by
    ''' encryptDeviceGuid. It returns an empty string if there is no tag or the request fails.
    ''' </summary>
    Friend Function getDownloadURL(ByVal episode As String, ByVal info As Boolean) As String
        Dim url As String = ""
        Dim objstreamreader As IO.StreamReader = Nothing
        Try
            Dim html As String
            Dim req As Net.HttpWebRequest
            Dim res As Net.HttpWebResponse
            Try
                ' info.ToString gives "True" or "False", and ToLower turns this into "true" or
                ' "false" for the query string.
                Dim request As String = "http://203.0.113.10/content.aspx?episode=" + episode + "&download=true&device=" + encryptDeviceGuid() + "&info=" + info.ToString.ToLower
                req = Net.WebRequest.Create(request)
                res = req.GetResponse
                objstreamreader = New IO.StreamReader(res.GetResponseStream())
                html = objstreamreader.ReadToEnd
                If html.IndexOf("[downloadURL=") > -1 Then
                    Dim urlTail As String = html.Substring(html.IndexOf("[downloadURL=") + 13)
                    If urlTail.IndexOf("]") > -1 Then url = urlTail.Substring(0, urlTail.IndexOf("]"))
                End If
            Catch ex As Exception
                ' Unlike getBBCStreamId, failures here are shown to the user through showError,
                ' and the result stays empty.
                showError(ex.ToString)
            End Try
        Finally
            ' Only the reader is closed here; the outer Finally runs even though the inner Catch
            ' has already dealt with the error.
            If objstreamreader IsNot Nothing Then
                objstreamreader.Close()
            End If
        End Try
        getDownloadURL = url
    End Function

    ''' <summary>
    ''' Turns 1 to 12 into English month names. Any other number, including 0 or 13, returns
    ''' "[out_of_range]".
    ''' </summary>
    Friend Function parseMonth(ByVal month As Integer) As String
        Dim str As String = "[out_of_range]"
        Try

            Select Case month
                Case 1
                    str = "January"
                Case 2
                    str = "February"
                Case 3
                    str = "March"
                Case 4
                    str = "April"
                Case 5
                    str = "May"
                Case 6
                    str = "June"
                Case 7
                    str = "July"
                Case 8
                    str = "August"
                Case 9
                    str = "September"
                Case 10
                    str = "October"
                Case 11
                    str = "November"
                Case 12
                    str = "December"
            End Select
        Catch ex As Exception
        End Try
        parseMonth = str
    End Function

    ''' <summary>
    ''' Keeps only ASCII letters and digits, so "Dr. Who (2005)" becomes "DrWho2005". An empty input
    ''' gives an empty result, and a Nothing input throws when Length is read.
    ''' </summary>
    Private Function removeNonAlphaStrict(ByVal value As String) As String
        removeNonAlphaStrict = ""
        Dim newValue As String = ""
        Dim acceptedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim pos As Integer
        For pos = 0 To value.Length - 1
            If acceptedChars.IndexOf(value(pos)) > -1 Then
                newValue += value(pos)
            End If
        Next
        removeNonAlphaStrict = newValue
    End Function

    ''' <summary>
    ''' Keeps letters, digits and a small set of punctuation, and writes each "&amp;" as "and". For
    ''' example, "Tom &amp; Jerry: Part 1/2" becomes "Tom and Jerry Part 12", because ":" and "/"
    ''' are dropped.
    ''' </summary>
    Private Function removeNonFileCompliant(ByVal value As String) As String
        removeNonFileCompliant = ""
        Dim newValue As String = ""
        Dim acceptedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789.-–'()[]£$%, "
        Dim pos As Integer
        For pos = 0 To value.Length - 1
            If acceptedChars.IndexOf(value(pos)) > -1 Then
                newValue += value(pos)
            ElseIf value(pos) = "&" Then
                newValue += "and"
            End If
        Next
        removeNonFileCompliant = newValue
    End Function

    ''' <summary>
    ''' Keeps only digits and dots before parsing, so "£1,299.99" becomes "1299.99", which gives
    ''' 1299.99. Text with no digits or dots gives 0.0. Two or more dots, as in "1.2.3", make
    ''' Double.Parse throw, and that exception reaches the caller.
    ''' </summary>
    Private Function getCurrencyValue(ByVal number As String) As Double
        Dim result As Double = 0.0
        Dim leftSide As String = ""
        Dim acceptedChars As String = "1234567890."
        Dim pos As Integer
        For pos = 0 To number.Length - 1
            If acceptedChars.IndexOf(number(pos)) > -1 Then
                leftSide += number(pos)
            End If
        Next
        If leftside <> "" Then
            result = Double.Parse(leftSide)
        End If
        getCurrencyValue = result
    End Function

    ''' <summary>
    ''' Replace is case-sensitive, so only exact capitalised matches are shortened. For example,
    ''' "Available until 3 September" becomes "Expires: 3 Sep". The May line leaves the text
    ''' unchanged.
    ''' </summary>
    Private Function parseAvailability(ByVal availability As String) As String
        availability = availability.Replace("Available until", "Expires:")
        availability = availability.Replace("January", "Jan")
        availability = availability.Replace("February", "Feb")
        availability = availability.Replace("March", "Mar")
        availability = availability.Replace("April", "Apr")
        availability = availability.Replace("May", "May")
        availability = availability.Replace("June", "Jun")
        availability = availability.Replace("July", "Jul")
        availability = availability.Replace("August", "Aug")
        availability = availability.Replace("September", "Sep")
        availability = availability.Replace("October", "Oct")
        availability = availability.Replace("November", "Nov")
        availability = availability.Replace("December", "Dec")
        parseAvailability = availability
    End Function

    ''' <summary>
    ''' Searches _tvGuideDetails for the "[Click for &lt;keyword&gt;" marker and reads the next two
    ''' table cells. The first cell supplies a title and start time, and the second a description.
    ''' The result is "title|time: description". With no marker the result is "|", and on an
    ''' exception it is " | ".
    ''' </summary>
    Private Function getProgInfo(ByVal keyword As String) As String
        Dim str As String = " | "
        Try
            Dim text As String = _tvGuideDetails
            Dim prog As String
            Dim dur As String = ""
            Dim desc As String = ""
            If text.IndexOf("[Click for " + keyword) > -1 Then
                text = text.Substring(text.IndexOf("[Click for " + keyword))
                If text.IndexOf("<td") > -1 Then
                    text = text.Substring(text.IndexOf("<td") + 3)
                    prog = ""
                    If text.IndexOf("]") > -1 Then
                        ' For a first cell of "[5:30-6:00pm News]", dur becomes "5:30-6:00pm
                        ' News". IndexOf("[") gives -1 when there is no bracket, so the +1 keeps
                        ' the whole text.
                        dur = text.Substring(0, text.IndexOf("]"))
                        dur = dur.Substring(dur.IndexOf("[") + 1)
                        ' The am or pm must come before the first space, so that it belongs to the
                        ' time and not to a word in the title. And evaluates both tests every
                        ' time, without short-circuiting.
                        If dur.IndexOf("am ") > -1 And dur.IndexOf("am") < dur.IndexOf(" ") Then
                            prog = dur.Substring(0, dur.IndexOf("am"))
                            If prog.IndexOf("-") > -1 Then
                                prog = prog.Substring(prog.IndexOf("-") + 1)
                            End If
                            prog += " am:"
                            dur = dur.Substring(dur.LastIndexOf("am ") + 3)
                        ElseIf dur.IndexOf("pm ") > -1 And dur.IndexOf("pm") < dur.IndexOf(" ") Then
                            prog = dur.Substring(0, dur.IndexOf("pm"))
                            If prog.IndexOf("-") > -1 Then
                                prog = prog.Substring(prog.IndexOf("-") + 1)
                            End If
                            prog += " pm:"
                            dur = dur.Substring(dur.LastIndexOf("pm ") + 3)
                        End If
                    End If
                    ' The second cell is cut after its last "am " or "pm ". For example, "[6:00pm
                    ' The bulletin]" gives "The bulletin".
                    If text.IndexOf("<td") > -1 Then
                        text = text.Substring(text.IndexOf("<td") + 3)
                        If text.IndexOf("]") > -1 Then
                            desc = text.Substring(0, text.IndexOf("]"))
                            If desc.LastIndexOf("am ") > -1 Then
                                desc = desc.Substring(desc.LastIndexOf("am ") + 3)
                            ElseIf desc.LastIndexOf("pm ") > -1 Then
                                desc = desc.Substring(desc.LastIndexOf("pm ") + 3)
                            End If
                        End If
                    End If
                    ' Puts the time in front of the description, giving "6:00 pm: The bulletin".
                    ' The final string is then "News|6:00 pm: The bulletin".
                    desc = prog + " " + desc
                End If
            End If
            str = dur + "|" + desc
        Catch ex As Exception
            ' The error is shown, and the result keeps its starting value of " | ", so callers
            ' still get a separator.
            showError(ex.ToString)
        End Try
        getProgInfo = str
    End Function

End Class
