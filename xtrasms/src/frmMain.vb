' Main form of a Windows Mobile SMS sender that collects recipients and text and sends each
' message through the xtraSMS object. Recipients come from typed text or from a contact picker
' filled from the Outlook session. On send, GetNumbers splits the recipient text into numbers, and
' each number is sent in turn. Sending reports progress back through UpdateStatus, whose label a
' shared timer clears. The Outlook session must be created in Load before the picker opens, and it
' is disposed on closing.
Imports Microsoft.WindowsMobile.PocketOutlook
Imports System.Text
Imports System.ComponentModel

Public Class frmMain
    ''' <summary>
    ''' Outlook session created in frmMain_Load and disposed in frmMain_Closing, and read by the
    ''' contact picker.
    ''' </summary>
    Dim OS As OutlookSession
    Dim sms As New xtraSMS
    ''' <summary>
    ''' Clears the status label after a 2 second delay started by UpdateStatus.
    ''' </summary>
    Private WithEvents statustmr As New Timer

    Private Sub btnTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTo.Click
        ' A PictureBox can't take the focus, so the picker is opened here and the focus given to its list.
        picContacts_GotFocus(Nothing, Nothing)
        lstContacts.Focus()
    End Sub

    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        sms.Logout()
        OS.Dispose()
    End Sub

    Private Sub frmMain_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        txtText.Focus()
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        OS = New OutlookSession

        ' If either stored credential is empty, the credentials prompt opens before the form is
        ' used.
        If sms.User_ID.Length = 0 Or sms.Password.Length = 0 Then mnuCredentials_Click(Nothing, Nothing)

        ' From here on, status changes reported by sms reach UpdateStatus.
        sms.Status_Callback = New xtraSMS.Status_Delegate(AddressOf UpdateStatus)

        lblChars.Text = "0 / " + CStr(xtraSMS.SMS_Max_Length)

    End Sub

    Private Sub picContacts_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles picContacts.GotFocus
        Dim con As Contact

        ' The list is rebuilt only when its item count differs from the contact count.
        If lstContacts.Items.Count <> OS.Contacts.Items.Count Then

            lstContacts.Items.Clear()

            For Each con In OS.Contacts.Items
                ' Only contacts with a mobile number are listed; each entry shows FileAs and the
                ' number and keeps the Contact itself as the item's value.
                If con.MobileTelephoneNumber <> "" Then lstContacts.Items.Add(New ListItem(con.FileAs & " (" & con.MobileTelephoneNumber & ")", con))
            Next

        End If

        lstContacts.Visible = True
        btnContactsOK.Visible = True
        picContacts.Visible = True

    End Sub

    Private Sub picContacts_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles picContacts.LostFocus
        ' The picker stays open while the focus is on its list or its OK button, so moving between
        ' them does not hide it.
        If Not lstContacts.Focused And Not btnContactsOK.Focused Then
            picContacts.Visible = False
            lstContacts.Visible = False
            btnContactsOK.Visible = False
        End If
    End Sub

    Private Sub lstContacts_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstContacts.LostFocus
        picContacts_LostFocus(Nothing, Nothing)
    End Sub

    Private Sub btnContactsOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContactsOK.Click
        Dim item As ListItem

        If Not IsNothing(lstContacts.SelectedItem) Then
            item = lstContacts.SelectedItem
            ' The "; " ends the number's run of number characters, so GetNumbers keeps it as its
            ' own recipient.
            txtTo.Text &= DirectCast(item.Value, Contact).MobileTelephoneNumber & "; " & vbNewLine
        End If

        ' The focus moves away from the list and button first, so the LostFocus call below
        ' actually hides the picker.
        txtText.Focus()

        picContacts_LostFocus(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Scans for runs of IsNumberChar characters, dropping spaces inside a run, and keeps only runs
    ''' that hold at least one digit. For example, "Tel +49 (170) 123; x 55" gives "+49(170)123" and
    ''' "55", while a run such as "()" is dropped.
    ''' </summary>
    Private Function GetNumbers(ByVal list As String) As String()
        Dim old_char_num, new_char_num As Boolean
        Dim value As String
        Dim values(-1) As String
        Dim char_act As Char

        value = ""
        old_char_num = False

        ' The "!" is not a number character, so a run still open at the end of the text is closed
        ' and kept.
        For Each char_act In (list & "!") 'Add !-Char to end

            new_char_num = IsNumberChar(char_act)
            If old_char_num Then
                If new_char_num Then
                    If char_act <> " " Then value &= char_act
                Else
                    ' In Like, "#" matches any one digit.
                    If value Like "*#*" Then
                        ReDim Preserve values(values.Length)
                        values(values.Length - 1) = value
                        value = ""
                    End If
                    old_char_num = False
                End If
            Else
                ' A space can continue a run but never starts one.
                If new_char_num And char_act <> " " Then
                    old_char_num = True
                    value = char_act
                End If
            End If

        Next

        Return values

    End Function

    Private Function IsNumberChar(ByVal c As Char) As Boolean

        ' Accepts digits, space, "*", "#", "+" and the two parentheses.
        IsNumberChar = ((Char.IsDigit(c) Or c = " ") Or (c = "*" Or c = "#")) Or (c = "+" Or c = "(" Or c = ")")

    End Function

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Close()
    End Sub

    Private Sub mnuSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSend.Click
        Dim numbers As String()
        Dim err_code As Integer
        Dim errors As New StringBuilder

        numbers = GetNumbers(txtTo.Text)

        If numbers.Length = 0 Then
            MessageBox.Show("Please enter a valid phone number.", "No recipient")
            Exit Sub
        ElseIf txtText.Text.Trim.Length = 0 Then
            MessageBox.Show("How about some text?", "Missing message")
            Exit Sub
        End If

        For s As Integer = 0 To numbers.Length - 1
            ' Waits 5 seconds between consecutive sends, with no wait before the first.
            If s > 0 Then Threading.Thread.Sleep(5000)
            err_code = sms.SendSMS(numbers(s), txtText.Text, False)
            ' A nonzero return code counts as a failure and is listed with its number; the
            ' remaining numbers are still sent.
            If err_code <> 0 Then errors.AppendLine("SMS to '" & numbers(s) & "' failed: " & err_code.ToString)
        Next

        sms.Logout()

        ' "SMS sent!" is shown only when no send failed.
        If errors.Length = 0 Then errors.Append("SMS sent!")

        MessageBox.Show(errors.ToString, "Result")
    End Sub

    Private Sub mnuCredentials_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCredentials.Click
        Dim uid2, uid, pwd As String
        Dim mnu_err As Integer

        uid = sms.User_ID
        pwd = sms.Password


        uid2 = InputBox("Mobile number?", "User ID", uid)

        ' An empty answer, including a cancelled prompt, leaves the stored credentials as they
        ' were.
        If uid2 = "" Then Exit Sub

        pwd = InputBox("Password for """ & uid2 & """?", "Password")

        If pwd = "" Then Exit Sub

        ' The login only tests the entered pair; on success the session is closed again at once.
        mnu_err = sms.Login(uid2, pwd)

        If mnu_err <> 0 Then
            MessageBox.Show("Login failed!" + vbNewLine + "Error code: " + mnu_err.ToString, "Error")
            Exit Sub
        End If

        sms.Logout()
    End Sub

    Private Sub mnuMessagesLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMessagesLeft.Click
        Dim err As Integer

        ' A negative count leads to a login and logout before the count is shown.
        If sms.Num_SMS < 0 Then

            err = sms.Login("", "")

            If err <> 0 Then
                MessageBox.Show("Login failed!" + vbNewLine + "Error code: " + err.ToString, "Error")
                Exit Sub
            End If

            sms.Logout()

        End If

        MessageBox.Show("Messages left: " & sms.Num_SMS.ToString, "Status")

    End Sub

    Private Sub UpdateStatus(ByVal s As xtraSMS.SMSStatus)
        ' Invisible only schedules the label to clear. OK shows its text and clears it after 2
        ' seconds, and any other status stays until the next one replaces it.
        If s = xtraSMS.SMSStatus.Invisible Then
            statustmr.Interval = 2000
            statustmr.Enabled = True
        Else
            ' The enum name is shown with underscores turned into spaces.
            lblStatus.Text = s.ToString.Replace("_"c, " "c)
            ' Repaints at once, since sending runs on the UI thread and would otherwise delay the
            ' redraw.
            lblStatus.Update()
            If s = xtraSMS.SMSStatus.OK Then
                statustmr.Interval = 2000
                statustmr.Enabled = True
            End If
        End If
    End Sub


    Private Sub statustmr_tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles statustmr.Tick
        lblStatus.Text = ""
        statustmr.Enabled = False
    End Sub

    Private Sub txtText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtText.TextChanged
        lblChars.Text = txtText.Text.Length.ToString & " / " & xtraSMS.SMS_Max_Length
        ' Red marks text over the overall limit, and orange marks text over the single-message
        ' limit but within the overall one.
        If txtText.Text.Length > xtraSMS.SMS_Max_Length Then
            lblChars.ForeColor = Color.Red
        ElseIf txtText.Text.Length > xtraSMS.SMS_Single_Max_Length Then
            lblChars.ForeColor = Color.DarkOrange
        Else
            lblChars.ForeColor = Color.Black
        End If


    End Sub

    Private Sub mnuTextCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTextCopy.Click
        ' Copy and cut act only on the focused text box and only when some text is selected.
        If Me.txtText.Focused Then
            If Me.txtText.SelectedText.Length > 0 Then
                Clipboard.SetDataObject(Me.txtText.SelectedText)
            End If
        ElseIf Me.txtTo.Focused Then
            If Me.txtTo.SelectedText.Length > 0 Then
                Clipboard.SetDataObject(Me.txtTo.SelectedText)
            End If
        End If
    End Sub

    Private Sub mnuTextPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTextPaste.Click
        If Me.txtText.Focused Then
            ' The clipboard's string replaces the current selection, or is inserted at the caret
            ' when nothing is selected.
            Me.txtText.SelectedText = Clipboard.GetDataObject.GetData(DataFormats.StringFormat)
        ElseIf Me.txtTo.Focused Then
            Me.txtTo.SelectedText = Clipboard.GetDataObject.GetData(DataFormats.StringFormat)
        End If
    End Sub

    Private Sub mnuTextCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTextCut.Click
        If Me.txtText.Focused Then
            If Me.txtText.SelectedText.Length > 0 Then
                Clipboard.SetDataObject(Me.txtText.SelectedText)
                Me.txtText.SelectedText = ""
            End If
        ElseIf Me.txtTo.Focused Then
            If Me.txtTo.SelectedText.Length > 0 Then
                Clipboard.SetDataObject(Me.txtTo.SelectedText)
                Me.txtTo.SelectedText = ""
            End If
        End If
    End Sub
End Class
