Imports System.Reflection
Imports System.Reflection.Assembly
Imports System.Runtime.InteropServices

Imports System.Security.Principal


Imports imsi.myLabel
Imports imsi.myPanel
Imports imsi.myTextBox
Imports imsi.myPictureBox
Imports ofdlg.myGroup
Imports dvcmpt
Imports kscroll.kscroll


Partial Public Class myPlayerPPC
    Inherits Form

#Region "UI Declarations"

    'Related to selection logic

    'Related to selection logic

    'Related to selection logic

    'Related to scroll logic
#End Region

    ''' <summary>
    ''' Builds the upgrade screen as a full-form gray panel holding an instruction text, a key entry
    ''' box prefilled from _options.registrationKey with a paste button, and a tappable block
    ''' describing the upgrade, then stores it in _optionsPanel and calls showMenu; any exception
    ''' goes to showError.
    ''' </summary>
    Private Sub showUpgrade(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Stops the worker before the screen changes, so it does not keep running under the
            ' new page.
            If Not aThread Is Nothing Then aThread.terminate = True

            _processingMenu = True

            'Reset the scroll position
            If Not _headerLogo Is Nothing Then
                ' Runs only once the header logo exists; it scrolls the content panel back to the
                ' top and zeroes the tracked offset so the two stay in step.
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If

            Dim packageGroup As Panel = New Panel()
            packageGroup.Name = "Upgrade"
            ' Dock Fill makes the panel cover the whole client area, hiding the page beneath it.
            packageGroup.Dock = DockStyle.Fill
            packageGroup.BackColor = Color.LightGray
            packageGroup.Location = New Point(0, 0)

            ' A borderless multiline TextBox with the panel's background color serves as a
            ' wrapping text label.
            Dim textLabel As TextBox = New TextBox()
            textLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            textLabel.BackColor = Color.LightGray
            ' X positions go through getScaledWidth while Y positions multiply by scaleY; with
            ' scaleY = 2 this text starts at y = 24.
            textLabel.Location = New Point(getScaledWidth(8), 12 * scaleY)
            textLabel.AcceptsReturn = True
            textLabel.Multiline = True
            textLabel.Size = New Size(getScaledWidth(220), 32 * scaleY)
            textLabel.BorderStyle = BorderStyle.None
            textLabel.Text = "Please enter your registration key below and select 'Save' to upgrade myPlayer"
            packageGroup.Controls.Add(textLabel)

            Dim userLabel As Label = New Label()
            userLabel.Location = New Point(getScaledWidth(8), 52 * scaleY)
            userLabel.Size = New Size(getScaledWidth(64), 16 * scaleY)
            userLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            userLabel.Text = "Key:"
            packageGroup.Controls.Add(userLabel)

            ' The same variable is reused for the key entry box; each earlier box has already been
            ' added to packageGroup, so reassigning the variable does not lose it.
            textLabel = New TextBox()
            textLabel.Name = "upgrade_key"
            textLabel.Location = New Point(getScaledWidth(38), 49 * scaleY)
            textLabel.Size = New Size(getScaledWidth(150), 16 * scaleY)
            textLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            textLabel.Text = _options.registrationKey
            packageGroup.Controls.Add(textLabel)

            textLabel.BringToFront()

            ' The resource base name is the form's Name plus ".Images", looked up in the assembly
            ' named by _assemblyName; the "paste" image comes from there.
            Dim resources As New System.Resources.ResourceManager(Me.Name & ".Images", System.Reflection.Assembly.Load(_assemblyName))

            Dim pastePicture As PictureBox = New PictureBox()
            ' Wrapping the resource image in a new Bitmap gives the picture box its own image
            ' object.
            pastePicture.Image = New Bitmap(CType(resources.GetObject("paste"), Image))
            pastePicture.Location = New Point(getScaledWidth(194), 45 * scaleY)
            pastePicture.SizeMode = PictureBoxSizeMode.StretchImage
            pastePicture.Size = New Size(30 * scaleX, 29 * scaleY)
            ' The Tag carries the key entry box, giving the pasteRegKey click handler a reference
            ' to the box it should fill.
            pastePicture.Tag = textLabel
            packageGroup.Controls.Add(pastePicture)

            AddHandler pastePicture.Click, AddressOf pasteRegKey

            ' The variable is reused a third time for the upgrade text block, which is 200 *
            ' scaleY tall so it can hold the feature list below the link text.
            textLabel = New TextBox()
            textLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            textLabel.BackColor = Color.LightGray
            textLabel.Location = New Point(getScaledWidth(8), 100 * scaleY)
            textLabel.AcceptsReturn = True
            textLabel.Multiline = True
            textLabel.Size = New Size(getScaledWidth(220), 200 * scaleY)
            textLabel.BorderStyle = BorderStyle.None
            textLabel.Text = "Touch here to visit the myPlayer upgrade page and apply for a new registration key" & vbCrLf & vbCrLf & "http://www.vendor.example/upgrade"

            ' Lines are appended with vbCrLf, so each feature appears on its own line in the
            ' multiline box.
            If _applicationType = "Pro" Then
                textLabel.Text &= vbCrLf & vbCrLf & vbCrLf & "myPlayer Premium features:" & vbCrLf
                textLabel.Text &= " - All myPlayer Pro features PLUS" & vbCrLf
                textLabel.Text &= " - 2,000,000 KB credit each month" & vbCrLf
                textLabel.Text &= " - Life time upgrade (all future releases)" & vbCrLf
            Else
                textLabel.Text &= vbCrLf & vbCrLf & vbCrLf & "myPlayer Pro features:" & vbCrLf
                textLabel.Text &= " - 500,000 KB credit each month" & vbCrLf
                textLabel.Text &= " - Higher quality streams" & vbCrLf
                textLabel.Text &= " - Dedicated myPlayer support" & vbCrLf
                textLabel.Text &= " - All for a one-off upgrade fee" & vbCrLf
            End If

            ' The Tag holds the address that clickAboutLink works with, kept apart from the text
            ' shown to the user.
            textLabel.Tag = "http://www.vendor.example/myPlayer/upgrade.aspx"

            ' Form names without "PPC" react to Click; names containing it react to GotFocus
            ' instead, so entering the box fires the link handler.
            If Me.Name.IndexOf("PPC") = -1 Then
                AddHandler textLabel.Click, AddressOf clickAboutLink
            Else
                AddHandler textLabel.GotFocus, AddressOf clickAboutLink
            End If

            packageGroup.Controls.Add(textLabel)

            ' Raising the text block and then the whole panel keeps them above controls that were
            ' already on the form.
            textLabel.BringToFront()

            Me.Controls.Add(packageGroup)

            packageGroup.BringToFront()

            ' Recorded so other code can reach the panel now shown on top.
            _optionsPanel = packageGroup

            ' The menu is rebuilt only after the panel has been added; an exception before this
            ' point skips it and goes to showError.
            showMenu()
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try
    End Sub

    Private Sub MenuAbout_Click(ByVal sender As Object, ByVal e As EventArgs)
        showAbout()
    End Sub

    ''' <summary>
    ''' Both flags are raised before Close, so code that runs while the form closes sees a menu
    ''' action in progress.
    ''' </summary>
    Private Sub MenuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuExit.Click
        _processingMenu = True
        _nonNavigationMenuProcessing = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The two stream items act as a radio pair: each unchecks the other and stores "wifi" or "3g"
    ''' as the default stream; nothing is saved to file here.
    ''' </summary>
    Private Sub MenuStreamWifi_Click(ByVal sender As Object, ByVal e As EventArgs)
        _processingMenu = True
        _nonNavigationMenuProcessing = True
        _options.defaultStream = "wifi"
        _menuStream3G.Checked = False
        _menuStreamWifi.Checked = True
        _processingMenu = False
    End Sub

    Private Sub MenuStream3G_Click(ByVal sender As Object, ByVal e As EventArgs)
        _processingMenu = True
        _nonNavigationMenuProcessing = True
        _options.defaultStream = "3g"
        _menuStreamWifi.Checked = False
        _menuStream3G.Checked = True
        _processingMenu = False
    End Sub

    ''' <summary>
    ''' Clears the check mark on every content source, then checks the one whose caption matches the
    ''' sender's Text; an unmatched caption falls through to the final Else item. Navigation then
    ''' follows via navigateLink.
    ''' </summary>
    Private Sub MenuCatchUp_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            _processingMenu = True
            _searchValue = ""
            _menuLiveTV.Checked = False
            _menuLiveHDTV.Checked = False
            _menuLiveTVIndex.Checked = False
            _menuLiveRadio.Checked = False
            _menuBBCCatchUp.Checked = False
            _menuBBCRadio.Checked = False
            _menuITVCatchUp.Checked = False
            _menuPremLeague.Checked = False
            _menuEuropeanFootball.Checked = False
            _menuHighlights.Checked = False
            _menuFourOnDemand.Checked = False
            _menuFiveOnDemand.Checked = False
            _menuMSNVideo.Checked = False
            _menuSBS.Checked = False
            _menuSpotify.Checked = False

            ' Matching uses exact caption strings, so renaming a menu caption sends that item to
            ' the Else branch.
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

            ' Invalidate followed by DoEvents lets the new check marks and a repaint show before
            ' navigateLink starts its work.
            Invalidate()
            Application.DoEvents()

            navigateLink(sender, e)
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try
    End Sub

    ''' <summary>
    ''' Navigates from a menu item without touching any check marks, only clearing the search value
    ''' first.
    ''' </summary>
    Private Sub MenuView_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            _processingMenu = True
            _searchValue = ""

            Invalidate()
            Application.DoEvents()

            navigateLink(sender, e)
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            _processingMenu = False
        End Try
    End Sub

    ''' <summary>
    ''' Moves the check mark to a live TV item: the "Digital TV (UK)" caption selects the HD item,
    ''' and any other caption selects the standard live TV item.
    ''' </summary>
    Private Sub MenuLiveTV_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim thisMenu As MenuItem = CType(sender, MenuItem)

        _processingMenu = True
        _searchValue = ""

        _menuBBCCatchUp.Checked = False
        _menuBBCRadio.Checked = False
        _menuITVCatchUp.Checked = False
        _menuPremLeague.Checked = False
        _menuEuropeanFootball.Checked = False
        _menuHighlights.Checked = False
        _menuFourOnDemand.Checked = False
        _menuFiveOnDemand.Checked = False
        _menuMSNVideo.Checked = False
        _menuSBS.Checked = False
        _menuSpotify.Checked = False

        _menuLiveTVIndex.Checked = False
        _menuLiveRadio.Checked = False

        If thisMenu.Text = "Digital TV (UK)" Then
            _menuLiveTV.Checked = False
            _menuLiveHDTV.Checked = True
        Else
            ' Channels are loaded when none have been loaded yet, or on every visit when
            ' loadNowNext is set.
            If _additionalLiveTVChannels.Count = 0 Or _options.loadNowNext Then initChannels(True)
            _menuLiveHDTV.Checked = False
            _menuLiveTV.Checked = True
        End If

        Invalidate()
        Application.DoEvents()

        navigateLink(sender, e)
        _processingMenu = False
    End Sub

    ''' <summary>
    ''' Same pattern as the live TV handler, but always checks the index item and loads nothing.
    ''' </summary>
    Private Sub MenuLiveTVIndex_Click(ByVal sender As Object, ByVal e As EventArgs)
        _processingMenu = True
        _searchValue = ""

        _menuBBCCatchUp.Checked = False
        _menuBBCRadio.Checked = False
        _menuITVCatchUp.Checked = False
        _menuPremLeague.Checked = False
        _menuEuropeanFootball.Checked = False
        _menuHighlights.Checked = False
        _menuFourOnDemand.Checked = False
        _menuFiveOnDemand.Checked = False
        _menuMSNVideo.Checked = False
        _menuSBS.Checked = False
        _menuSpotify.Checked = False

        _menuLiveTV.Checked = False
        _menuLiveHDTV.Checked = False
        _menuLiveRadio.Checked = False
        _menuLiveTVIndex.Checked = True

        Invalidate()
        Application.DoEvents()

        navigateLink(sender, e)
        _processingMenu = False
    End Sub

    ''' <summary>
    ''' Checks the live radio item, and loads the station list only on the first visit, when it is
    ''' still empty.
    ''' </summary>
    Private Sub MenuLiveRadio_Click(ByVal sender As Object, ByVal e As EventArgs)
        _processingMenu = True
        _searchValue = ""

        _menuBBCCatchUp.Checked = False
        _menuBBCRadio.Checked = False
        _menuITVCatchUp.Checked = False
        _menuPremLeague.Checked = False
        _menuEuropeanFootball.Checked = False
        _menuHighlights.Checked = False
        _menuFourOnDemand.Checked = False
        _menuFiveOnDemand.Checked = False
        _menuMSNVideo.Checked = False
        _menuSBS.Checked = False
        _menuSpotify.Checked = False

        _menuLiveTV.Checked = False
        _menuLiveHDTV.Checked = False
        _menuLiveTVIndex.Checked = False
        _menuLiveRadio.Checked = True

        If _additionalLiveRadioStations.Count = 0 Then initStations()

        Invalidate()
        Application.DoEvents()

        navigateLink(sender, e)
        _processingMenu = False
    End Sub

    ''' <summary>
    ''' Hands a fixed local loopback address on port 8902 straight to processEpisode, with no check
    ''' mark changes.
    ''' </summary>
    Private Sub MenuSOPCast_Click(ByVal sender As Object, ByVal e As EventArgs)
        processEpisode("http://127.0.0.1:8902")
    End Sub

    ''' <summary>
    ''' The four font items form one group: each unchecks the other three, stores its size name in
    ''' _options.fontSize and calls refreshPage; unlike the interface handlers, these do not call
    ''' saveOptionsToFile.
    ''' </summary>
    Private Sub MenuFontSmallest_Click(ByVal sender As Object, ByVal e As EventArgs)
        _menuFontSmall.Checked = False
        _menuFontNormal.Checked = False
        _menuFontLarge.Checked = False
        _menuFontSmallest.Checked = True
        _options.fontSize = "smallest"
        refreshPage()
    End Sub

    Private Sub MenuFontSmall_Click(ByVal sender As Object, ByVal e As EventArgs)
        _menuFontSmallest.Checked = False
        _menuFontNormal.Checked = False
        _menuFontLarge.Checked = False
        _menuFontSmall.Checked = True
        _options.fontSize = "small"
        refreshPage()
    End Sub

    Private Sub MenuFontNormal_Click(ByVal sender As Object, ByVal e As EventArgs)
        _menuFontSmallest.Checked = False
        _menuFontSmall.Checked = False
        _menuFontLarge.Checked = False
        _menuFontNormal.Checked = True
        _options.fontSize = "normal"
        refreshPage()
    End Sub

    Private Sub MenuFontLarge_Click(ByVal sender As Object, ByVal e As EventArgs)
        _menuFontSmallest.Checked = False
        _menuFontSmall.Checked = False
        _menuFontNormal.Checked = False
        _menuFontLarge.Checked = True
        _options.fontSize = "large"
        refreshPage()
    End Sub

    ''' <summary>
    ''' The two interface items form a pair that sets _options.touchFlo; the options are saved
    ''' before refreshPage so the file already holds the new style when the page is rebuilt.
    ''' </summary>
    Private Sub MenuInterfaceKinetic_Click(ByVal sender As Object, ByVal e As EventArgs)
        _processingMenu = True
        _menuInterfaceStandard.Checked = False
        _menuInterfaceKinetic.Checked = True
        _options.touchFlo = True
        saveOptionsToFile()
        refreshPage()
        _processingMenu = False
    End Sub

    Private Sub MenuInterfaceStandard_Click(ByVal sender As Object, ByVal e As EventArgs)
        _processingMenu = True
        _menuInterfaceKinetic.Checked = False
        _menuInterfaceStandard.Checked = True
        _options.touchFlo = False
        saveOptionsToFile()
        refreshPage()
        _processingMenu = False
    End Sub

    ''' <summary>
    ''' Returns the content panel to an empty state: it hides the selection and more frames, resets
    ''' the selection, scroll and section state, and removes every child control except nested
    ''' panels and the named background and frame controls.
    ''' </summary>
    Private Sub clearPanel()
        Dim thisControl As Control, removeItems As ArrayList

        Try
            ' The frames are hidden rather than removed because the loop below keeps them on the
            ' panel.
            _selectionFrame.Visible = False
            _selectionFrameSmall.Visible = False
            _moreFrame.Visible = False

            ' -1 means no more link is selected; the selection index starts again at the first
            ' item.
            _moreIndex = -1
            _selectionIndex = 0
            _scrollOffset = 0

            _programmeThumbs = New ArrayList
            _programmeCategories = New ArrayList
            _moreLinks = New ArrayList
            ' -1 marks that no section split has been set for the new content.
            _sectionSplit = -1

            ' Controls are gathered first and removed in a second loop, because removing them
            ' inside the For Each would change the collection being enumerated.
            removeItems = New ArrayList

            For Each thisControl In mypanel.Controls
                ' A control is kept if it is any Panel or bears one of the four listed names;
                ' everything else is queued for removal.
                If TypeOf thisControl IsNot Panel And thisControl.Name <> "panelBgd" And thisControl.Name <> "selectionFrame" And thisControl.Name <> "selectionFrameSmall" And thisControl.Name <> "moreFrame" Then removeItems.Add(thisControl)
            Next

            For i As Integer = 0 To removeItems.Count - 1
                mypanel.Controls.Remove(CType(removeItems(i), Control))
                CType(removeItems(i), Control).Dispose()
            Next

            ' Paging flags and the footer reference are cleared last, after the controls are gone;
            ' an exception before this point skips them and goes to showError.
            _hasNext = False
            _hasPrev = False
            _footerLabel = Nothing
        Catch ex As Exception
            showError(ex.ToString)
        End Try
    End Sub

End Class
