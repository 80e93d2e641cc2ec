Imports System.IO
Imports System.Net

Partial Public Class myPlayerPPC : Inherits System.Windows.Forms.Form

#Region "Menu Functions"
    Private Sub showAbout()

        Dim myReader As StreamReader = Nothing

        Try
            ' Only raises the worker's terminate flag. The panel build continues at once, without
            ' waiting for the worker to stop.
            If Not Me.aThread Is Nothing Then Me.aThread.terminate = True

            ' Stays True for the whole build. Finally clears it, so it is reset even when an
            ' exception is caught and shown.
            Me._processingMenu = True

            ' Entry 0 is always the download option. A second entry is added only when the updater
            ' executable exists, so the count is 1 or 2; it picks the message wording and sets the
            ' vertical position of the checkbox row.
            Dim ListItems As New ArrayList

            ListItems.Add("Download " & _applicationName & " " & _latestVersion)
            If File.Exists("\Windows\AppToDate.exe") Then ListItems.Add("Update with AppToDate")
            ' The defaults describe the up-to-date case. The branches below overwrite aboutText
            ' and messageText, and listAdjust stays 0 unless a fetched notification replaces the
            ' message.
            Dim aboutText As String = "You are running the latest version", deviceKeyText As String = Me.encryptDeviceGuid(), messageText As String = "Click here to visit the " & _applicationName & " web site for details on all of the latest features and developments", checkText As String = "Check for updates automatically", listAdjust As Integer = 0

            ' An empty key leaves the key line blank instead of showing a bare caption.
            If deviceKeyText <> "" Then deviceKeyText = "Device Key: " & deviceKeyText

            ' Branch order matters. An unknown latest version is tested first (mandatory before
            ' plain), then a newer version, and last a mandatory flag whose latest version is not
            ' newer.
            If Me._updateMandatory And Me._latestVersion = "" Then
                aboutText = "Unable to verify current version"
                messageText = "Your version of " & _applicationName & " may be out of date - please select one of the following options for an update"
            ElseIf Me._latestVersion = "" Then
                aboutText = "Unable to check for latest version"
            ElseIf Me._latestVersion > _version Then
                aboutText = _applicationName & " " & _latestVersion & " is now available"

                ' With only the download button, the text points to "the link below". With the
                ' updater option as well, it asks the user to choose; the mandatory wording is the
                ' same in both cases.
                If ListItems.Count = 1 Then
                    If Me._updateMandatory Then
                        messageText = "This version of " & _applicationName & " is no longer compatible with the latest streaming content - please download " & _latestVersion
                    Else
                        messageText = "Your version of " & _applicationName & " is out of date - please click the link below to download the latest version"
                    End If
                Else
                    If Me._updateMandatory Then
                        messageText = "This version of " & _applicationName & " is no longer compatible with the latest streaming content - please download " & _latestVersion
                    Else
                        messageText = "Your version of " & _applicationName & " is out of date - please select one of the following options for an update"
                    End If
                End If
            ElseIf Me._updateMandatory Then
                ' Update is mandatory, yet the latest version is not newer, so the version cannot
                ' be verified. The first button is relabelled below to a plain download without a
                ' version number.
                aboutText = "Unable to verify current version"
                messageText = "Your version of " & _applicationName & " seems to be out of date - please download and / or reinstall the latest version"

                ListItems(0) = "Download " & _applicationName
            End If

            ' The notification page is fetched synchronously while the menu is being processed.
            ' Any request or parse failure jumps to Catch, and the panel is then not added to the
            ' form.
            If Me._notificationURL <> "" Then
                Dim myRequest As HttpWebRequest = WebRequest.Create(Me._notificationURL), myResponse As HttpWebResponse = myRequest.GetResponse

                myReader = New StreamReader(myResponse.GetResponseStream())

                Dim response As String = myReader.ReadToEnd()

                myReader.Close()

                ' Only the text between the first "<p>" and the next "</p>" is kept. For example
                ' "<html><p>Hi</p>" yields "Hi". When "</p>" is absent, IndexOf gives -1,
                ' Substring throws and Catch shows the error.
                If response.IndexOf("<p>") > -1 Then
                    response = response.Substring(response.IndexOf("<p>") + 3)
                    response = response.Substring(0, response.IndexOf("</p>"))

                    messageText = response
                    ' A notice replaces the status line and turns the checkbox into an opt-out. A
                    ' listAdjust of 20 moves the checkbox row 20 units lower.
                    aboutText = ""

                    checkText = "Do not show this message again"
                    listAdjust = 20
                End If
            End If

            Dim applicationTitle As String = _applicationName

            ' Only the generic name gets the application type appended, separated by a space.
            If applicationTitle = "myPlayer" Then applicationTitle &= " " & _applicationType

            Dim debugText As String = ""

            If Me._options.debugmode Then debugText = " (debug)"

            Dim infoP As Panel = loadInfoPanel(applicationTitle, "Version: " & _version & debugText, aboutText, deviceKeyText, messageText, "", "")

            ' Buttons appear when a newer version exists or the version could not be verified.
            ' Otherwise the web-site sentence in the message box is made clickable.
            If Me._latestVersion > Me._version Or aboutText = "Unable to verify current version" Then
                For i As Integer = 0 To ListItems.Count - 1
                    Dim newButton As New Button

                    ' Each button is centred: its left edge is half the panel width minus half its
                    ' scaled 150 width. Rows start at 120 and step by 30 before scaling, so the
                    ' second button sits at 150 * scaleY.
                    newButton.Location = New Point(infoP.Width / 2 - Me.getScaledWidth(75), (120 + i * 30) * scaleY)
                    newButton.Size = New Size(Me.getScaledWidth(150), 24 * scaleY)
                    newButton.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                    newButton.Text = ListItems(i).ToString()

                    ' Forms whose Name lacks "PPC" get tinted buttons. The PPC variant keeps the
                    ' default colour.
                    If Me.Name.IndexOf("PPC") = -1 Then newButton.BackColor = Color.LightSteelBlue

                    AddHandler newButton.Click, AddressOf Me.clickAboutLink

                    infoP.Controls.Add(newButton)

                    newButton.BringToFront()
                Next
            Else
                ' Scans the panel returned by loadInfoPanel for the text box holding the default
                ' message. Its Tag then carries the address that clickAboutLink opens.
                For Each myChild As Control In infoP.Controls
                    If TypeOf myChild Is TextBox Then
                        Dim myTextBox As TextBox = myChild

                        If myTextBox.Text.IndexOf(_applicationName & " web site") > -1 Then
                            myTextBox.Tag = "http://www.landarix.example/" & _applicationName

                            ' Non-PPC forms react to Click. The PPC form reacts to GotFocus
                            ' instead.
                            If Me.Name.IndexOf("PPC") = -1 Then
                                AddHandler myTextBox.Click, AddressOf Me.clickAboutLink
                            Else
                                AddHandler myTextBox.GotFocus, AddressOf Me.clickAboutLink
                            End If
                        End If
                    End If
                Next
            End If

            Dim myLabel As New Label

            ' The row sits below the button area: 126 plus 30 per list item plus listAdjust. Two
            ' items with a notification give (126 + 60 + 20) * scaleY = 206 * scaleY. The count is
            ' used even when no buttons were added.
            myLabel.Location = New Point(Me.getScaledWidth(8), (126 + ListItems.Count * 30 + listAdjust) * scaleY)
            myLabel.Size = New Size(infoP.Width - Me.getScaledWidth(35), 16 * scaleY)
            myLabel.BackColor = Color.Black
            myLabel.ForeColor = Color.DimGray
            myLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
            myLabel.Text = checkText

            infoP.Controls.Add(myLabel)

            myLabel.BringToFront()

            ' The checkbox Name tells checkChanged which setting a click applies to: auto-update
            ' or the notification opt-out.
            Dim updateBox As New CheckBox

            If checkText = "Check for updates automatically" Then
                updateBox.Name = "check_update"
            Else
                updateBox.Name = "check_notification"
            End If

            updateBox.Location = New Point(infoP.Width - Me.getScaledWidth(26), (126 + ListItems.Count * 30 + listAdjust) * scaleY)
            updateBox.Size = New Size(Me.getScaledWidth(16), 16 * scaleY)
            ' Starts from the saved auto-update option. In notification mode it is then forced
            ' unchecked.
            updateBox.Checked = Me._options.autoUpdate

            If myLabel.Text.StartsWith("Do not") Then updateBox.Checked = False

            AddHandler updateBox.Click, AddressOf Me.checkChanged

            infoP.Controls.Add(updateBox)

            updateBox.BringToFront()

            ' Location and key rows use fixed heights of 190 and 208 (scaled), independent of the
            ' button rows above.
            If Me._IPCountry <> "" Then
                myLabel = New Label

                myLabel.BackColor = Color.Black
                myLabel.ForeColor = Color.DimGray
                myLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                myLabel.Text = "Location: " & Me._IPCountry
                myLabel.Size = New Size(Me.getScaledWidth(280), 14 * scaleY)
                myLabel.Location = New Point(Me.getScaledWidth(8), 190 * scaleY)

                infoP.Controls.Add(myLabel)

                myLabel.BringToFront()
            End If

            ' Shown only when a key is stored and the application type is not "Lite".
            If Me._options.registrationKey <> "" And Not _applicationType = "Lite" Then
                myLabel = New Label

                myLabel.BackColor = Color.Black
                myLabel.ForeColor = Color.DimGray
                myLabel.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                myLabel.Text = "Reg Key:"
                myLabel.Size = New Size(Me.getScaledWidth(54), 14 * scaleY)
                myLabel.Location = New Point(Me.getScaledWidth(8), 208 * scaleY)

                infoP.Controls.Add(myLabel)

                myLabel.BringToFront()

                ' A borderless text box is used rather than a label, so the key text can be
                ' selected. HideSelection hides the highlight when the box loses focus.
                Dim keyText As New TextBox

                keyText.BorderStyle = BorderStyle.None
                keyText.HideSelection = True
                keyText.BackColor = Color.Black
                keyText.ForeColor = Color.Silver
                keyText.Font = New Font("Tahoma", fontSize, FontStyle.Regular)
                keyText.Text = _options.registrationKey
                keyText.Location = New Point(Me.getScaledWidth(60), 208 * scaleY)
                keyText.Size = New Size(infoP.Width - Me.getScaledWidth(76), 16 * scaleY)

                infoP.Controls.Add(keyText)

                keyText.BringToFront()
            End If

            ' The controls above were added to infoP, but the panel put on the form is the
            ' _infoPanel field.
            Me.Controls.Add(Me._infoPanel)

            Me._infoPanel.BringToFront()
        Catch ex As Exception
            ' Any failure, including the notification request, shows the exception text. In that
            ' case the panel is never added to the form.
            showError(ex.ToString)
        Finally
            If Not myReader Is Nothing Then myReader.Close()

            Me._processingMenu = False
        End Try
    End Sub
