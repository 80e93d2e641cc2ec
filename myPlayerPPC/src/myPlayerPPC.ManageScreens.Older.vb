Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

#Region "manage option screens"

    ' search history
    Private Sub showSearchHistory(ByVal sender As Object, ByVal e As EventArgs)
        ' Builds a full-window grey overlay listing past searches, with Remove Item and Clear All
        ' buttons below the list. Both buttons go to the same handler, removeItems.
        Try
            _dialogVisible = True
            ' The main panel's scroll position and the tracked offset are reset together, but only
            ' when a header logo exists, so the two stay in step.
            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If
            Dim pl As New Panel
            pl.Name = "SearchHistory"
            pl.Dock = DockStyle.Fill
            pl.BackColor = Color.LightGray
            pl.Location = New System.Drawing.Point(0, 0)

            Dim lb As New Label
            lb.Location = New System.Drawing.Point(getScaledWidth(4), 10 * scaleY)
            lb.Size = New System.Drawing.Size(getScaledWidth(190), 16 * scaleY)
            lb.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            lb.Text = "Search History"
            pl.Controls.Add(lb)

            Dim lBox As New ListBox
            Dim vOffset As Integer = 0
            ' Landscape shows 5 list rows instead of 8 and lifts the buttons by vOffset. With
            ' scaleY=1 in portrait, the list is 8*16=128 high and the buttons sit at y=154. In
            ' landscape, vOffset is -6, the list is 80 high and the buttons sit at (80+26-6)=100.
            Dim numLines As Integer = 8
            If landscape = True Then
                numLines = 5
                vOffset = -2 - (4 * scaleY)
            End If
            lBox.Location = New System.Drawing.Point(getScaledWidth(4), 28 * scaleY)
            lBox.Size = New System.Drawing.Size(getScaledWidth(200), numLines * 16 * scaleY)
            lBox.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            ' Entries are listed in stored order as their ToString text. An empty history gives an
            ' empty list, and the buttons are still added.
            For hst As Integer = 0 To _searchHistory.Count - 1
                ' For one application name, the "[sp]" marker is stripped from the displayed text
                ' only. The stored entries keep it.
                If _applicationName = "mySpot" Then
                    lBox.Items.Add(_searchHistory.Item(hst).ToString.Replace("[sp]", ""))
                Else
                    lBox.Items.Add(_searchHistory.Item(hst).ToString)
                End If

            Next
            pl.Controls.Add(lBox)

            ' Brackets are needed because Rem is a Visual Basic keyword.
            Dim [rem] As New Button
            [rem].Location = New System.Drawing.Point(getScaledWidth(4), (numLines * 16 + 26 + vOffset) * scaleY)
            [rem].Size = New System.Drawing.Size(getScaledWidth(104), 22 * scaleY)
            [rem].Text = "Remove Item"
            ' Each button carries the list box in Tag, so the shared handler can reach the list
            ' and its selection without a field.
            [rem].Tag = lBox
            AddHandler [rem].Click, AddressOf removeItems
            pl.Controls.Add([rem])

            Dim clr As New Button
            clr.Location = New System.Drawing.Point(getScaledWidth(112), (numLines * 16 + 26 + vOffset) * scaleY)
            clr.Size = New System.Drawing.Size(getScaledWidth(92), 22 * scaleY)
            clr.Text = "Clear All"
            clr.Tag = lBox
            AddHandler clr.Click, AddressOf removeItems
            pl.Controls.Add(clr)

            ' The panel fills the form and is brought to the front, so it covers the normal view.
            ' _optionsPanel keeps a reference to whichever option screen is open.
            Me.Controls.Add(pl)
            pl.BringToFront()
            _optionsPanel = pl
            Me.showMenu()

        Catch ex As Exception
            ' Any failure while building the screen is reported through showError with the full
            ' exception text. It does not escape the click handler.
            showError(ex.ToString)
        End Try
    End Sub

    'manage channels
    Private Sub showManageChannels(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The background worker's terminate flag is set before the channel lists are read or
            ' rebuilt.
            If Not aThread Is Nothing Then
                aThread.terminate = True
            End If
            _dialogVisible = True
            If Not _headerLogo Is Nothing Then
                mypanel.AutoScrollPosition = New Point(0, 0)
                _scrollOffset = 0
            End If
            Dim pl As New Panel
            pl.Name = "ManageChannels"
            ' sender must be a MenuItem, otherwise CType throws and the error is shown. Exactly
            ' "Manage TV" selects TV mode, and every other menu text selects radio. The panel's
            ' Tag then drives every later TV/radio branch.
            If CType(sender, System.Windows.Forms.MenuItem).Text = "Manage TV" Then
                pl.Tag = "tv"
                ' The full list is loaded only on first use, when it is still empty. Later visits
                ' reuse what is already loaded.
                If _additionalLiveTVChannels.Count = 0 Then
                    initChannels(False)
                End If
            Else
                pl.Tag = "radio"
                If _additionalLiveRadioStations.Count = 0 Then
                    initStations()
                End If
            End If
            pl.Dock = DockStyle.Fill
            pl.BackColor = Color.LightGray
            pl.Location = New System.Drawing.Point(0, 0)

            Dim lb As New Label
            lb.Location = New System.Drawing.Point(getScaledWidth(4), 10 * scaleY)
            lb.Size = New System.Drawing.Size(getScaledWidth(100), 16 * scaleY)
            lb.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            If pl.Tag = "tv" Then
                lb.Text = "Favourites Listed"
            Else
                lb.Text = "Favourites Listed"
            End If
            pl.Controls.Add(lb)

            ' The left list shows the custom (favourite) entries by name, in stored order.
            Dim lBoxA As New ListBox
            lBoxA.Name = "ChannelsLoaded"
            lBoxA.Location = New System.Drawing.Point(getScaledWidth(4), 28 * scaleY)
            Dim vOffset As Integer = 0
            Dim numLines As Integer = 8
            If landscape = True Then
                numLines = 5
                vOffset = -2 - (4 * scaleY)
            End If
            lBoxA.Size = New System.Drawing.Size(getScaledWidth(100), numLines * 16 * scaleY)
            lBoxA.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            ' Both lists share one selection handler, selectedIndexChanged.
            AddHandler lBoxA.SelectedIndexChanged, AddressOf selectedIndexChanged
            If pl.Tag = "tv" Then
                For chn As Integer = 0 To _customLiveTVChannels.Count - 1
                    lBoxA.Items.Add(CType(_customLiveTVChannels.Item(chn), addChannel).name)
                Next
            Else
                For stn As Integer = 0 To _customLiveRadioStations.Count - 1
                    lBoxA.Items.Add(CType(_customLiveRadioStations.Item(stn), addChannel).name)
                Next
            End If
            pl.Controls.Add(lBoxA)

            lb = New Label
            lb.Location = New System.Drawing.Point(getScaledWidth(108), 10 * scaleY)
            lb.Size = New System.Drawing.Size(getScaledWidth(100), 16 * scaleY)
            lb.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            If pl.Tag = "tv" Then
                lb.Text = "Other Channels"
            Else
                lb.Text = "Other Stations"
            End If
            pl.Controls.Add(lb)

            Dim lBoxB As New ListBox
            lBoxB.Name = "OtherStations"
            lBoxB.Location = New System.Drawing.Point(getScaledWidth(108), 28 * scaleY)
            lBoxB.Size = New System.Drawing.Size(getScaledWidth(100), numLines * 16 * scaleY)
            lBoxB.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            AddHandler lBoxB.SelectedIndexChanged, AddressOf selectedIndexChanged
            If pl.Tag = "tv" Then
                For cnx As Integer = 0 To _additionalLiveTVChannels.Count - 1
                    ' The right list shows only the entries that are not already favourites. For
                    ' example, with additional A, B, C and custom B, the right list shows A and C.
                    ' The match relies on the custom list's Contains finding the same entries held
                    ' in the additional list.
                    If _customLiveTVChannels.Contains(_additionalLiveTVChannels.Item(cnx)) = False Then
                        lBoxB.Items.Add(CType(_additionalLiveTVChannels.Item(cnx), addChannel).name)
                    End If
                Next
            Else
                For stnx As Integer = 0 To _additionalLiveRadioStations.Count - 1
                    If _customLiveRadioStations.Contains(_additionalLiveRadioStations.Item(stnx)) = False Then
                        lBoxB.Items.Add(CType(_additionalLiveRadioStations.Item(stnx), addChannel).name)
                    End If
                Next
            End If
            pl.Controls.Add(lBoxB)

            Dim hide As New Button
            hide.Location = New System.Drawing.Point(getScaledWidth(4), (numLines * 16 + 26 + vOffset) * scaleY)
            hide.Size = New System.Drawing.Size(getScaledWidth(100), 22 * scaleY)
            If pl.Tag = "tv" Then
                hide.Text = "Hide Channel >"
            Else
                hide.Text = "Hide Station >"
            End If
            hide.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            ' moveChannel receives its source list through Tag. Hide takes from the favourites
            ' list and Show takes from the other list.
            hide.Tag = lBoxA
            AddHandler hide.Click, AddressOf moveChannel
            pl.Controls.Add(hide)

            Dim show As New Button
            show.Location = New System.Drawing.Point(getScaledWidth(108), (numLines * 16 + 26 + vOffset) * scaleY)
            show.Size = New System.Drawing.Size(getScaledWidth(100), 22 * scaleY)
            If pl.Tag = "tv" Then
                show.Text = "< Show Channel"
            Else
                show.Text = "< Show Station"
            End If
            show.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            show.Tag = lBoxB
            AddHandler show.Click, AddressOf moveChannel
            pl.Controls.Add(show)

            Dim addh As New Button
            ' The offset of +52 instead of +26 places Add Custom one button row below Show, in the
            ' right column. Its Tag is the other-stations list.
            addh.Location = New System.Drawing.Point(getScaledWidth(108), (numLines * 16 + 52 + vOffset) * scaleY)
            addh.Size = New System.Drawing.Size(getScaledWidth(100), 22 * scaleY)
            addh.Text = "Add Custom ..."
            addh.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
            addh.Tag = lBoxB
            AddHandler addh.Click, AddressOf editChannel
            pl.Controls.Add(addh)

            Dim chp As CheckBox
            ' Only the TV screen gets this label and checkbox. The box starts from the stored
            ' setting in _options, and clicks are handled by checkChanged.
            If pl.Tag = "tv" Then
                lb = New Label
                lb.Location = New System.Drawing.Point(getScaledWidth(8), (numLines * 16 + 86 + vOffset) * scaleY)
                lb.Size = New System.Drawing.Size(getScaledWidth(176), 16 * scaleY)
                lb.Font = New System.Drawing.Font("Tahoma", fontSize, FontStyle.Regular)
                lb.Text = "Show BBC iPlayer live TV channels"
                pl.Controls.Add(lb)
                chp = New CheckBox
                chp.Name = "check_showBBC"
                ' The checkbox sits at +81 while the label sits at +86, so the 24-unit box lines
                ' up with the 16-unit label.
                chp.Location = New System.Drawing.Point(getScaledWidth(186), (numLines * 16 + 81 + vOffset) * scaleY)
                chp.Size = New System.Drawing.Size(getScaledWidth(24), 24 * scaleY)
                chp.Checked = _options.showBBCLiveTV
                AddHandler chp.Click, AddressOf checkChanged
                pl.Controls.Add(chp)
            End If

            Me.Controls.Add(pl)
            pl.BringToFront()
            _optionsPanel = pl
            Me.showMenu()

        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

#End Region

#Region "dynamic menu"

    ' adds the dynamic custom menus
    Private Sub addDynamicMenu(ByVal parent As MenuItem)
        ' Adds menu items under parent from _dynamicMenu entries whose text matches parent.Text.
        ' "Parent|a,b" adds a and b directly under parent. "Parent_Sub|x,y" adds x and y under an
        ' existing child named Sub. Entries are handled in list order, so a sub entry only finds
        ' its child if an earlier entry or other code created it. Any exception is reported through
        ' showError and skips all remaining entries.
        Try
            Dim cl As String = parent.Text
            If _dynamicMenu.Count > 0 Then
                For ix As Integer = 0 To _dynamicMenu.Count - 1
                    Dim itm As String = _dynamicMenu.Item(ix).ToString
                    ' IndexOf matches "Parent|" anywhere in the entry, not only at its start. This
                    ' branch is tested before the sub-menu branch. For example, with parent
                    ' "Music", "Music|Rock,Pop" adds Rock and Pop, each wired to MenuView_Click.
                    If itm.IndexOf(cl & "|") > -1 Then
                        itm = itm.Substring(itm.IndexOf("|") + 1)
                        Dim strar() As String = itm.Split(","c)
                        For it As Integer = 0 To strar.Length - 1
                            Dim newItem As New MenuItem
                            newItem.Text = strar(it)
                            parent.MenuItems.Add(newItem)
                            AddHandler newItem.Click, AddressOf MenuView_Click
                        Next
                        ' sub menu
                    ElseIf itm.StartsWith(cl & "_") Then
                        ' For example, "Music_Rock|Indie,Metal" becomes "Rock|Indie,Metal", giving
                        ' tCat "Rock" and the items Indie and Metal. An entry with no "|" makes
                        ' Substring(0, -1) throw, which ends processing through the Catch.
                        itm = itm.Replace(cl & "_", "")
                        Dim tCat As String = itm.Substring(0, itm.IndexOf("|"))
                        itm = itm.Substring(itm.IndexOf("|") + 1)
                        Dim strar() As String = itm.Split(","c)
                        ' Only the first child whose text equals tCat receives the items, because
                        ' of Exit For. If no child matches, the entry adds nothing.
                        For cm As Integer = 0 To parent.MenuItems.Count - 1
                            Dim mm As MenuItem = parent.MenuItems(cm)
                            If mm.Text = tCat Then
                                For cs As Integer = 0 To strar.Length - 1
                                    Dim newItem As New MenuItem
                                    newItem.Text = strar(cs)
                                    mm.MenuItems.Add(newItem)
                                    AddHandler newItem.Click, AddressOf MenuView_Click
                                Next
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            showError(ex.ToString)
        End Try

    End Sub

#End Region

End Class
