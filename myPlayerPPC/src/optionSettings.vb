''' <summary>
''' User preferences kept as assembly-visible fields with their default values; nothing in this
''' class loads, saves or validates them, so each default holds until other code assigns a value.
''' </summary>
Public Class optionSettings

    Friend debugmode As Boolean = False
    ''' <summary>
    ''' Defaults to public debugging, the mode that keeps private details out of logs.
    ''' </summary>
    Friend debugpublic As Boolean = True

    Friend registrationKey As String = ""

    Friend playerPref As String = "custom"
    Friend shellexecute As Boolean = False
    Friend cmdline As String = "\Program Files\CorePlayer\player.exe"
    ''' <summary>
    ''' Argument templates default to the single token %link%, here and for the rtmp, tv and radio
    ''' player settings below.
    ''' </summary>
    Friend cmdlineArgs As String = "%link%"

    ''' <summary>
    ''' Quality defaults: wifi for ordinary streams and server streams, and 3g for digital TV.
    ''' </summary>
    Friend defaultStream As String = "wifi"
    Friend defaultStreamServer As String = "wifi"
    Friend defaultStreamDTV As String = "3g"
    Friend thumbQuality As String = "86_48"
    Friend defaultView As String = "digital_tv"
    Friend loadNowNext As Boolean = True

    Friend fontSize As String = "normal"

    Friend labelSpacing As String = "normal"
    Friend autoUpdate As Boolean = True
    Friend touchFlo As Boolean = True
    Friend itvPlayerMax As Integer = 5
    Friend showBBCLiveTV As Boolean = False
    Friend limitTVFeeds As Boolean = False
    Friend streamSetting As String = "myplayer"
    Friend streamVLC As Boolean = False
    Friend mandatoryOnly As Boolean = False
    Friend serverpublicIP As String = ""
    Friend serverprivateIP As String = ""
    Friend streamingCodec As String = "H264"
    Friend streamingPort As Integer = 8080
    Friend telnetPort As Integer = 21
    Friend telnetPwd As String = ""

    Friend rtmp_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend rtmp_cmdlineArgs As String = "%link%"
    Friend rtmp_streamSetting As String = "myplayer"

    Friend tv_cmdline As String = "\Windows\wmplayer.exe"
    Friend tv_cmdlineArgs As String = "%link%"
    Friend tv_streamSetting As String = "direct"

    Friend radio_cmdline As String = "\Program Files\CorePlayer\player.exe"
    Friend radio_cmdlineArgs As String = "%link%"
    Friend radio_streamSetting As String = "direct"

    ''' <summary>
    ''' A relative folder name by default, not a full path.
    ''' </summary>
    Friend downloadPath As String = "Downloads"
    Friend resumeDownloadOnStart As Boolean = False
    Friend resumeNextOnCompletion As Boolean = False
    Friend autoReconnect As Boolean = False
    Friend keepAlive As Boolean = False

    Friend librarySortOrder As String = "date"

    Friend spotifyUser As String = ""
    Friend spotifyPwd As String = ""
    Friend showAlbumCovers As Boolean = False
    Friend maxSpotifyResults As Integer = 10

    ''' <summary>
    ''' The note_ flags all start False.
    ''' </summary>
    Friend note_globalTV As Boolean = False
    Friend note_commError As Boolean = False
    Friend note_iPlayerDownloadLocal As Boolean = False
    Friend note_iPlayerDownloadServer As Boolean = False
    Friend note_EPLHighlights As Boolean = False
    Friend note_GPRSUsage As Boolean = False
    Friend note_digitalTV As Boolean = False
    Friend note_wifiDTV As Boolean = False

End Class
