Imports System.Runtime.InteropServices

Partial Public Class myPlayerPPC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A MenuItem sender always closes the screen; any other sender is cast to LinkLabel and
    ''' handled by its caption text.
    ''' </summary>
    Private Sub closeAccountPanel(ByVal sender As Object, ByVal e As EventArgs)
        If (TypeOf (sender) Is MenuItem) Then
            ' The panel is removed from the form before it is disposed, and the field is then
            ' cleared.
            Me.Controls.Remove(_accountPanel)
            _accountPanel.Dispose()
            _accountPanel = Nothing
            Me.showMenu()
        Else
            If CType(sender, LinkLabel).Text = "Back" Then
                Me.Controls.Remove(_accountPanel)
                _accountPanel.Dispose()
                _accountPanel = Nothing
                Me.showMenu()
            ElseIf CType(sender, LinkLabel).Text = "Cancel" Or CType(sender, LinkLabel).Text = "Add More Credit" Then
                Dim ctl As Control
                ' The clicked link hides itself.
                CType(sender, LinkLabel).Visible = False
                ' Only the panel's direct child controls are visited, and they are matched by
                ' their Name.
                For Each ctl In _accountPanel.Controls
                    If ctl.Name = "label_email" Or ctl.Name = "label_pwd" Or ctl.Name = "paypal_login" Then
                        ctl.Visible = True
                    ElseIf ctl.Name = "EmailBox" Or ctl.Name = "PwdBox" Then
                        ctl.Enabled = True
                        ctl.Visible = True
                    ElseIf ctl.Name = "label_confirm" Or ctl.Name = "label_detail" Or ctl.Name = "label_extra" Or ctl.Name = "paypal_paynow" Then
                        ctl.Visible = False
                    ElseIf TypeOf ctl Is ComboBox Then
                        ' Any ComboBox on the panel is enabled again.
                        CType(ctl, ComboBox).Enabled = True
                    End If
                Next
            End If
        End If
    End Sub

End Class
