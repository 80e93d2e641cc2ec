' Handles the form's menu commands and rebuilds its content area. The navigation handlers share
' one order: raise _processingMenu, clear the search text, uncheck the competing content items and
' check the chosen one, force a repaint, then pass the sender to navigateLink and lower the flag.
' The View handler is the exception and leaves the check marks alone. Option handlers write the
' choice into _options and call refreshPage, and the interface handlers also persist it.
' showUpgrade builds a full-window panel of controls at runtime, while clearPanel resets the
' selection and thumbnail state and disposes of the generated controls in mypanel.
Imports System.Threading
Imports System.Reflection
Imports System.String
Imports System.Convert

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ' iPhone version defines

    ' Thumbnail panel defines

#Region "Menu functions"

    ''' <summary>
    ''' Builds the registration panel at runtime and docks it over the whole form. _processingMenu
    ''' stays raised while the panel is built and is cleared in Finally, whether or not building
    ''' fails. Any worker held in aThread is signalled through its terminate flag first.
    ''' </summary>
    Private Sub showUpgrade(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Show upgrade form
        Dim rmImages As System.Resources.ResourceManager, keyLabel As Label, keyLink As PictureBox, keyField As TextBox
        Dim keyPanel As Panel

        Try
            ' Only the flag is set; nothing here waits for the thread to finish.
            If aThread IsNot Nothing Then
                ' Terminate active thread
                aThread.terminate = True
            End If

            ' Set display flag
            _processingMenu = True

            ' Show page header logo
            If _headerLogo IsNot Nothing Then
                ' Scrolls the content panel back to the top and zeroes the tracked offset so the
                ' two agree. This happens only when a header logo is set.
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

            ' Create new panel instance
            keyPanel = New Panel()
            keyPanel.Name = "Upgrade"
            ' Fill docking makes the panel cover the whole client area, so the fixed Location
            ' below does not decide its placement.
            keyPanel.Dock = DockStyle.Fill
            keyPanel.BackColor = Color.LightGray
            keyPanel.Location = New Point(0, 0)

            ' Show summary
            keyField = New TextBox()
            keyField.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            keyField.BackColor = Color.LightGray
            ' Horizontal values go through getScaledWidth and vertical ones are multiplied by
            ' scaleY. With scaleY at 2, a top of 12 becomes 24 pixels and the 32-unit height
            ' becomes 64.
            keyField.Location = New Point(getScaledWidth(8), 12 * scaleY)
            ' The summary is a borderless multiline text box in the panel's gray, so it wraps its
            ' text while looking like part of the background.
            keyField.AcceptsReturn = True
            keyField.Multiline = True
            keyField.Size = New Size(getScaledWidth(220), 32 * scaleY)
            keyField.BorderStyle = BorderStyle.None
            keyField.Text = "Please enter your registration key below and select 'Save' to upgrade myPlayer"
            keyPanel.Controls.Add(keyField)

            ' Registration key
            keyLabel = New Label()
            keyLabel.Location = New Point(getScaledWidth(8), 52 * scaleY)
            keyLabel.Size = New Size(getScaledWidth(64), 16 * scaleY)
            keyLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            keyLabel.Text = "Key:"
            keyPanel.Controls.Add(keyLabel)

            ' keyField is reused for three different text boxes. This one is the only key entry
            ' box; it is named upgrade_key so it can be found by name, and it is prefilled from
            ' the stored registration key.
            keyField = New TextBox()
            keyField.Name = "upgrade_key"
            keyField.Location = New Point(getScaledWidth(38), 49 * scaleY)
            keyField.Size = New Size(getScaledWidth(150), 16 * scaleY)
            keyField.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            keyField.Text = _options.registrationKey
            keyPanel.Controls.Add(keyField)
            keyField.BringToFront()

            ' Paste
            rmImages = New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))
            keyLink = New PictureBox()
            keyLink.Image = New System.Drawing.Bitmap(CType(rmImages.GetObject("paste"), Image))
            keyLink.Location = New Point(getScaledWidth(194), 45 * scaleY)
            keyLink.SizeMode = PictureBoxSizeMode.StretchImage
            ' Unlike the other controls, the width here is multiplied by scaleX directly rather
            ' than passed through getScaledWidth.
            keyLink.Size = New Size(30 * scaleX, 29 * scaleY)
            ' The key box is stored in Tag before keyField is reassigned below, because after that
            ' the variable no longer refers to it. The picture box passed to pasteRegKey as sender
            ' carries the box with it.
            keyLink.Tag = keyField
            keyPanel.Controls.Add(keyLink)
            AddHandler keyLink.Click, AddressOf pasteRegKey

            ' Add upgrade site link label
            keyField = New TextBox()
            keyField.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            keyField.BackColor = Color.LightGray
            keyField.Location = New Point(getScaledWidth(8), 100 * scaleY)
            keyField.AcceptsReturn = True
            keyField.Multiline = True
            keyField.Size = New Size(getScaledWidth(220), 200 * scaleY)
            keyField.BorderStyle = BorderStyle.None
            keyField.Text = "Touch here to visit the myPlayer upgrade page and apply for a new registration key" & vbCrLf & vbCrLf & "http://www.upgrades.example/upgrade"
            ' When _applicationType is exactly Pro, the text lists the next tier's features; any
            ' other value lists the Pro features.
            If _applicationType = "Pro" Then
                keyField.Text = keyField.Text & vbCrLf & vbCrLf & vbCrLf & "myPlayer Premium features:" & vbCrLf
                keyField.Text = keyField.Text & " - All myPlayer Pro features PLUS" & vbCrLf
                keyField.Text = keyField.Text & " - Additional live TV streams" & vbCrLf
                keyField.Text = keyField.Text & " - Life time upgrade (all future releases)" & vbCrLf
            Else
                keyField.Text = keyField.Text & vbCrLf & vbCrLf & vbCrLf & "myPlayer Pro features:" & vbCrLf
                keyField.Text = keyField.Text & " - Additional live TV streams" & vbCrLf
                keyField.Text = keyField.Text & " - Dedicated myPlayer support" & vbCrLf
                keyField.Text = keyField.Text & " - All for a one-off upgrade fee" & vbCrLf
            End If
            ' Tag carries the page address along with the control passed to clickAboutLink. Forms
            ' whose Name lacks the substring PPC wire the Click event and all others wire
            ' GotFocus, so on those forms merely focusing the box fires the handler.
            keyField.Tag = "http://www.upgrades.example/myPlayer/upgrade.aspx"
            If Name.IndexOf("PPC") = -1 Then
                AddHandler keyField.Click, AddressOf clickAboutLink
            Else
                AddHandler keyField.GotFocus, AddressOf clickAboutLink
            End If
            keyPanel.Controls.Add(keyField)
            keyField.BringToFront()

            ' Add new panel to the main form
            Me.Controls.Add(keyPanel)
            keyPanel.BringToFront()
            _optionsPanel = keyPanel    ' iPhone version

            ' Call back to the show menu routine
            showMenu()

        Catch ex As Exception
            ' Any failure while building is reported with the full exception text instead of being
            ' thrown to the menu.
            showError(ex.ToString())

        Finally
            ' Clear display flag
            _processingMenu = False

        End Try
    End Sub

    Private Sub MenuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        showAbout()
    End Sub

    ''' <summary>
    ''' Both flags are raised before Close, and neither is cleared here.
    ''' </summary>
    Private Sub MenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuExit.Click
        _processingMenu = True : _nonNavigationMenuProcessing = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Wifi and 3g act as a radio pair: the chosen string goes into _options.defaultStream and only
    ''' the matching item stays checked. _processingMenu is lowered again, but
    ''' _nonNavigationMenuProcessing is left set.
    ''' </summary>
    Private Sub MenuStreamWifi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _processingMenu = True : _nonNavigationMenuProcessing = True
        _options.defaultStream = "wifi"
        _menuStream3G.Checked = False
        _menuStreamWifi.Checked = True
        _processingMenu = False
    End Sub

    Private Sub MenuStream3G_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _processingMenu = True : _nonNavigationMenuProcessing = True
        _options.defaultStream = "3g"
        _menuStreamWifi.Checked = False
        _menuStream3G.Checked = True
        _processingMenu = False
    End Sub

    ''' <summary>
    ''' Shared by the catch-up menu items. Every content item is unchecked first, then the sender's
    ''' caption picks which one gets the check.
    ''' </summary>
    Private Sub MenuCatchUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Catch up menu

        Try
            ' Set display flag
            _processingMenu = True : _searchValue = ""

            ' Clear all menu items
            _menuLiveTV.Checked = False : _menuLiveHDTV.Checked = False : _menuLiveTVIndex.Checked = False : _menuLiveRadio.Checked = False
            _menuBBCCatchUp.Checked = False : _menuBBCRadio.Checked = False : _menuITVCatchUp.Checked = False
            _menuPremLeague.Checked = False : _menuEuropeanFootball.Checked = False : _menuHighlights.Checked = False
            _menuFourOnDemand.Checked = False : _menuFiveOnDemand.Checked = False
            _menuMSNVideo.Checked = False : _menuSBS.Checked = False : _menuSpotify.Checked = False

            ' Set selected item
            If CType(sender, MenuItem).Text = "BBC Radio" Then
                _menuBBCRadio.Checked = True
            ElseIf CType(sender, MenuItem).Text = "ITV Player" Then
                _menuITVCatchUp.Checked = True
            ElseIf CType(sender, MenuItem).Text = "Premier League" Then
                _menuPremLeague.Checked = True
            ElseIf CType(sender, MenuItem).Text = "European Football" Then
                _menuEuropeanFootball.Checked = True
            ElseIf CType(sender, MenuItem).Text = "Other Highlights" Then
                _menuHighlights.Checked = True
            ElseIf CType(sender, MenuItem).Text = "Four On Demand" Then
                _menuFourOnDemand.Checked = True
            ElseIf CType(sender, MenuItem).Text = "Five On Demand" Then
                _menuFiveOnDemand.Checked = True
            ElseIf CType(sender, MenuItem).Text = "MSN Video" Then
                _menuMSNVideo.Checked = True
            ElseIf CType(sender, MenuItem).Text = "SBS Australia" Then
                _menuSBS.Checked = True
            ElseIf CType(sender, MenuItem).Text = "Spotify" Then
                _menuSpotify.Checked = True
            Else
                _menuBBCCatchUp.Checked = True
            End If

            ' Show page load
            Me.Invalidate() : Application.DoEvents()

            ' Show programmes
            navigateLink(sender, e)

        Catch ex As Exception
            showError(ex.ToString())

        Finally
            ' Clear display flag
            _processingMenu = False

        End Try
    End Sub  ' Catch up menu

    ''' <summary>
    ''' Unlike the other navigation handlers, it leaves every check mark as it is and reloads
    ''' through navigateLink with the current navigation parameters.
    ''' </summary>
    Private Sub MenuView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' View menu

        Try
            ' Set display flag
            _processingMenu = True : _searchValue = ""

            ' Show page load
            Me.Invalidate() : Application.DoEvents()

            ' Show link with current navigation parameters
            navigateLink(sender, e)

        Catch ex As Exception
            showError(ex.ToString())

        Finally
            ' Clear display flag
            _processingMenu = False

        End Try
    End Sub  ' View menu

    Private Sub MenuLiveTV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The sender is converted implicitly to MenuItem, so a sender that is not a menu item
        ' throws here.
        Dim selectedItem As MenuItem = sender : _processingMenu = True : _searchValue = ""
        _menuBBCCatchUp.Checked = False : _menuBBCRadio.Checked = False : _menuITVCatchUp.Checked = False
        _menuPremLeague.Checked = False : _menuEuropeanFootball.Checked = False : _menuHighlights.Checked = False
        _menuFourOnDemand.Checked = False : _menuFiveOnDemand.Checked = False
        _menuMSNVideo.Checked = False : _menuSBS.Checked = False : _menuSpotify.Checked = False
        _menuLiveTVIndex.Checked = False : _menuLiveRadio.Checked = False
        ' The caption chooses between the two live TV items. The Digital TV branch skips channel
        ' loading entirely.
        If selectedItem.Text = "Digital TV (UK)" Then
            _menuLiveTV.Checked = False : _menuLiveHDTV.Checked = True
        Else
            ' Channels are loaded when no additional channels exist yet, or on every visit when
            ' loadNowNext is set.
            If _additionalLiveTVChannels.Count = 0 Or _options.loadNowNext Then
                initChannels(True)
            End If
            _menuLiveHDTV.Checked = False : _menuLiveTV.Checked = True
        End If
        Me.Invalidate() : Application.DoEvents()
        navigateLink(sender, e)
        _processingMenu = False
    End Sub  ' Live TV menu

    Private Sub MenuLiveTVIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Live TV Index menu

        ' Set display flag
        _processingMenu = True : _searchValue = ""
        _menuBBCCatchUp.Checked = False : _menuBBCRadio.Checked = False : _menuITVCatchUp.Checked = False
        _menuPremLeague.Checked = False : _menuEuropeanFootball.Checked = False : _menuHighlights.Checked = False
        _menuFourOnDemand.Checked = False : _menuFiveOnDemand.Checked = False
        _menuMSNVideo.Checked = False : _menuSBS.Checked = False : _menuSpotify.Checked = False
        _menuLiveTV.Checked = False : _menuLiveHDTV.Checked = False : _menuLiveRadio.Checked = False
        _menuLiveTVIndex.Checked = True

        ' Show page load
        Me.Invalidate() : Application.DoEvents()

        ' Show link with current navigation parameters
        navigateLink(sender, e)

        ' Clear display flag
        _processingMenu = False
    End Sub

    Private Sub MenuLiveRadio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Radio menu

        ' Set display flag
        _processingMenu = True : _searchValue = ""
        _menuBBCCatchUp.Checked = False : _menuBBCRadio.Checked = False : _menuITVCatchUp.Checked = False
        _menuPremLeague.Checked = False : _menuEuropeanFootball.Checked = False : _menuHighlights.Checked = False
        _menuFourOnDemand.Checked = False : _menuFiveOnDemand.Checked = False
        _menuMSNVideo.Checked = False : _menuSBS.Checked = False : _menuSpotify.Checked = False
        _menuLiveTV.Checked = False : _menuLiveHDTV.Checked = False : _menuLiveTVIndex.Checked = False
        _menuLiveRadio.Checked = True

        ' Load extra sources
        If _additionalLiveRadioStations.Count = 0 Then
            initStations()
        End If

        ' Show page load
        Me.Invalidate() : Application.DoEvents()

        ' Show link with current navigation parameters
        navigateLink(sender, e)

        ' Clear display flag
        _processingMenu = False
    End Sub

    ''' <summary>
    ''' Hands a fixed local address straight to processEpisode, without raising _processingMenu or
    ''' changing any check mark.
    ''' </summary>
    Private Sub MenuSOPCast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        processEpisode("http://127.0.0.1:8902")
    End Sub

    ''' <summary>
    ''' The four font handlers keep exactly one size item checked, store its name in
    ''' _options.fontSize and call refreshPage. Unlike the interface handlers, they do not call
    ''' saveOptionsToFile.
    ''' </summary>
    Private Sub MenuFontSmallest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _menuFontSmall.Checked = False : _menuFontNormal.Checked = False : _menuFontLarge.Checked = False
        _menuFontSmallest.Checked = True
        _options.fontSize = "smallest"
        refreshPage()
    End Sub

    Private Sub MenuFontSmall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _menuFontSmallest.Checked = False : _menuFontNormal.Checked = False : _menuFontLarge.Checked = False
        _menuFontSmall.Checked = True
        _options.fontSize = "small"
        refreshPage()
    End Sub

    Private Sub MenuFontNormal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _menuFontSmallest.Checked = False : _menuFontSmall.Checked = False : _menuFontLarge.Checked = False
        _menuFontNormal.Checked = True
        _options.fontSize = "normal"
        refreshPage()
    End Sub

    Private Sub MenuFontLarge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _menuFontSmallest.Checked = False : _menuFontSmall.Checked = False : _menuFontNormal.Checked = False
        _menuFontLarge.Checked = True
        _options.fontSize = "large"
        refreshPage()
    End Sub

    ''' <summary>
    ''' Saves before redrawing, so the touchFlo choice is written out before refreshPage runs. The
    ''' standard handler below mirrors this with the opposite check marks and False.
    ''' </summary>
    Private Sub MenuInterfaceKinetic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _processingMenu = True
        _menuInterfaceStandard.Checked = False : _menuInterfaceKinetic.Checked = True
        _options.touchFlo = True

        ' Save settings
        saveOptionsToFile()

        ' Redraw page
        refreshPage() : _processingMenu = False
    End Sub

    Private Sub MenuInterfaceStandard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        _processingMenu = True
        _menuInterfaceKinetic.Checked = False : _menuInterfaceStandard.Checked = True
        _options.touchFlo = False

        ' Save settings
        saveOptionsToFile()

        ' Redraw page
        refreshPage() : _processingMenu = False
    End Sub

