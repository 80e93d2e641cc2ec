Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Rebuilds the whole menu bar from current state. One of four layouts is chosen, in order: the
    ''' full main menu when no panel is showing, Done/Edit for the search history or channel manager
    ''' panel, Back for the account panel, and Delete/Done or Save/Cancel for any other settings
    ''' panel. Any exception during the build goes to showError as text and is not passed to the
    ''' caller.
    ''' </summary>
    Friend Sub showMenu()
        ' Menu items belong to the UI thread. From a worker thread the call is marshalled there
        ' with Invoke, which waits for the rebuild to finish; this same method then runs on the UI
        ' thread and takes the Else branch.
        If Me.InvokeRequired Then
            Dim d As New showMenuDelegate(AddressOf showMenu)
            Me.Invoke(d)
        Else
            Try
                ' Clearing first means repeated calls replace the menu rather than add to it.
                mainMenu1.MenuItems.Clear()

                _menuList = New ArrayList

                ' The main menu appears only when the options panel holds no controls and no
                ' account panel exists. And evaluates both sides, so _optionsPanel is read even
                ' when an account panel is open.
                If _optionsPanel.Controls.Count = 0 And _accountPanel Is Nothing Then
                    ' Create a menuItem object for File.
                    Dim filemenu As MenuItem
                    filemenu = New MenuItem
                    filemenu.Text = "Menu"
                    ' Add File object to MainMenu.
                    Me.mainMenu1.MenuItems.Add(filemenu)

                    Dim viewMenu As MenuItem
                    viewMenu = New MenuItem
                    viewMenu.Text = "View"
                    Me.mainMenu1.MenuItems.Add(viewMenu)

                    ' View is recorded in _menuList but Menu is not.
                    _menuList.Add(viewMenu)

                    Dim searchMenu As MenuItem

                    searchMenu = New MenuItem
                    ' With an empty history the Recent Searches item is created but never
                    ' attached.
                    If _searchHistory.Count > 0 Then
                        searchMenu.Text = "Recent Searches"
                        _menuList.Add(searchMenu)
                        filemenu.MenuItems.Add(searchMenu)

                        ' The first pass only counts. The Video and Music headings appear only
                        ' when both kinds of entry exist.
                        Dim count As Integer = 0
                        Dim videoCount As Integer = 0
                        For x As Integer = 0 To _searchHistory.Count - 1
                            If _searchHistory.Item(x).ToString().EndsWith("[sp]") Then
                                videoCount = videoCount + 1
                            Else
                                count = count + 1
                            End If
                        Next

                        ' Video and Music are always created but attached only when both counts
                        ' are above zero; otherwise entries go straight under Recent Searches.
                        ' Example: history {"news", "jazz[sp]"} gives count 1 and videoCount 1, so
                        ' both headings appear, with "news" under Video and "jazz" under Music.
                        Dim menuVideo As MenuItem = New MenuItem
                        menuVideo.Text = "Video"
                        If count > 0 And videoCount > 0 Then searchMenu.MenuItems.Add(menuVideo)
                        Dim menuMusic As MenuItem = New MenuItem
                        menuMusic.Text = "Music"
                        If count > 0 And videoCount > 0 Then searchMenu.MenuItems.Add(menuMusic)

                        ' The second pass places each entry. Its tests match the attach test
                        ' above: a marked entry goes under Music only when plain entries also
                        ' exist, and a plain entry goes under Video only when marked ones exist.
                        ' An entry therefore never lands in an unattached submenu.
                        For x As Integer = 0 To _searchHistory.Count - 1
                            If _searchHistory.Item(x).ToString().EndsWith("[sp]") Then
                                Dim menuSP As MenuItem = New MenuItem
                                ' Replace removes every "[sp]" in the text, not only the trailing
                                ' one. The menu then shows the text without the marker.
                                menuSP.Text = _searchHistory(x).ToString().Replace("[sp]", "")
                                If count > 0 Then
                                    menuMusic.MenuItems.Add(menuSP)
                                Else
                                    searchMenu.MenuItems.Add(menuSP)
                                End If

                                AddHandler menuSP.Click, AddressOf menuSearch
                            Else
                                Dim menuItem As MenuItem = New MenuItem
                                menuItem.Text = _searchHistory.Item(x).ToString()
                                'Get and Set the Search Value
                                If videoCount > 0 Then
                                    menuVideo.MenuItems.Add(menuItem)
                                Else
                                    searchMenu.MenuItems.Add(menuItem)
                                End If
                                AddHandler menuItem.Click, AddressOf menuSearch
                            End If
                        Next

                        ' A caption of "-" is drawn as a separator line by Windows Forms menus.
                        Dim seperator As MenuItem = New MenuItem
                        seperator.Text = "-"
                        searchMenu.MenuItems.Add(seperator)

                        Dim historyMenu As MenuItem = New MenuItem
                        ' With both headings the label reads "History". With one flat list it
                        ' reads "Manage History", for example {"jazz[sp]", "rock[sp]"}, where
                        ' count is 0. Both labels open showSearchHistory.
                        If count > 0 And videoCount > 0 Then
                            historyMenu.Text = "History"
                        Else
                            historyMenu.Text = "Manage History"
                        End If
                        searchMenu.MenuItems.Add(historyMenu)
                        AddHandler historyMenu.Click, AddressOf showSearchHistory
                    End If

                    'Create OPTIONS Link
                    Dim settingMenu As MenuItem

                    ' Options is added in both layouts.
                    settingMenu = New MenuItem
                    settingMenu.Text = "Options"
                    filemenu.MenuItems.Add(settingMenu)
                    AddHandler settingMenu.Click, AddressOf showOptions

                    ' The full player layout gets Stream Settings and Font Size. Any other
                    ' application name gets the music-service settings item instead.
                    If _applicationName = "myPlayer" Then
                        settingMenu = New MenuItem
                        settingMenu.Text = "Stream Settings"
                        _menuList.Add(settingMenu)
                        filemenu.MenuItems.Add(settingMenu)
                        AddHandler settingMenu.Click, AddressOf showStreamSettings

                        settingMenu = New MenuItem
                        settingMenu.Text = "Font Size"
                        _menuList.Add(settingMenu)
                        filemenu.MenuItems.Add(settingMenu)

                        Dim fontMenu As MenuItem
                        fontMenu = New MenuItem
                        fontMenu.Text = "Smallest"
                        AddHandler fontMenu.Click, AddressOf MenuFontSmallest_Click
                        ' Comparison is in lower case, so "Small" and "SMALL" tick the same item.
                        ' If fontSize matches none of the listed values, no font item is ticked.
                        ' fontSize must not be Nothing here.
                        If _options.fontSize.ToLower = "smallest" Then
                            fontMenu.Checked = True
                        Else
                            fontMenu.Checked = False
                        End If
                        _menuFontSmallest = fontMenu
                        settingMenu.MenuItems.Add(fontMenu)

                        fontMenu = New MenuItem
                        fontMenu.Text = "Small"
                        AddHandler fontMenu.Click, AddressOf MenuFontSmall_Click
                        If _options.fontSize.ToLower = "small" Then
                            fontMenu.Checked = True
                        Else
                            fontMenu.Checked = False
                        End If
                        _menuFontSmall = fontMenu
                        settingMenu.MenuItems.Add(fontMenu)

                        fontMenu = New MenuItem
                        fontMenu.Text = "Normal"
                        AddHandler fontMenu.Click, AddressOf MenuFontNormal_Click
                        If _options.fontSize.ToLower = "normal" Then
                            fontMenu.Checked = True
                        Else
                            fontMenu.Checked = False
                        End If
                        _menuFontNormal = fontMenu
                        settingMenu.MenuItems.Add(fontMenu)

                        ' Large appears only on 800-pixel screens in either orientation, such as
                        ' 480x800 or 800x480. On other screens _menuFontLarge keeps any item from
                        ' an earlier build.
                        If screenWidth = 800 Or screenHeight = 800 Then
                            fontMenu = New MenuItem
                            fontMenu.Text = "Large"
                            AddHandler fontMenu.Click, AddressOf MenuFontLarge_Click
                            If _options.fontSize.ToLower = "large" Then
                                fontMenu.Checked = True
                            Else
                                fontMenu.Checked = False
                            End If
                            _menuFontLarge = fontMenu
                            settingMenu.MenuItems.Add(fontMenu)

                        End If
                    Else
                        settingMenu = New MenuItem
                        settingMenu.Text = "Spotify Settings"
                        _menuList.Add(settingMenu)
                        filemenu.MenuItems.Add(settingMenu)
                        AddHandler settingMenu.Click, AddressOf showSpotifySettings
                    End If


                    ' Builds the Standard and Low items. Their check marks come from defaultStream
                    ' matching "wifi" or "3g" in any case, and the items are kept in
                    ' _menuStreamWifi and _menuStream3G.
                    If _applicationName = "myPlayer" Then
                        settingMenu = New MenuItem
                        settingMenu.Text = "Stream Quality"
                        _menuList.Add(settingMenu)

                        Dim streamMenu As MenuItem
                        streamMenu = New MenuItem
                        streamMenu.Text = "Standard"
                        AddHandler streamMenu.Click, AddressOf MenuStreamWifi_Click
                        If _options.defaultStream.ToLower = "wifi" Then
                            streamMenu.Checked = True
                        Else
                            streamMenu.Checked = False
                        End If
                        _menuStreamWifi = streamMenu

                        streamMenu = New MenuItem
                        streamMenu.Text = "Low"
                        AddHandler streamMenu.Click, AddressOf MenuStream3G_Click
                        If _options.defaultStream.ToLower = "3g" Then
                            streamMenu.Checked = True
                        Else
                            streamMenu.Checked = False
                        End If
                        _menuStream3G = streamMenu
                    End If

                    ' About, Help and Exit are added in that order at the end of the Menu list.
                    ' For the Lite and Pro editions, Upgrade goes between Help and Exit.
                    Dim loginSeperator As MenuItem
                    loginSeperator = New MenuItem
                    loginSeperator.Text = "About"
                    AddHandler loginSeperator.Click, AddressOf MenuAbout_Click
                    filemenu.MenuItems.Add(loginSeperator)


                    Dim loginLink As MenuItem
                    loginLink = New MenuItem
                    loginLink.Text = "Help"
                    AddHandler loginLink.Click, AddressOf clickAboutLink
                    filemenu.MenuItems.Add(loginLink)

                    ' Upgrade needs the full player name and an edition of Lite or Pro. Premium
                    ' does not get it.
                    If _applicationName = "myPlayer" And (_applicationType = "Lite" Or _applicationType = "Pro") Then
                        Dim proUpgradeLink As MenuItem
                        proUpgradeLink = New MenuItem
                        proUpgradeLink.Text = "Upgrade"

                        AddHandler proUpgradeLink.Click, AddressOf showUpgrade
                        filemenu.MenuItems.Add(proUpgradeLink)
                    End If

                    'Create File Close Item.
                    Dim exitMenu As MenuItem
                    exitMenu = New MenuItem
                    exitMenu.Text = "Exit"

                    AddHandler exitMenu.Click, AddressOf MenuExit_Click
                    filemenu.MenuItems.Add(exitMenu)

                    'Create Downloads Menus
                    If _applicationName = "myPlayer" Then
                        ' The full layout fills View in order: Downloads, a separator, the genre
                        ' menu, Catch Up providers, Sport, Live TV, Live Radio, then Set as
                        ' Default.
                        Dim downloadHeader As MenuItem
                        downloadHeader = New MenuItem
                        downloadHeader.Text = "Downloads"
                        viewMenu.MenuItems.Add(downloadHeader)

                        Dim downloadMenu As MenuItem
                        downloadMenu = New MenuItem

                        downloadMenu.Text = "Library"
                        AddHandler downloadMenu.Click, AddressOf showDownloadLibrary
                        downloadHeader.MenuItems.Add(downloadMenu)

                        downloadMenu = New MenuItem
                        downloadMenu.Text = "Settings"
                        AddHandler downloadMenu.Click, AddressOf showLibrarySettings
                        downloadHeader.MenuItems.Add(downloadMenu)

                        'Create Video Menu Option
                        Dim videoMenu As MenuItem
                        videoMenu = New MenuItem

                        videoMenu.Text = "-"
                        viewMenu.MenuItems.Add(videoMenu)

                        videoMenu = New MenuItem
                        videoMenu.Text = "BBC iPlayer"
                        viewMenu.MenuItems.Add(videoMenu)

                        Dim subMenu As MenuItem
                        subMenu = New MenuItem
                        subMenu.Text = "Recently Added"
                        ' Checked is copied from the item built on the previous call before the
                        ' field is pointed at the new item. The field is read before it is
                        ' replaced, so it must already hold an item when showMenu first runs.
                        subMenu.Checked = _menuBBCCatchUp.Checked
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        _menuBBCCatchUp = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        ' Genre items share MenuCatchUp_Click but are not stored in fields, so
                        ' they carry no check mark across rebuilds.
                        subMenu = New MenuItem
                        subMenu.Text = "Comedy"
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Drama"
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Entertainment"
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Factual"
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Music"
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "News"
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Sport"
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        videoMenu.MenuItems.Add(subMenu)

                        ' "Other" has no Click handler. It only opens the regional and specialist
                        ' items beneath it.
                        subMenu = New MenuItem
                        subMenu.Text = "Other"
                        videoMenu.MenuItems.Add(subMenu)

                        Dim subsubmenu As MenuItem
                        subsubmenu = New MenuItem
                        subsubmenu.Text = "Childrens"
                        AddHandler subsubmenu.Click, AddressOf MenuCatchUp_Click
                        subMenu.MenuItems.Add(subsubmenu)

                        subsubmenu = New MenuItem
                        subsubmenu.Text = "Films"
                        AddHandler subsubmenu.Click, AddressOf MenuCatchUp_Click
                        subMenu.MenuItems.Add(subsubmenu)

                        subsubmenu = New MenuItem
                        subsubmenu.Text = "Northern Ireland"
                        AddHandler subsubmenu.Click, AddressOf MenuCatchUp_Click
                        subMenu.MenuItems.Add(subsubmenu)

                        subsubmenu = New MenuItem
                        subsubmenu.Text = "Religion and Ethics"
                        AddHandler subsubmenu.Click, AddressOf MenuCatchUp_Click
                        subMenu.MenuItems.Add(subsubmenu)

                        subsubmenu = New MenuItem
                        subsubmenu.Text = "Scotland"
                        AddHandler subsubmenu.Click, AddressOf MenuCatchUp_Click
                        subMenu.MenuItems.Add(subsubmenu)

                        subsubmenu = New MenuItem
                        subsubmenu.Text = "Wales"
                        AddHandler subsubmenu.Click, AddressOf MenuCatchUp_Click
                        subMenu.MenuItems.Add(subsubmenu)

                        videoMenu = New MenuItem
                        videoMenu.Text = "Catch Up"

                        viewMenu.MenuItems.Add(videoMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "BBC Radio"
                        ' The first Catch Up item follows the same copy-then-replace rule for its
                        ' tick.
                        subMenu.Checked = _menuBBCRadio.Checked
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click

                        _menuBBCRadio = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        ' Pro and Premium editions get three more providers before the provider
                        ' that every edition gets.
                        If _applicationType = "Pro" Or _applicationType = "Premium" Then
                            subMenu = New MenuItem
                            subMenu.Text = "Four On Demand"
                            videoMenu.MenuItems.Add(subMenu)
                            ' addDynamicMenu receives the item after it is attached to its parent.
                            ' If the item still has no children, it becomes the clickable entry
                            ' and is stored in its field. If children were added, the field keeps
                            ' its previous item and no Click handler is attached.
                            addDynamicMenu(subMenu)
                            If subMenu.MenuItems.Count = 0 Then
                                subMenu.Checked = _menuFourOnDemand.Checked
                                _menuFourOnDemand = subMenu
                                AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                            End If

                            subMenu = New MenuItem
                            subMenu.Text = "Five On Demand"
                            videoMenu.MenuItems.Add(subMenu)
                            addDynamicMenu(subMenu)
                            If subMenu.MenuItems.Count = 0 Then
                                subMenu.Checked = _menuFiveOnDemand.Checked
                                _menuFiveOnDemand = subMenu
                                AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                            End If

                            subMenu = New MenuItem
                            subMenu.Text = "MSN Video"
                            videoMenu.MenuItems.Add(subMenu)
                            addDynamicMenu(subMenu)
                            If subMenu.MenuItems.Count = 0 Then
                                subMenu.Checked = _menuMSNVideo.Checked
                                _menuMSNVideo = subMenu
                                AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                            End If
                        End If

                        ' This provider is added for every edition and uses the same rule:
                        ' children, or a clickable item.
                        subMenu = New MenuItem
                        subMenu.Text = "SBS Australia"
                        videoMenu.MenuItems.Add(subMenu)
                        addDynamicMenu(subMenu)
                        If subMenu.MenuItems.Count = 0 Then
                            subMenu.Checked = _menuSBS.Checked
                            _menuSBS = subMenu
                            AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        End If

                        videoMenu = New MenuItem
                        videoMenu.Text = "Sport"
                        viewMenu.MenuItems.Add(videoMenu)

                        subMenu = New MenuItem
                        ' Without Pro or Premium the first Sport item is skipped. The single
                        ' MenuItem created above is then reused as European Football, so no blank
                        ' item is left.
                        If _applicationType = "Pro" Or _applicationType = "Premium" Then
                            subMenu.Text = "Premier League"
                            subMenu.Checked = _menuPremLeague.Checked
                            AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                            _menuPremLeague = subMenu
                            videoMenu.MenuItems.Add(subMenu)

                            subMenu = New MenuItem
                        End If
                        subMenu.Text = "European Football"
                        subMenu.Checked = _menuEuropeanFootball.Checked
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        _menuEuropeanFootball = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Other Highlights"
                        subMenu.Checked = _menuHighlights.Checked
                        AddHandler subMenu.Click, AddressOf MenuCatchUp_Click
                        _menuHighlights = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        videoMenu = New MenuItem
                        videoMenu.Text = "Live TV"
                        viewMenu.MenuItems.Add(videoMenu)

                        ' Favourites and Digital TV share MenuLiveTV_Click, while Full Index has
                        ' its own handler. Manage TV and Manage Radio both open
                        ' showManageChannels.
                        subMenu = New MenuItem
                        subMenu.Text = "Favourites"
                        subMenu.Checked = _menuLiveTV.Checked
                        AddHandler subMenu.Click, AddressOf MenuLiveTV_Click
                        _menuLiveTV = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Digital TV (UK)"
                        subMenu.Checked = _menuLiveHDTV.Checked
                        AddHandler subMenu.Click, AddressOf MenuLiveTV_Click
                        _menuLiveHDTV = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Full Index"
                        subMenu.Checked = _menuLiveTVIndex.Checked
                        AddHandler subMenu.Click, AddressOf MenuLiveTVIndex_Click
                        _menuLiveTVIndex = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Manage TV"
                        AddHandler subMenu.Click, AddressOf showManageChannels
                        videoMenu.MenuItems.Add(subMenu)

                        'Adding Radio Menu
                        videoMenu = New MenuItem
                        videoMenu.Text = "Live Radio"
                        viewMenu.MenuItems.Add(videoMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Favourites"
                        subMenu.Checked = _menuLiveRadio.Checked
                        AddHandler subMenu.Click, AddressOf MenuLiveRadio_Click
                        _menuLiveRadio = subMenu
                        videoMenu.MenuItems.Add(subMenu)

                        subMenu = New MenuItem
                        subMenu.Text = "Manage Radio"
                        AddHandler subMenu.Click, AddressOf showManageChannels
                        videoMenu.MenuItems.Add(subMenu)

                        'Create Set Default Menu
                        Dim defaultMenu As MenuItem
                        ' Set as Default is the last View item and calls setDefaultView.
                        defaultMenu = New MenuItem

                        defaultMenu.Text = "Set as Default"

                        AddHandler defaultMenu.Click, AddressOf setDefaultView
                        viewMenu.MenuItems.Add(defaultMenu)
                    Else
                        ' Music-service layout. View holds the service item, with its tick read
                        ' from _menuSpotify; this method never replaces that field.
                        Dim spotifyMenu As MenuItem = New MenuItem
                        spotifyMenu.Text = "Spotify"
                        spotifyMenu.Checked = _menuSpotify.Checked
                        AddHandler spotifyMenu.Click, AddressOf MenuCatchUp_Click
                        viewMenu.MenuItems.Add(spotifyMenu)

                        'Spotify PlayList

                        Dim getPlaylistID As String

                        ' Extracts the "playlists=" value. Adding 10 skips the ten characters of
                        ' "playlists=". Example: "...?playlists=abc&n=1" gives "abc". The delete
                        ' item appears only when an "&" follows the value and the value lacks
                        ' "[list]". A value at the very end of the URL adds nothing.
                        If _baseURL.IndexOf("playlists=") > -1 Then
                            getPlaylistID = _baseURL.Substring(_baseURL.IndexOf("playlists=") + 10)
                            If getPlaylistID.IndexOf("&") > -1 Then
                                getPlaylistID = getPlaylistID.Substring(0, getPlaylistID.IndexOf("&"))

                                If getPlaylistID.IndexOf("[list]") = -1 Then
                                    spotifyMenu = New MenuItem
                                    spotifyMenu.Text = "Delete Cached Play List"
                                    AddHandler spotifyMenu.Click, AddressOf MenuCatchUp_Click
                                    viewMenu.MenuItems.Add(spotifyMenu)
                                End If
                            End If
                        End If
                    End If
                ElseIf _optionsPanel.Name = "SearchHistory" Or _optionsPanel.Name = "ManageChannels" Then
                    ' Reached when a panel is showing and its name is SearchHistory or
                    ' ManageChannels. This test comes before the account-panel test, so these
                    ' names win even when _accountPanel is set. Done calls saveCustomChannels for
                    ' the channel manager and closeDialog for the history.
                    Dim doneOption As MenuItem
                    doneOption = New MenuItem
                    doneOption.Text = "Done"
                    If _optionsPanel.Name = "ManageChannels" Then
                        AddHandler doneOption.Click, AddressOf saveCustomChannels
                    Else
                        AddHandler doneOption.Click, AddressOf closeDialog
                    End If
                    Me.mainMenu1.MenuItems.Add(doneOption)


                    ' Only the channel manager gets a second Edit command.
                    If _optionsPanel.Name = "ManageChannels" Then
                        Dim editOption As MenuItem
                        editOption = New MenuItem
                        editOption.Text = "Edit"
                        AddHandler editOption.Click, AddressOf editChannel
                        Me.mainMenu1.MenuItems.Add(editOption)
                    End If
                ElseIf Not _accountPanel Is Nothing Then

                    ' Back is shown by default. The first loop hides it while a control named
                    ' "label_status" reads exactly "Processing ...". The second loop shows it
                    ' again whenever "link_addmore" is visible. DirectCast throws if a control
                    ' with either name is of another type, and the Catch below reports that.
                    Dim displayExitLink As Boolean = True


                    For Each x As Control In _accountPanel.Controls
                        If x.Name = "label_status" AndAlso DirectCast(x, Label).Text = "Processing ..." Then
                            displayExitLink = False
                            Exit For
                        End If
                    Next

                    For Each x As Control In _accountPanel.Controls
                        If x.Name = "link_addmore" AndAlso DirectCast(x, LinkLabel).Visible Then
                            displayExitLink = True
                            Exit For
                        End If
                    Next

                    ' With Back hidden the menu bar stays empty, because it was cleared at the
                    ' start.
                    If displayExitLink Then
                        Dim closeAccount As MenuItem
                        closeAccount = New MenuItem
                        closeAccount.Text = "Back"
                        AddHandler closeAccount.Click, AddressOf closeAccountPanel
                        Me.mainMenu1.MenuItems.Add(closeAccount)
                    End If

                Else
                    ' Remaining panels: the download library gets Delete and Done, and every other
                    ' name gets Save and Cancel.
                    Dim saveOption As MenuItem
                    saveOption = New MenuItem


                    ' In the library, Delete calls deleteEpisodeFromDevice and Done calls
                    ' cancelOptions.
                    If _optionsPanel.Name = "DownloadLibrary" Then

                        saveOption.Text = "Delete"
                        AddHandler saveOption.Click, AddressOf deleteEpisodeFromDevice
                        Me.mainMenu1.MenuItems.Add(saveOption)

                        Dim cancelOption As MenuItem
                        cancelOption = New MenuItem
                        cancelOption.Text = "Done"
                        AddHandler cancelOption.Click, AddressOf cancelOptions
                        Me.mainMenu1.MenuItems.Add(cancelOption)

                    Else

                        saveOption.Text = "Save"

                        ' The Save handler is chosen by panel name. For a name not listed, Save is
                        ' still added but nothing is attached to its Click.
                        If _optionsPanel.Name = "Options" Then
                            AddHandler saveOption.Click, AddressOf saveOptions
                        ElseIf _optionsPanel.Name = "StreamSettings" Then
                            AddHandler saveOption.Click, AddressOf saveStreamSettings
                        ElseIf _optionsPanel.Name = "EditChannel" Then
                            AddHandler saveOption.Click, AddressOf saveChannel
                        ElseIf _optionsPanel.Name = "DownloadSettings" Then
                            AddHandler saveOption.Click, AddressOf saveDownloadSettings
                        ElseIf _optionsPanel.Name = "SpotifySettings" Then
                            AddHandler saveOption.Click, AddressOf saveSpotifySettings
                        ElseIf _optionsPanel.Name = "Upgrade" Then
                            AddHandler saveOption.Click, AddressOf saveUpgradeKey
                        End If

                        Me.mainMenu1.MenuItems.Add(saveOption)

                        Dim cancelOption As MenuItem
                        cancelOption = New MenuItem
                        cancelOption.Text = "Cancel"
                        ' Cancel on the channel editor calls closeDialog. Every other panel uses
                        ' cancelOptions.
                        If _optionsPanel.Name = "EditChannel" Then
                            AddHandler cancelOption.Click, AddressOf closeDialog
                        Else
                            AddHandler cancelOption.Click, AddressOf cancelOptions
                        End If
                        Me.mainMenu1.MenuItems.Add(cancelOption)
                    End If


                End If

                ' Called after whichever layout was built, on every rebuild while _updateMandatory
                ' is True.
                If _updateMandatory Then disableApplication()

            Catch ex As Exception
                ' Any exception from the build is reported with its full ToString text. Items
                ' added before the exception stay on the menu bar.
                showError(ex.ToString())
            End Try
        End If
    End Sub
End Class