#End Region

#Region "Account Panel Functions"
    ''' <summary>
    ''' Sends the chosen credit value with the encrypted email and password to the credit service
    ''' and returns the raw reply. The result is empty when no valid option is chosen, or the
    ''' exception text if the request fails.
    ''' </summary>
    Private Function processPayPal(ByVal email As String, ByVal pwd As String, ByVal paynow As Boolean) As String
        Dim output As String = "", myReader As StreamReader = Nothing, lastResponse As String = ""

        Try
            Dim creditValue As String = ""

            ' Indexes 0 to 4 map to 500 through 2000. Any other index, such as -1 for no
            ' selection, leaves creditValue empty, so no request is sent.
            For Each myChild As Control In Me._accountPanel.Controls
                If myChild.Name = "combo_credit" Then
                    Select Case CType(myChild, ComboBox).SelectedIndex
                        Case 0
                            creditValue = "500"

                        Case 1
                            creditValue = "750"

                        Case 2
                            creditValue = "1000"

                        Case 3
                            creditValue = "1500"

                        Case 4
                            creditValue = "2000"
                    End Select
                End If
            Next

            ' Both requests differ only by confirm=paynow. clickPayPalLogin reads totals from the
            ' first reply and a transaction ID from the second.
            If Not paynow Then
                If creditValue <> "" Then
                    ' The parameter joins the two encrypted values with "S". The request blocks
                    ' until the reply is read.
                    Dim myParam As String = Me.encryptParam(email) & "S" & Me.encryptParam(pwd), callURL As String = "http://203.0.113.10/credit.aspx?value=" & creditValue & "&param=" & myParam, myRequest As HttpWebRequest = WebRequest.Create(callURL), myResponse As HttpWebResponse = myRequest.GetResponse

                    myReader = New StreamReader(myResponse.GetResponseStream())

                    output = myReader.ReadToEnd()

                    myReader.Close()

                    lastResponse = output
                End If
            ElseIf creditValue <> "" Then
                Dim myParam As String = Me.encryptParam(email) & "S" & Me.encryptParam(pwd), callURL As String = "http://203.0.113.10/credit.aspx?value=" & creditValue & "&param=" & myParam & "&confirm=paynow", myRequest As HttpWebRequest = WebRequest.Create(callURL), myResponse As HttpWebResponse = myRequest.GetResponse

                myReader = New StreamReader(myResponse.GetResponseStream())

                output = myReader.ReadToEnd()

                myReader.Close()

                lastResponse = output
            End If
        Catch ex As Exception
            ' Callers receive the exception text as if it were the reply. On the login path it
            ' matches none of the expected markers and is passed to showError.
            lastResponse = ex.ToString
        Finally
            If Not myReader Is Nothing Then myReader.Close()
        End Try

        Return lastResponse
    End Function

    ''' <summary>
    ''' Handles two picture buttons told apart by Name: paypal_login confirms the amount and
    ''' paypal_paynow completes the purchase. The clicked button is hidden while working; Finally
    ''' shows it again unless transactionComplete was set.
    ''' </summary>
    Private Sub clickPayPalLogin(ByVal sender As Object, ByVal e As EventArgs)
        Dim transactionComplete As Boolean = False

        Try
            CType(sender, PictureBox).Visible = False

            Dim creditValue As String = "", statusBox As Label = Nothing, linkBack As LinkLabel = Nothing, linkCancel As LinkLabel = Nothing, noteBox As TextBox = Nothing, email As String = "", pwd As String = ""

            ' Non-empty fields are disabled so they cannot change mid-request. Empty fields stay
            ' editable.
            For Each myChild As Control In Me._accountPanel.Controls
                If myChild.Name = "EmailBox" Then
                    email = myChild.Text

                    If email <> "" Then myChild.Enabled = False
                ElseIf myChild.Name = "PwdBox" Then
                    pwd = myChild.Text

                    If pwd <> "" Then myChild.Enabled = False
                End If
            Next

            ' The credit value and status controls are collected only when both fields are filled.
            ' Otherwise creditValue stays empty and no amount is parsed.
            If email <> "" And pwd <> "" Then
                For Each myChild As Control In Me._accountPanel.Controls
                    If myChild.Name = "combo_credit" Then
                        Dim creditCombo As ComboBox = myChild

                        ' The combo is enabled only while its item text is read. With no selection
                        ' the index is -1, Items throws and Catch restores the button.
                        creditCombo.Enabled = True

                        creditValue = creditCombo.Items(creditCombo.SelectedIndex).ToString()

                        creditCombo.Enabled = False

                    ElseIf myChild.Name = "label_status" Then
                        statusBox = myChild
                    ElseIf myChild.Name = "link_back" Then
                        linkBack = myChild
                    ElseIf myChild.Name = "link_cancel" Then
                        linkCancel = myChild
                    ElseIf myChild.Name = "NoteBox" Then
                        noteBox = myChild
                        noteBox.Visible = False
                    End If
                Next

                If Not statusBox Is Nothing Then
                    If CType(sender, PictureBox).Name = "paypal_paynow" Then statusBox.Text = "Processing ..."

                    If Not linkBack Is Nothing Then linkBack.Visible = False
                    If Not linkCancel Is Nothing Then linkCancel.Visible = False

                    ' showMenu and DoEvents let the status text and hidden links repaint before
                    ' the blocking web request.
                    showMenu()
                    Application.DoEvents()
                End If
            End If

            Dim creditAmount As String = "", creditCurrency As String = ""

            ' Splits the item text at "KB": the amount runs through "KB" and the currency is the
            ' rest without parentheses. For example "500,000 KB (1.00 GBP)" gives "500,000 KB" and
            ' "1.00 GBP".
            If creditValue.IndexOf("KB") > -1 Then
                creditAmount = creditValue.Substring(0, creditValue.IndexOf("KB") + 2).Trim(" ")
                creditCurrency = creditValue.Substring(creditValue.IndexOf("KB") + 2).Trim(" ").Replace("(", "").Replace(")", "")
            End If

            Application.DoEvents()

            If CType(sender, PictureBox).Name = "paypal_login" Then
                If email <> "" And pwd <> "" Then
                    Dim response As String = Me.processPayPal(email, pwd, False)

                    ' A confirmation reply needs both markers. The two login-error phrases are
                    ' checked next, and any other reply goes to showError.
                    If response.IndexOf("funding_source_id") > -1 And response.IndexOf("""totals-value""") > -1 Then
                        ' Strong tags are removed first so a value is not cut short at an inner
                        ' "<".
                        response = response.Replace("<strong>", "").Replace("</strong>", "")

                        'Work out credit values
                        Dim creditAmountConfirm As String = "", currencyAmountConfirm As String = "", userCurrencyConfirm As String = "", userAmountConfirm As String = ""

                        ' Each value is the text after the first ">" following its marker, up to
                        ' the next "<". The offsets 14, 17 and 14 are the lengths of the quoted
                        ' markers. For example, "totals-value" in quotes, then ">5.00</span>",
                        ' gives "5.00".
                        If response.IndexOf("""totals-value""") > -1 Then
                            creditAmountConfirm = response.Substring(response.IndexOf("""totals-value""") + 14)
                            creditAmountConfirm = creditAmountConfirm.Substring(creditAmountConfirm.IndexOf(">") + 1)
                            creditAmountConfirm = creditAmountConfirm.Substring(0, creditAmountConfirm.IndexOf("<"))
                        End If

                        If response.IndexOf("""totals-currency""") > -1 Then
                            currencyAmountConfirm = response.Substring(response.IndexOf("""totals-currency""") + 17)
                            currencyAmountConfirm = currencyAmountConfirm.Substring(currencyAmountConfirm.IndexOf(">") + 1)
                            currencyAmountConfirm = currencyAmountConfirm.Substring(0, currencyAmountConfirm.IndexOf("<"))
                        End If

                        If response.IndexOf("class=""amount""") > -1 Then
                            userAmountConfirm = response.Substring(response.IndexOf("class=""amount""") + 14)
                            userAmountConfirm = userAmountConfirm.Substring(userAmountConfirm.IndexOf(">") + 1)
                            userAmountConfirm = userAmountConfirm.Substring(0, userAmountConfirm.IndexOf("<"))

                            ' Splits at the first space, so "5.00 GBP" becomes amount "5.00" and
                            ' currency "GBP". With no space, the currency stays empty.
                            If userAmountConfirm.IndexOf(" ") > -1 Then
                                userCurrencyConfirm = userAmountConfirm.Substring(userAmountConfirm.IndexOf(" ") + 1)
                                userAmountConfirm = userAmountConfirm.Substring(0, userAmountConfirm.IndexOf(" "))
                            End If
                        End If

                        ' The sender's Tag holds the pay-now button to reveal. Without it nothing
                        ' changes on screen and transactionComplete stays False, so the login
                        ' button reappears.
                        If Not CType(sender, PictureBox).Tag Is Nothing Then
                            If TypeOf (CType(sender, PictureBox).Tag) Is PictureBox Then
                                Dim buttonBack As PictureBox = CType(sender, PictureBox).Tag

                                buttonBack.Visible = True

                                ' Keeps the login button hidden in Finally, now that the pay-now
                                ' button takes its place.
                                transactionComplete = True

                                For Each myChild As Control In Me._accountPanel.Controls
                                    If myChild.Name = "label_email" Or myChild.Name = "EmailBox" Or myChild.Name = "label_pwd" Or myChild.Name = "PwdBox" Then
                                        myChild.Visible = False
                                    ElseIf myChild.Name = "link_cancel" Then
                                        myChild.Visible = True
                                    ElseIf myChild.Name = "label_confirm" Then
                                        myChild.Text = "Confirmation: " & creditAmount & " credit"
                                        myChild.Visible = True

                                        ' Stores the three parsed values joined by "|". The
                                        ' pay-now step later splits them back into infoFields 0 to
                                        ' 2.
                                        myChild.Tag = creditAmountConfirm & "|" & userAmountConfirm & "|" & userCurrencyConfirm
                                    ElseIf myChild.Name = "label_detail" Then
                                        myChild.Text = creditAmountConfirm & " (" & currencyAmountConfirm & ") from " & email
                                        myChild.Visible = True
                                    End If
                                Next
                            End If
                        End If
                    ElseIf response.IndexOf("Please make sure you enter your <b>email address</b> and <b>password</b> correctly.") > -1 Or response.IndexOf("Please enter a valid email address") > -1 Then
                        ' On a credential error the note appears, the email is selected for
                        ' retyping and the password is cleared.
                        If Not noteBox Is Nothing Then noteBox.Visible = True

                        For Each myChild As Control In Me._accountPanel.Controls
                            If myChild.Name = "EmailBox" Then
                                Dim emailBox As TextBox = myChild

                                emailBox.Enabled = True
                                emailBox.SelectionStart = 0
                                emailBox.SelectionLength = emailBox.Text.Length

                                emailBox.Focus()
                            ElseIf myChild.Name = "PwdBox" Then
                                Dim pwdBox As TextBox = myChild

                                pwdBox.Enabled = True
                                pwdBox.Text = ""
                            End If
                        Next
                    Else
                        Me.showError(response)
                    End If
                End If
            ElseIf CType(sender, PictureBox).Name = "paypal_paynow" Then
                ' Uses the email and password read from the boxes above. The reply is searched
                ' only for a transaction ID.
                Dim response As String = Me.processPayPal(email, pwd, True)

                ' The amounts default to "0.0" and the currency and ID to empty. They keep these
                ' values when the stored Tag or the ID marker is missing.
                Dim infoFields() As String = {"0.0", "0.0", "", ""}

                If response.IndexOf("Transaction ID: ") > -1 Then
                    Dim transactionId As String = response.Substring(response.IndexOf("Transaction ID: ") + 16)

                    ' The ID is the text after "Transaction ID: " up to the next "<".
                    transactionId = transactionId.Substring(0, transactionId.IndexOf("<"))

                    infoFields(3) = transactionId
                End If

                For Each myChild As Control In Me._accountPanel.Controls
                    If myChild.Name = "label_confirm" Then
                        myChild.Text = "You have successfully added " & creditAmount

                        If Not myChild.Tag Is Nothing Then
                            Dim idList As String = myChild.Tag.ToString

                            ' Splits "a|b|c" into infoFields 0, 1 and 2. Fields 1 and 2 are filled
                            ' only when a second separator exists.
                            If idList.IndexOf("|") > -1 Then
                                infoFields(0) = idList.Substring(0, idList.IndexOf("|"))

                                idList = idList.Substring(idList.IndexOf("|") + 1)

                                If idList.IndexOf("|") > -1 Then
                                    infoFields(1) = idList.Substring(0, idList.IndexOf("|"))
                                    infoFields(2) = idList.Substring(idList.IndexOf("|") + 1)
                                End If
                            End If
                        End If
                    ElseIf myChild.Name = "label_detail" Then
                        myChild.Text = "credit, PayPal has emailed you a receipt of"
                    ElseIf myChild.Name = "label_extra" Then
                        myChild.Text = "this transaction (" & infoFields(3) & ")"
                        myChild.Visible = True
                    ElseIf myChild.Name = "label_status" Then
                        myChild.Visible = False
                        Application.DoEvents()
                    ElseIf myChild.Name = "link_addmore" Then
                        myChild.Visible = True
                    ElseIf myChild.Name = "credit_remaining" Then
                        Try
                            ' Commas and "KB" are removed from both values and the amounts are
                            ' added, then scaled by 1000 for formatKiloBytes. For example "1,000
                            ' KB" plus "500,000 KB" gives 501000, passed as "501000000". A parse
                            ' failure leaves the label unchanged.
                            Dim creditNow As Long = Long.Parse(myChild.Text.Replace(",", "").Replace("KB", "").Trim(" "))

                            creditNow += Long.Parse(creditAmount.Replace(",", "").Replace("KB", "").Trim(" "))

                            myChild.Text = Me.formatKiloBytes(CStr(creditNow * 1000)) & " KB"
                        Catch ex As Exception
                        End Try
                    End If
                Next

                ' Records the purchase: the credit times 1000, both amounts through
                ' getCurrencyValue, the currency, the credentials and the transaction ID. A parse
                ' failure here goes to Catch, and the pay-now button is shown again.
                Me.updateCredit(Long.Parse(creditAmount.Replace(",", "").Replace("KB", "").Trim(" ")) * 1000, Double.Parse(CStr(Me.getCurrencyValue(infoFields(0)))), Double.Parse(CStr(Me.getCurrencyValue(infoFields(1)))), infoFields(2), email, pwd, infoFields(3))

                'Update streaming settings
                For Each myChild As Control In Me._optionsPanel.Controls
                    ' Calls selectedIndexChanged as though the selection had changed, passing no
                    ' event args. Only the first control with this name is used.
                    If myChild.Name = "stream_setting" Then
                        Me.selectedIndexChanged(myChild, Nothing)

                        Exit For
                    End If
                Next

                transactionComplete = True

                Me.showMenu()
            End If

            ' The back link returns on every path that raised no exception, including when the
            ' fields were empty.
            If Not linkBack Is Nothing Then linkBack.Visible = True
        Catch ex As Exception
            showError(ex.ToString)
        Finally
            ' Restores the clicked button whenever a step did not finish, including after an
            ' exception.
            If Not transactionComplete Then CType(sender, PictureBox).Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Chooses one of three messages by the sender's LinkLabel name. Other senders or names get the
    ''' default message, which includes the device key.
    ''' </summary>
    Private Sub clickAccountLink(ByVal sender As Object, ByVal e As EventArgs)
        Dim linkName As String = ""

        If TypeOf (sender) Is LinkLabel Then linkName = CType(sender, LinkLabel).Name

        If linkName = "link_fees" Then
            showInfo("Each user has a streaming limit on the myPlayer server. Once this limit has been exceeded a small fee can be paid to reserve additional streaming credit." & vbCrLf & vbCrLf & "For further details please visit: www.landarix.example/credit", "myPlayer Service Fee")
        ElseIf linkName = "link_approx" Then
            showInfo("An hour long BBC iPlayer episode typically streams 120,000 KB of data at wifi quality. Hence 500,000 KB of streaming credit will provide just over 4 hours viewing time." & vbCrLf & vbCrLf & "Other services (eg. 4od) may deliver their content at a higher bit rate if standard or high quality is selected. In this case the approximate viewing time would be reduced.", "myPlayer Streaming Quotas")
        Else
            showInfo("If you would prefer to reserve additional streaming credit via a Laptop or Desktop PC, please visit www.landarix.example/credit" & vbCrLf & vbCrLf & "Credit purchased in this way will need to be redeemed before it can be added to your account. For this you will need to provide your myPlayer Device Key: " & Me.encryptDeviceGuid(), "myPlayer Credit")
        End If
    End Sub

    ''' <summary>
    ''' Opens the credit page with the shell's default handler, ignoring sender and e. Any failure
    ''' to start it is swallowed silently.
    ''' </summary>
    Private Sub showAccountPanel(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim buyCredit As New Process

            buyCredit.StartInfo.UseShellExecute = True
            buyCredit.StartInfo.FileName = "http://www.landarix.example/myPlayer/credit.aspx"

            buyCredit.Start()
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
