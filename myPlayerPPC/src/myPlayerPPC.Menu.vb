' Builds the form's soft-key menu bar and two full-screen dialogs, Search History and Manage
' Channels. Each dialog method creates a light-gray Panel docked to fill the form and lays out its
' controls in units scaled by getScaledWidth and scaleY. It then stores the panel in _optionsPanel
' and calls showMenu. showMenu clears mainMenu1 and rebuilds it from current state: the Name of
' _optionsPanel, whether that panel holds any controls, and whether _accountPanel is set. This way
' the soft keys match the screen being shown, and the MenuItem fields carry checked state from one
' rebuild to the next.
#Region "Imports"

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO

#End Region

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These start as new MenuItems rather than Nothing, so showMenu can read their Checked value
    ''' on its very first run. showMenu swaps in new instances on each rebuild, and for the stream
    ''' view items it copies Checked from the old instance first, so the selected view survives the
    ''' rebuild.
    ''' </summary>
    Private _menuStreamWifi As New MenuItem
    Private _menuStream3G As New MenuItem
    Private _menuBBCCatchUp As New MenuItem
    Private _menuBBCRadio As New MenuItem
    Private _menuITVCatchUp As New MenuItem
    Private _menuPremLeague As New MenuItem
    Private _menuEuropeanFootball As New MenuItem
    Private _menuHighlights As New MenuItem
    Private _menuFourOnDemand As New MenuItem
    Private _menuFiveOnDemand As New MenuItem
    Private _menuMSNVideo As New MenuItem
    Private _menuSBS As New MenuItem
    Private _menuLiveTV As New MenuItem
    Private _menuLiveHDTV As New MenuItem
    Private _menuLiveTVIndex As New MenuItem
    Private _menuLiveRadio As New MenuItem
    Private _menuSpotify As New MenuItem
    ''' <summary>
    ''' The font items get their Checked value from _options.fontSize, compared in lower case, on
    ''' every rebuild, not from the previous instance.
    ''' </summary>
    Private _menuFontSmallest As New MenuItem
    Private _menuFontSmall As New MenuItem
    Private _menuFontNormal As New MenuItem
    Private _menuFontLarge As New MenuItem

    ''' <summary>
    ''' Opens a dialog listing _searchHistory with Remove Item and Clear All buttons, then swaps the
    ''' menu bar to the Done key that showMenu gives a "SearchHistory" panel.
    ''' </summary>
    Private Sub showSearchHistory(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            ' This is set before any control is built and is not reset by the Catch, so it stays
            ' set even if building the panel throws.
            _dialogVisible = True

            ' Scrolls mypanel back to the top and zeroes _scrollOffset together, so the stored
            ' offset stays in step with the real scroll position while the dialog covers the form.
            If _headerLogo IsNot Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

            Dim optionsPanel As New Panel
            ' showMenu tests this exact Name to choose the dialog's soft keys, so it must not
            ' change without changing showMenu as well.
            optionsPanel.Name = "SearchHistory"
            optionsPanel.Dock = DockStyle.Fill
            optionsPanel.BackColor = System.Drawing.Color.LightGray
            optionsPanel.Location = New System.Drawing.Point(0, 0)

            Dim label_historyList As New Label
            label_historyList.Location = New System.Drawing.Point(getScaledWidth(4), 10 * scaleY)
            label_historyList.Size = New System.Drawing.Size(getScaledWidth(190), 16 * scaleY)
            label_historyList.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)
            label_historyList.Text = "Search History"
            optionsPanel.Controls.Add(label_historyList)

            Dim historyList As New ListBox
            Dim adjustY As Integer = 0
            ' The same layout rules as Manage Channels apply: 8 rows in portrait, 5 in landscape.
            ' adjustY is scaled twice, once here and once in the button position.
            Dim height As Integer = 8

            If landscape Then
                height = 5
                adjustY = -2 - (4 * scaleY)
            End If

            ' The list starts 28 units down, below the 16-unit label at 10. In portrait with
            ' scaleY 1 it is 8 * 16 = 128 pixels tall; in landscape it is 80.
            historyList.Location = New System.Drawing.Point(getScaledWidth(4), 28 * scaleY)
            historyList.Size = New System.Drawing.Size(getScaledWidth(200), height * 16 * scaleY)
            historyList.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)

            ' Items are added in list order, so the list box index of an entry matches its index
            ' in _searchHistory.
            For i As Integer = 0 To _searchHistory.Count - 1
                ' For "mySpot" the "[sp]" markers are removed from the displayed text only; the
                ' entries in _searchHistory keep them.
                If _applicationName = "mySpot" Then
                    historyList.Items.Add(_searchHistory(i).ToString.Replace("[sp]", ""))
                Else
                    historyList.Items.Add(_searchHistory(i).ToString)
                End If
            Next


            optionsPanel.Controls.Add(historyList)

            Dim clearItems As New Button
            ' The Y value uses the same formula as Manage Channels, so both dialogs put their
            ' button row at the same height.
            clearItems.Location = New System.Drawing.Point(getScaledWidth(4), ((height * 16) + 26 + adjustY) * scaleY)
            clearItems.Size = New System.Drawing.Size(getScaledWidth(104), 22 * scaleY)
            clearItems.Text = "Remove Item"
            ' The Tag holds the history list box, so the click handler can reach the list through
            ' the button without a field.
            clearItems.Tag = historyList

            AddHandler clearItems.Click, AddressOf removeItems
            optionsPanel.Controls.Add(clearItems)

            Dim clearAll As New Button
            clearAll.Location = New System.Drawing.Point(getScaledWidth(112), ((height * 16) + 26 + adjustY) * scaleY)
            clearAll.Size = New System.Drawing.Size(getScaledWidth(92), 22 * scaleY)
            clearAll.Text = "Clear All"
            clearAll.Tag = historyList

            ' Both buttons share the removeItems handler; they differ only in their Text and
            ' position.
            AddHandler clearAll.Click, AddressOf removeItems
            optionsPanel.Controls.Add(clearAll)


            ' BringToFront after adding puts the panel above the form's other controls, so it
            ' covers the current view.
            Me.Controls.Add(optionsPanel)
            optionsPanel.BringToFront()

            ' _optionsPanel must be assigned before showMenu, because showMenu reads its Name and
            ' controls to build the keys; called first, it would build the menu for the previous
            ' panel.
            _optionsPanel = optionsPanel
            showMenu()

        Catch ex As Exception
            ' Any failure while building is reported with the full exception text, and the method
            ' returns without raising it.
            showError(ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Opens a two-column editor for favourite TV channels or radio stations. Favourites are on the
    ''' left, other known entries are on the right, and buttons move items between the columns or
    ''' add a custom link.
    ''' </summary>
    Private Sub showManageChannels(ByVal sender As Object, ByVal e As EventArgs)
        Try

            ' Sets the terminate flag on the running worker thread, if one exists, before the
            ' dialog takes over the screen.
            If aThread IsNot Nothing Then aThread.terminate = True

            _dialogVisible = True

            If _headerLogo IsNot Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

            Dim optionsPanel As New Panel
            optionsPanel.Name = "ManageChannels"

            ' TV mode is chosen when the menu item reads "Manage TV", or when the current _baseURL
            ' is the hdtv LiveTV listing and the item is not "Manage Radio". Example: "Manage
            ' Radio" gives radio even from the LiveTV page. The cast means sender must be a
            ' MenuItem.
            If CType(sender, MenuItem).Text = "Manage TV" Or _
                (_baseURL.IndexOf("channel=hdtv&category=LiveTV") > -1 And _
                Not CType(sender, MenuItem).Text = "Manage Radio") Then
                optionsPanel.Tag = "tv"

                ' The full channel list is loaded only when it is still empty, so reopening the
                ' dialog reuses the list already in memory.
                If _additionalLiveTVChannels.Count = 0 Then
                    initChannels(False)
                End If

            Else
                optionsPanel.Tag = "radio"

                ' Radio stations are loaded lazily in the same way, only when
                ' _additionalLiveRadioStations is empty.
                If _additionalLiveRadioStations.Count = 0 Then
                    initStations()
                End If
            End If

            optionsPanel.Dock = DockStyle.Fill
            optionsPanel.BackColor = System.Drawing.Color.LightGray
            optionsPanel.Location = New System.Drawing.Point(0, 0)

            Dim label_LiveTV As New Label
            label_LiveTV.Location = New System.Drawing.Point(getScaledWidth(4), 10 * scaleY)
            label_LiveTV.Size = New System.Drawing.Size(getScaledWidth(100), 16 * scaleY)
            label_LiveTV.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)
            If optionsPanel.Tag = "tv" Then
                label_LiveTV.Text = "Favourites Listed"
            Else
                label_LiveTV.Text = "Favourites Listed"
            End If
            optionsPanel.Controls.Add(label_LiveTV)

            '########################################################

            Dim ChannelsLoaded As New ListBox
            ' The list boxes are named, which lets other code find them among
            ' optionsPanel.Controls by Name.
            ChannelsLoaded.Name = "ChannelsLoaded"
            ChannelsLoaded.Location = New System.Drawing.Point(getScaledWidth(4), 28 * scaleY)

            Dim adjustY As Integer = 0
            Dim height As Integer = 8

            If landscape Then
                height = 5
                ' adjustY is multiplied by scaleY again where it is used. With scaleY 2 it is
                ' -10, and the button row sits at (80 + 26 - 10) * 2 = 192.
                adjustY = -2 - (4 * scaleY)
            End If

            ' Width 100 leaves room for a second 100-wide column at X 108, with a 4-unit gap
            ' between the two lists.
            ChannelsLoaded.Size = New System.Drawing.Size(getScaledWidth(100), height * 16 * scaleY)
            ChannelsLoaded.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)

            '########################################################
            AddHandler ChannelsLoaded.SelectedIndexChanged, AddressOf selectedIndexChanged

            ' The left list shows the favourites in stored order, by each addChannel's name.
            If optionsPanel.Tag = "tv" Then
                For i As Integer = 0 To _customLiveTVChannels.Count - 1
                    ChannelsLoaded.Items.Add(CType(_customLiveTVChannels(i), addChannel).name)
                Next
            Else
                For i As Integer = 0 To _customLiveRadioStations.Count - 1
                    ChannelsLoaded.Items.Add(CType(_customLiveRadioStations(i), addChannel).name)
                Next
            End If

            optionsPanel.Controls.Add(ChannelsLoaded)

            '########################################################

            Dim label_country As New Label
            label_country.Location = New System.Drawing.Point(getScaledWidth(108), 10 * scaleY)
            label_country.Size = New System.Drawing.Size(getScaledWidth(100), 16 * scaleY)
            label_country.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)
            If optionsPanel.Tag = "tv" Then
                label_country.Text = "Other Channels"
            Else
                label_country.Text = "Other Stations"
            End If

            optionsPanel.Controls.Add(label_country)

            '########################################################

            Dim otherStationsLoaded As New ListBox
            otherStationsLoaded.Name = "OtherStations"
            otherStationsLoaded.Location = New System.Drawing.Point(getScaledWidth(108), 28 * scaleY)
            otherStationsLoaded.Size = New System.Drawing.Size(getScaledWidth(100), height * 16 * scaleY)
            otherStationsLoaded.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)

            '########################################################

            AddHandler otherStationsLoaded.SelectedIndexChanged, AddressOf selectedIndexChanged

            ' The right list shows every known entry that is not already a favourite, using
            ' Contains on the custom list, so no entry appears in both columns.
            If optionsPanel.Tag = "tv" Then
                For i As Integer = 0 To _additionalLiveTVChannels.Count - 1
                    If Not _customLiveTVChannels.Contains(_additionalLiveTVChannels(i)) Then
                        otherStationsLoaded.Items.Add(CType(_additionalLiveTVChannels(i), addChannel).name)
                    End If
                Next
            Else
                For i As Integer = 0 To _additionalLiveRadioStations.Count - 1
                    If Not _customLiveRadioStations.Contains(_additionalLiveRadioStations(i)) Then
                        otherStationsLoaded.Items.Add(CType(_additionalLiveRadioStations(i), addChannel).name)
                    End If
                Next
            End If

            optionsPanel.Controls.Add(otherStationsLoaded)

            '########################################################

            Dim hideButton As New Button
            ' The hide and show buttons sit on one row just below the lists. In portrait with
            ' scaleY 2 that is (128 + 26) * 2 = 308.
            hideButton.Location = New System.Drawing.Point(getScaledWidth(4), ((height * 16) + 26 + adjustY) * scaleY)
            hideButton.Size = New System.Drawing.Size(getScaledWidth(100), 22 * scaleY)
            If optionsPanel.Tag = "tv" Then
                hideButton.Text = "Hide Channel >"
            Else
                hideButton.Text = "Hide Station >"
            End If
            hideButton.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)
            ' Each move button's Tag is the list it takes items from: hide uses the favourites and
            ' show uses the other list. Both share the moveChannel handler.
            hideButton.Tag = ChannelsLoaded
            AddHandler hideButton.Click, AddressOf moveChannel
            optionsPanel.Controls.Add(hideButton)

            '########################################################

            Dim showButton As New Button
            showButton.Location = New System.Drawing.Point(getScaledWidth(108), ((height * 16) + 26 + adjustY) * scaleY)
            showButton.Size = New System.Drawing.Size(getScaledWidth(100), 22 * scaleY)
            If optionsPanel.Tag = "tv" Then
                showButton.Text = "< Show Channel"
            Else
                showButton.Text = "< Show Station"
            End If
            showButton.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)
            showButton.Tag = otherStationsLoaded
            AddHandler showButton.Click, AddressOf moveChannel
            optionsPanel.Controls.Add(showButton)

            '########################################################

            Dim addCustomButton As New Button
            ' This button goes on a second row, 26 units below the first; in portrait with scaleY
            ' 2 that is (128 + 52) * 2 = 360.
            addCustomButton.Location = New System.Drawing.Point(getScaledWidth(108), ((height * 16) + 52 + adjustY) * scaleY)
            addCustomButton.Size = New System.Drawing.Size(getScaledWidth(100), 22 * scaleY)
            addCustomButton.Text = "Add Custom ..."
            addCustomButton.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)
            ' The Tag holds the other-stations list, and the handler is editChannel, the same one
            ' the Edit soft key uses.
            addCustomButton.Tag = otherStationsLoaded
            AddHandler addCustomButton.Click, AddressOf editChannel
            optionsPanel.Controls.Add(addCustomButton)

            '########################################################

            Dim label_gap As New Label
            ' The help text starts 34 units below the Add Custom row and is 32 units tall, enough
            ' for two lines.
            label_gap.Location = New System.Drawing.Point(getScaledWidth(8), ((height * 16) + 86 + adjustY) * scaleY)
            label_gap.Size = New System.Drawing.Size(getScaledWidth(210), 32 * scaleY)
            label_gap.Font = New System.Drawing.Font("Tahoma", fontSize, System.Drawing.FontStyle.Regular)
            label_gap.Text = "Add custom links to direct http/rstp/mms sources or specify a defined sdp source"
            optionsPanel.Controls.Add(label_gap)

            '########################################################

            Me.Controls.Add(optionsPanel)
            optionsPanel.BringToFront()

            ' Assigned before showMenu, which needs the Name "ManageChannels" to offer Done and
            ' Edit.
            _optionsPanel = optionsPanel
            showMenu()

        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds menu entries from _dynamicMenu strings under parent, matched by parent.Text. "View|A,B"
    ''' adds A and B directly, and "View_Sub|A,B" adds them under the existing child whose Text is
    ''' "Sub".
    ''' </summary>
    Private Sub addDynamicMenu(ByVal parent As MenuItem)

        ' The whole loop sits in one silent Try. A malformed entry, such as a "View_" entry with
        ' no "|", throws in Substring and skips every entry after it without any message.
        Try

            Dim txt As String = parent.Text
            Dim txt2 As String

            If _dynamicMenu.Count > 0 Then

                For i As Integer = 0 To _dynamicMenu.Count - 1

                    txt2 = _dynamicMenu(i).ToString

                    ' This matches "parent|" anywhere in the entry, not only at the start, and
                    ' this branch is tested before the submenu form.
                    If txt2.IndexOf(txt & "|") > -1 Then
                        ' The items are the text after the first "|" in the entry, split on commas
                        ' with no trimming; "View|News,Sport" gives "News" and "Sport".
                        txt2 = txt2.Substring(txt2.IndexOf("|") + 1)
                        Dim items As String() = txt2.Split(","c)

                        For j As Integer = 0 To items.Length - 1
                            Dim item2 As New MenuItem
                            item2.Text = items(j)
                            parent.MenuItems.Add(item2)
                            ' Every dynamic item uses MenuView_Click, which has to tell the items
                            ' apart by their Text.
                            AddHandler item2.Click, AddressOf MenuView_Click
                        Next

                    ElseIf txt2.StartsWith(txt & "_") Then

                        ' Example: with parent "View", the entry "View_TV Streams|X,Y" becomes "TV
                        ' Streams|X,Y", which gives subMenu "TV Streams" and items X and Y.
                        txt2 = txt2.Replace(txt & "_", "")
                        Dim subMenu As String = txt2.Substring(0, txt2.IndexOf("|"))
                        txt2 = txt2.Substring(txt2.IndexOf("|") + 1)
                        Dim items As String() = txt2.Split(","c)

                        ' The submenu must already be a direct child of parent with exactly the
                        ' same Text; if it is missing, the entry adds nothing. Only the first
                        ' match receives items.
                        For j As Integer = 0 To parent.MenuItems.Count - 1
                            Dim item As MenuItem = parent.MenuItems(j)

                            If item.Text = subMenu Then
                                For k As Integer = 0 To items.Length - 1
                                    Dim item2 As New MenuItem
                                    item2.Text = items(k)
                                    item.MenuItems.Add(item2)
                                    AddHandler item2.Click, AddressOf MenuView_Click
                                Next
                                Exit For
                            End If
                        Next

                    End If

                Next

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the whole menu bar for the current screen. Callers change _optionsPanel or
    ''' _accountPanel first and then call this.
    ''' </summary>
    Friend Sub showMenu()

        ' When called from a worker thread, the call is re-sent to the UI thread through Invoke
        ' and this call returns, so the menu is only changed on the thread that owns the form.
        If Me.InvokeRequired Then
            Me.Invoke(New showMenuDelegate(AddressOf showMenu))
            Exit Sub
        End If

        Try

            ' Every call starts from an empty bar, so handlers attached to old items go away with
            ' those items and are not stacked on repeat calls.
            mainMenu1.MenuItems.Clear()
            ' A new list on each rebuild, so _menuList only ever holds parent items from the
            ' current menu.
            _menuList = New ArrayList
            Dim menuItem As MenuItem

            ' _optionsPanel is used before any check, so it must be set before this is called. A
            ' panel with no controls and no account panel means no dialog is open, so the main
            ' Menu and View keys are built.
            If _optionsPanel.Controls.Count = 0 And _accountPanel Is Nothing Then
                menuItem = New MenuItem
                menuItem.Text = "Menu"
                mainMenu1.MenuItems.Add(menuItem)

                Dim menuItem3 As New MenuItem()
                menuItem3.Text = "View"
                mainMenu1.MenuItems.Add(menuItem3)
                _menuList.Add(menuItem3)

                Dim menuItem4 As MenuItem
                menuItem4 = New MenuItem
                menuItem4.Text = "Options"
                menuItem.MenuItems.Add(menuItem4)
                AddHandler menuItem4.Click, AddressOf showOptions

                ' The font sizes are offered only in "myPlayer"; the other application gets a
                ' settings entry in this slot instead.
                If _applicationName = "myPlayer" Then

                    menuItem4 = New MenuItem
                    menuItem4.Text = "Font Size"
                    _menuList.Add(menuItem4)
                    menuItem.MenuItems.Add(menuItem4)

                    Dim menuItem2 As New MenuItem()
                    menuItem2.Text = "Smallest"
                    AddHandler menuItem2.Click, AddressOf MenuFontSmallest_Click
                    ' Only the item matching the saved setting is checked, so at most one size
                    ' shows a tick.
                    If _options.fontSize.ToLower = "smallest" Then
                        menuItem2.Checked = True
                    Else
                        menuItem2.Checked = False
                    End If
                    _menuFontSmallest = menuItem2
                    menuItem4.MenuItems.Add(menuItem2)
                    menuItem2 = New MenuItem()
                    menuItem2.Text = "Small"
                    AddHandler menuItem2.Click, AddressOf MenuFontSmall_Click
                    If _options.fontSize.ToLower = "small" Then
                        menuItem2.Checked = True
                    Else
                        menuItem2.Checked = False
                    End If

                    _menuFontSmall = menuItem2
                    menuItem4.MenuItems.Add(menuItem2)
                    menuItem2 = New MenuItem()
                    menuItem2.Text = "Normal"
                    AddHandler menuItem2.Click, AddressOf MenuFontNormal_Click
                    If _options.fontSize.ToLower = "normal" Then
                        menuItem2.Checked = True
                    Else
                        menuItem2.Checked = False
                    End If
                    _menuFontNormal = menuItem2
                    menuItem4.MenuItems.Add(menuItem2)

                    ' Large is added only when one screen dimension is exactly 800 pixels, so a
                    ' stored "large" setting shows no tick elsewhere.
                    If screenWidth = 800 Or screenHeight = 800 Then
                        menuItem2 = New MenuItem()
                        menuItem2.Text = "Large"
                        AddHandler menuItem2.Click, AddressOf MenuFontLarge_Click
                        If _options.fontSize.ToLower = "large" Then
                            menuItem2.Checked = True
                        Else
                            menuItem2.Checked = False
                        End If
                        _menuFontLarge = menuItem2
                        menuItem4.MenuItems.Add(menuItem2)
                    End If
                Else

                    menuItem4 = New MenuItem
                    menuItem4.Text = "Spotify Settings"
                    _menuList.Add(menuItem4)
                    menuItem.MenuItems.Add(menuItem4)
                    AddHandler menuItem4.Click, AddressOf showSpotifySettings

                End If


                If _applicationName = "myPlayer" Then

                    menuItem4 = New MenuItem
                    menuItem4.Text = "Stream Quality"
                    _menuList.Add(menuItem4)

                    Dim menuItem2 As New MenuItem()
                    menuItem2.Text = "Standard"
                    AddHandler menuItem2.Click, AddressOf MenuStreamWifi_Click

                    ' The "wifi" and "3g" values of _options.defaultStream map to the Standard and
                    ' Low items.
                    If _options.defaultStream.ToLower = "wifi" Then
                        menuItem2.Checked = True
                    Else
                        menuItem2.Checked = False
                    End If
                    _menuStreamWifi = menuItem2
                    menuItem2 = New MenuItem()
                    menuItem2.Text = "Low"
                    AddHandler menuItem2.Click, AddressOf MenuStream3G_Click
                    If _options.defaultStream.ToLower = "3g" Then
                        menuItem2.Checked = True
                    Else
                        menuItem2.Checked = False
                    End If
                    _menuStream3G = menuItem2

                End If

                menuItem4 = New MenuItem
                menuItem4.Text = "About"
                AddHandler menuItem4.Click, AddressOf MenuAbout_Click
                menuItem.MenuItems.Add(menuItem4)

                menuItem4 = New MenuItem
                menuItem4.Text = "Help"
                AddHandler menuItem4.Click, AddressOf clickAboutLink
                menuItem.MenuItems.Add(menuItem4)

                ' Upgrade appears only for "myPlayer" when _applicationType is "Lite" or "Pro".
                If _applicationName = "myPlayer" And (_applicationType = "Lite" Or _applicationType = "Pro") Then
                    menuItem4 = New MenuItem
                    menuItem4.Text = "Upgrade"
                    AddHandler menuItem4.Click, AddressOf showUpgrade
                    menuItem.MenuItems.Add(menuItem4)
                End If

                menuItem4 = New MenuItem
                menuItem4.Text = "Exit"
                AddHandler menuItem4.Click, AddressOf MenuExit_Click
                menuItem.MenuItems.Add(menuItem4)

                If _applicationName = "myPlayer" Then

                    ' The Downloads submenu, and the "-" separator line after it, appear only when
                    ' the configured download folder exists on the device.
                    If Directory.Exists(_options.downloadPath) Then
                        menuItem4 = New MenuItem
                        menuItem4.Text = "Downloads"
                        menuItem3.MenuItems.Add(menuItem4)
                        Dim menuItem6 As MenuItem
                        menuItem6 = New MenuItem()
                        menuItem6.Text = "Library"
                        menuItem4.MenuItems.Add(menuItem6)
                        AddHandler menuItem6.Click, AddressOf showDownloadLibrary
                        menuItem6 = New MenuItem()
                        menuItem6.Text = "Settings"
                        menuItem4.MenuItems.Add(menuItem6)
                        AddHandler menuItem6.Click, AddressOf showLibrarySettings
                        menuItem4 = New MenuItem
                        menuItem4.Text = "-"
                        menuItem3.MenuItems.Add(menuItem4)
                    End If


                    '_menuLiveTV
                    menuItem4 = New MenuItem
                    menuItem4.Text = "TV Streams"
                    menuItem3.MenuItems.Add(menuItem4)

                    Dim menuItem5 As New MenuItem()
                    menuItem5.Text = "Favourites"
                    ' Checked is copied from the field before the field is replaced with the new
                    ' item, so the selected stream view keeps its tick through the rebuild.
                    menuItem5.Checked = _menuLiveTV.Checked
                    AddHandler menuItem5.Click, AddressOf MenuLiveTV_Click
                    _menuLiveTV = menuItem5
                    menuItem4.MenuItems.Add(menuItem5)
                    menuItem5 = New MenuItem()
                    menuItem5.Text = "Digital TV (UK)"
                    menuItem5.Checked = _menuLiveHDTV.Checked
                    AddHandler menuItem5.Click, AddressOf MenuLiveTV_Click
                    _menuLiveHDTV = menuItem5
                    menuItem4.MenuItems.Add(menuItem5)
                    menuItem5 = New MenuItem()
                    menuItem5.Text = "Full Index"
                    menuItem5.Checked = _menuLiveTVIndex.Checked
                    AddHandler menuItem5.Click, AddressOf MenuLiveTVIndex_Click
                    _menuLiveTVIndex = menuItem5
                    menuItem4.MenuItems.Add(menuItem5)
                    ' "Manage TV" and "Manage Radio" share showManageChannels, which reads this
                    ' Text to pick TV or radio mode, so the two labels must match the strings
                    ' tested there.
                    menuItem5 = New MenuItem()
                    menuItem5.Text = "Manage TV"
                    AddHandler menuItem5.Click, AddressOf showManageChannels
                    menuItem4.MenuItems.Add(menuItem5)

                    '_menuLiveRadio
                    menuItem4 = New MenuItem
                    menuItem4.Text = "Radio Streams"
                    menuItem3.MenuItems.Add(menuItem4)
                    menuItem5 = New MenuItem()
                    menuItem5.Text = "Favourites"
                    menuItem5.Checked = _menuLiveRadio.Checked
                    AddHandler menuItem5.Click, AddressOf MenuLiveRadio_Click
                    _menuLiveRadio = menuItem5
                    menuItem4.MenuItems.Add(menuItem5)
                    menuItem5 = New MenuItem()
                    menuItem5.Text = "Manage Radio"
                    AddHandler menuItem5.Click, AddressOf showManageChannels
                    menuItem4.MenuItems.Add(menuItem5)

                    ' Set as Default sits at the end of the View menu, after both stream submenus.
                    menuItem4 = New MenuItem
                    menuItem4.Text = "Set as Default"
                    AddHandler menuItem4.Click, AddressOf setDefaultView
                    menuItem3.MenuItems.Add(menuItem4)

                Else
                    ' For the other application, View holds one entry routed to MenuCatchUp_Click;
                    ' Checked is copied from _menuSpotify, but the field itself is not replaced.
                    Dim menuItem5 As New MenuItem()
                    menuItem5.Text = "Spotify"
                    menuItem5.Checked = _menuSpotify.Checked
                    AddHandler menuItem5.Click, AddressOf MenuCatchUp_Click
                    menuItem3.MenuItems.Add(menuItem5)

                    If _baseURL.IndexOf("playlists=") > -1 Then
                        ' 10 is the length of "playlists=". Example: "...playlists=abc&x=1" gives
                        ' "abc&x=1", which is then cut at "&" to give "abc".
                        Dim playlistID As String = _baseURL.Substring(_baseURL.IndexOf("playlists=") + 10)
                        ' The delete entry needs an "&" after the ID; an ID at the very end of
                        ' _baseURL adds no delete entry.
                        If playlistID.IndexOf("&") > -1 Then
                            playlistID = playlistID.Substring(0, playlistID.IndexOf("&"))

                            ' IDs containing "[list]" get no delete entry.
                            If playlistID.IndexOf("[list]") = -1 Then
                                menuItem5 = New MenuItem
                                menuItem5.Text = "Delete Cached Play List"
                                AddHandler menuItem5.Click, AddressOf MenuCatchUp_Click
                                menuItem3.MenuItems.Add(menuItem5)
                            End If

                        End If
                    End If

                End If

            ElseIf _optionsPanel.Name = "SearchHistory" Or _optionsPanel.Name = "ManageChannels" Then
                ' Both simple dialogs get a single Done key, but closing differs: Manage Channels
                ' saves the channel lists, and Search History only closes.
                menuItem = New MenuItem
                menuItem.Text = "Done"
                If _optionsPanel.Name = "ManageChannels" Then

                    AddHandler menuItem.Click, AddressOf saveCustomChannels
                Else
                    AddHandler menuItem.Click, AddressOf closeDialog
                End If

                mainMenu1.MenuItems.Add(menuItem)

                ' Manage Channels also gets Edit, routed to the same editChannel handler as the
                ' Add Custom button.
                If _optionsPanel.Name = "ManageChannels" Then
                    menuItem = New MenuItem
                    menuItem.Text = "Edit"
                    AddHandler menuItem.Click, AddressOf editChannel
                    mainMenu1.MenuItems.Add(menuItem)
                End If

            ElseIf _accountPanel IsNot Nothing Then

                ' Back is shown by default. It is hidden while label_status reads "Processing
                ' ...", unless the link_addmore link is visible, which brings it back.
                Dim showBack As Boolean = True

                For Each ctrl As Control In _accountPanel.Controls
                    If ctrl.Name = "label_status" Then
                        If CType(ctrl, Label).Text = "Processing ..." Then
                            showBack = False
                            Exit For
                        End If
                    End If
                Next

                ' This second pass runs after the first, so a visible link_addmore wins over the
                ' processing state.
                For Each ctrl As Control In _accountPanel.Controls
                    If ctrl.Name = "link_addmore" Then
                        If CType(ctrl, LinkLabel).Visible = True Then
                            showBack = True
                            Exit For
                        End If
                    End If
                Next

                ' When showBack is False, the bar stays empty, so the account panel cannot be left
                ' until the status changes and showMenu runs again.
                If showBack Then

                    menuItem = New MenuItem
                    menuItem.Text = "Back"
                    AddHandler menuItem.Click, AddressOf closeAccountPanel
                    mainMenu1.MenuItems.Add(menuItem)

                End If

            Else

                ' Any other named panel gets two keys: Delete and Done for the download library,
                ' or Save and Cancel for the rest.
                Dim menuItem2 As New MenuItem()
                If _optionsPanel.Name = "DownloadLibrary" Then
                    menuItem2.Text = "Delete"
                    AddHandler menuItem2.Click, AddressOf deleteEpisodeFromDevice
                    mainMenu1.MenuItems.Add(menuItem2)
                    menuItem2 = New MenuItem
                    menuItem2.Text = "Done"
                    AddHandler menuItem2.Click, AddressOf cancelOptions
                    mainMenu1.MenuItems.Add(menuItem2)
                Else
                    menuItem2.Text = "Save"
                    ' Save is chosen by panel Name. A panel whose Name is not in this chain still
                    ' gets a Save key, but with no handler.
                    If _optionsPanel.Name = "Options" Then
                        AddHandler menuItem2.Click, AddressOf saveOptions
                    ElseIf _optionsPanel.Name = "StreamSettings" Then
                        AddHandler menuItem2.Click, AddressOf saveStreamSettings
                    ElseIf _optionsPanel.Name = "EditChannel" Then
                        AddHandler menuItem2.Click, AddressOf saveChannel
                    ElseIf _optionsPanel.Name = "DownloadSettings" Then
                        AddHandler menuItem2.Click, AddressOf saveDownloadSettings
                    ElseIf _optionsPanel.Name = "SpotifySettings" Then
                        AddHandler menuItem2.Click, AddressOf saveSpotifySettings
                    ElseIf _optionsPanel.Name = "Upgrade" Then
                        AddHandler menuItem2.Click, AddressOf saveUpgradeKey
                    End If
                    mainMenu1.MenuItems.Add(menuItem2)
                    menuItem2 = New MenuItem
                    menuItem2.Text = "Cancel"
                    ' Cancel on EditChannel goes to closeDialog and the other panels use
                    ' cancelOptions.
                    If _optionsPanel.Name = "EditChannel" Then
                        AddHandler menuItem2.Click, AddressOf closeDialog
                    Else
                        AddHandler menuItem2.Click, AddressOf cancelOptions
                    End If
                    mainMenu1.MenuItems.Add(menuItem2)
                End If
            End If

            ' This runs after whichever branch built the bar, so a mandatory update disables the
            ' application on every screen.
            If _updateMandatory Then disableApplication()

        Catch ex As Exception
            ' Failures are reported with the full exception text, and no exception is raised to
            ' the caller.
            showError(ex.ToString)
        End Try

    End Sub


End Class