#End Region  ' Menu functions

#Region "Display functions"

    ''' <summary>
    ''' Empties the content area. It hides the selection and more frames, resets the selection,
    ''' scroll and paging state, and removes and disposes every generated control in mypanel.
    ''' </summary>
    Private Sub clearPanel()
        ' Clear out current screen controls from the parent panel, excluding the background panel
        Dim liCounter As Integer, controlsArray As ArrayList, panelControl As Control

        Try
            ' Clear selection frames
            _selectionFrame.Visible = False
            _selectionFrameSmall.Visible = False

            ' Clear more frame
            _moreFrame.Visible = False : _moreIndex = -1

            ' Clear programmes array
            _selectionIndex = 0 : _scrollOffset = 0 : _programmeThumbs = New ArrayList()
            _programmeCategories = New ArrayList()
            _moreLinks = New ArrayList()
            _sectionSplit = -1

            ' Clear out all controls appended to the main form, except the background and the frames
            controlsArray = New ArrayList()
            ' Candidates are gathered first and removed in a second loop, because removing items
            ' from mypanel.Controls inside its own For Each would change the collection being
            ' enumerated. Every Panel is kept, as is any control named after the background or one
            ' of the three frames.
            For Each panelControl In mypanel.Controls
                If Not TypeOf panelControl Is Panel AndAlso Not panelControl.Name = "panelBgd" And Not panelControl.Name = "selectionFrame" And Not panelControl.Name = "selectionFrameSmall" And Not panelControl.Name = "moreFrame" Then
                    controlsArray.Add(panelControl)
                End If
            Next

            For liCounter = 0 To controlsArray.Count - 1
                mypanel.Controls.Remove(controlsArray(liCounter))
                ' Each removed control is disposed once it is out of the collection, so it must
                ' not be reused afterwards.
                CType(controlsArray(liCounter), Control).Dispose()
            Next

            ' Clear menu flags
            _hasNext = False : _hasPrev = False : _footerLabel = Nothing

        Catch ex As Exception
            showError(ex.ToString())

        End Try
    End Sub  ' Clear screen

#End Region  ' Display functions

End Class  ' Class: myPlayerPPC
