' A dialog that collects the old, new and confirmed passwords, checks them, and sends a password
' change to the server as a set IQ carrying a jabber:iq:register query. The reply callback is
' registered under the IQ's id before sending. The callback moves its work onto the form's UI
' thread. A success reply closes this dialog and the settings screen, then signs the user off. Two
' small property-only classes for forgot-password and change-password data sit beside the form.
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports System.Windows.Forms
Imports OM.Client
Imports OM.Common

''' <summary>
''' Plain property holder for a success flag and a message.
''' </summary>
Public Class ForgotPasswordResponse
    Public Property success As Boolean
    Public Property message As String
End Class

''' <summary>
''' Plain property holder for an email, a code and a new password.
''' </summary>
Public Class ChangePasswordPostRequest
    Public Property email As String
    Public Property code As String
    Public Property newpassw As String
End Class

Public Class ChangePassword
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Clears all three fields on every load, so a reopened dialog never shows earlier input.
    ''' </summary>
    Private Sub ChangePassword_Load(sender As Object, e As EventArgs) Handles Me.Load
        HideMinMaxButton()
        txtOldPassword.TBox.Text = String.Empty
        txtNewPassword.TBox.Text = String.Empty
        txtConfirmPassword.TBox.Text = String.Empty
        txtOldPassword.Focus()

        'change language...
        ChangeLanguage()
    End Sub

    Private Sub ChangeLanguage()
        Try
            lblTitle.Text = ChangeLanguageForText("Change Password") & " - " & PRODUCT_NAME
            ' The title is translated for every language. The remaining labels keep their current
            ' text when the language is English.
            If OM_LANGUAGE.Equals("English") Then Return

            lblOldPassword.Text = ChangeLanguageForText("Old Password")
            lblNewPassword.Text = ChangeLanguageForText("New Password")
            lblConfirmPassword.Text = ChangeLanguageForText("Confirm Password")
            lblOkPassword.Text = ChangeLanguageForText("Ok")
            lblCancelPassword.Text = ChangeLanguageForText("Cancel")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enter acts as OK and Escape as Cancel. Enter passes Nothing for both arguments, which the OK
    ''' handler never reads.
    ''' </summary>
    Private Sub ChangePassword_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                lblOkPassword_Click(Nothing, Nothing)
            Case Keys.Escape
                Me.Close()
        End Select
    End Sub

    Private Sub ChangePassword_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        txtOldPassword.Focus()
    End Sub

    Private Sub lblCancelPassword_Click(sender As Object, e As EventArgs) Handles lblCancelPassword.Click
        Me.Close()
    End Sub

    Private Sub lblOkPassword_Click(sender As Object, e As EventArgs) Handles lblOkPassword.Click
        If Validate() Then
            SendChangePassword()
        End If
    End Sub

    ''' <summary>
    ''' Checks in a fixed order: old, new, confirm, then match. Result gates every later check, so
    ''' only the first failure shows a message and takes focus. For example, leaving both old and
    ''' new empty reports only "Old Password is required!".
    ''' </summary>
    Private Function Validate()
        Dim result As Boolean = True

        If String.IsNullOrEmpty(txtOldPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("Old Password is required!"))
            txtOldPassword.Focus()
            result = False
        End If

        If result AndAlso String.IsNullOrEmpty(txtNewPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("New Password is required!"))
            txtNewPassword.Focus()
            result = False
        End If

        If result AndAlso String.IsNullOrEmpty(txtConfirmPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("Confirm Password is required!"))
            txtConfirmPassword.Focus()
            result = False
        End If

        ' String.Equals is an ordinal, case-sensitive comparison, so "abc" and "ABC" count as a
        ' mismatch.
        If result AndAlso Not txtNewPassword.TBox.Text.Equals(txtConfirmPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("Password Mismatch!"))
            txtNewPassword.Focus()
            txtNewPassword.TBox.SelectAll()
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' The unique id links this request to its reply through the IqGrabber entry added below.
    ''' </summary>
    Private Sub SendChangePassword()
        Dim iq As IQ = New IQ() With {.Type = IqType.set}
        iq.Id = Func.GetUniqueAlphaNumericID()
        iq.Query = New Element("query") With {.Namespace = "jabber:iq:register"}

        iq.Query.AddChild(New Element("username") With {.Value = ExClient.Client.Username})
        iq.Query.AddChild(New Element("password") With {.Value = txtNewPassword.TBox.Text})
        iq.Query.AddChild(New Element("oldpassword") With {.Value = txtOldPassword.TBox.Text})

        ' The callback is registered before Send, so a fast reply with this id is never missed.
        ' When not authenticated, nothing is sent or registered.
        If ExClient.Client.Authenticated = True Then
            ExClient.Client.IqGrabber.Add(iq.Id, New OM.Client.IqCB(AddressOf VCardIQCallback), Nothing)
            ExClient.Client.Send(iq)
        Else
            MsgBox(ChangeLanguageForText("Connection to Server has failed"))
        End If
    End Sub

    ''' <summary>
    ''' Returns early on a disposed form, because BeginInvoke on it would throw.
    ''' </summary>
    Private Sub VCardIQCallback(ByVal sender As Object, ByVal iq As IQ, ByVal data As Object)
        Try
            If Me.IsDisposed Then Return

            ' BeginInvoke runs the handling on the form's UI thread, since MsgBox and Close touch
            ' UI. Removing the id first stops the grabber from holding this handler.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ExClient.Client.IqGrabber.Remove(iq.Id)

                                                 ' Only an error reply that carries a register query
                                                 ' counts as a wrong old password. Any other error
                                                 ' keeps the dialog open; a success reply closes the
                                                 ' dialog and signs the user off.
                                                 If iq.Type = IqType.error AndAlso iq.Query IsNot Nothing AndAlso iq.Query.Namespace = "jabber:iq:register" Then
                                                     MsgBox(ChangeLanguageForText("Invalid Old Password!"))
                                                 ElseIf iq.Type = IqType.error Then
                                                     MsgBox(ChangeLanguageForText("Password could not be changed!"))
                                                 Else
                                                     'close change password...
                                                     Me.Close()

                                                     'close settings...
                                                     Dim settings As frmSettings = frmMain.GetSettingsScreen
                                                     ' A missing or already disposed settings screen is
                                                     ' skipped. Otherwise it is closed before sign-off.
                                                     If settings IsNot Nothing AndAlso Not settings.IsDisposed Then
                                                         settings.Close()
                                                     End If

                                                     'sign off..
                                                     frmMain.Signoff()
                                                 End If
                                             End Sub))

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PnlCenter_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles PnlCenter.Paint

    End Sub
End Class
