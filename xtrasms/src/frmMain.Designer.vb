<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Private mainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents btnTo As System.Windows.Forms.Button
    Friend WithEvents txtTo As System.Windows.Forms.TextBox
    Friend WithEvents txtText As System.Windows.Forms.TextBox
    Friend WithEvents picContacts As System.Windows.Forms.PictureBox
    Friend WithEvents btnContactsOK As System.Windows.Forms.Button
    Friend WithEvents lstContacts As System.Windows.Forms.ListBox
    Friend WithEvents mnuSend As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMenu As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCredentials As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMessagesLeft As System.Windows.Forms.MenuItem
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblChars As System.Windows.Forms.Label
    Friend WithEvents ctmEdit As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuTextCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTextPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTextCut As System.Windows.Forms.MenuItem

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuSend = New System.Windows.Forms.MenuItem
        Me.mnuMenu = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mnuCredentials = New System.Windows.Forms.MenuItem
        Me.mnuMessagesLeft = New System.Windows.Forms.MenuItem
        Me.btnTo = New System.Windows.Forms.Button
        Me.txtTo = New System.Windows.Forms.TextBox
        Me.ctmEdit = New System.Windows.Forms.ContextMenu
        Me.mnuTextCopy = New System.Windows.Forms.MenuItem
        Me.mnuTextPaste = New System.Windows.Forms.MenuItem
        Me.mnuTextCut = New System.Windows.Forms.MenuItem
        Me.txtText = New System.Windows.Forms.TextBox
        Me.picContacts = New System.Windows.Forms.PictureBox
        Me.btnContactsOK = New System.Windows.Forms.Button
        Me.lstContacts = New System.Windows.Forms.ListBox
        Me.lblStatus = New System.Windows.Forms.Label
        Me.lblChars = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnuSend)
        Me.mainMenu1.MenuItems.Add(Me.mnuMenu)
        '
        'mnuSend
        '
        Me.mnuSend.Text = "Send"
        '
        'mnuMenu
        '
        Me.mnuMenu.MenuItems.Add(Me.mnuExit)
        Me.mnuMenu.MenuItems.Add(Me.mnuCredentials)
        Me.mnuMenu.MenuItems.Add(Me.mnuMessagesLeft)
        Me.mnuMenu.Text = "Menu"
        '
        'mnuExit
        '
        Me.mnuExit.Text = "Exit"
        '
        'mnuCredentials
        '
        Me.mnuCredentials.Text = "Credentials"
        '
        'mnuMessagesLeft
        '
        Me.mnuMessagesLeft.Text = "Messages left"
        '
        'btnTo
        '
        Me.btnTo.Location = New System.Drawing.Point(3, 3)
        Me.btnTo.Name = "btnTo"
        Me.btnTo.Size = New System.Drawing.Size(38, 40)
        Me.btnTo.TabIndex = 1
        Me.btnTo.Text = "To:"
        '
        'txtTo
        '
        Me.txtTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTo.ContextMenu = Me.ctmEdit
        Me.txtTo.Location = New System.Drawing.Point(47, 3)
        Me.txtTo.Multiline = True
        Me.txtTo.Name = "txtTo"
        Me.txtTo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTo.Size = New System.Drawing.Size(240, 40)
        Me.txtTo.TabIndex = 2
        '
        'ctmEdit
        '
        Me.ctmEdit.MenuItems.Add(Me.mnuTextCopy)
        Me.ctmEdit.MenuItems.Add(Me.mnuTextPaste)
        Me.ctmEdit.MenuItems.Add(Me.mnuTextCut)
        '
        'mnuTextCopy
        '
        Me.mnuTextCopy.Text = "Copy"
        '
        'mnuTextPaste
        '
        Me.mnuTextPaste.Text = "Paste"
        '
        'mnuTextCut
        '
        Me.mnuTextCut.Text = "Cut"
        '
        'txtText
        '
        Me.txtText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtText.ContextMenu = Me.ctmEdit
        Me.txtText.Location = New System.Drawing.Point(3, 71)
        Me.txtText.Multiline = True
        Me.txtText.Name = "txtText"
        Me.txtText.Size = New System.Drawing.Size(284, 208)
        Me.txtText.TabIndex = 3
        '
        'picContacts
        '
        Me.picContacts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picContacts.Location = New System.Drawing.Point(3, 49)
        Me.picContacts.Name = "picContacts"
        Me.picContacts.Size = New System.Drawing.Size(284, 233)
        Me.picContacts.Visible = False
        '
        'btnContactsOK
        '
        Me.btnContactsOK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnContactsOK.Location = New System.Drawing.Point(6, 253)
        Me.btnContactsOK.Name = "btnContactsOK"
        Me.btnContactsOK.Size = New System.Drawing.Size(277, 25)
        Me.btnContactsOK.TabIndex = 7
        Me.btnContactsOK.Text = "OK"
        Me.btnContactsOK.Visible = False
        '
        'lstContacts
        '
        Me.lstContacts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstContacts.Location = New System.Drawing.Point(6, 52)
        Me.lstContacts.Name = "lstContacts"
        Me.lstContacts.Size = New System.Drawing.Size(277, 198)
        Me.lstContacts.TabIndex = 9
        Me.lstContacts.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.lblStatus.Location = New System.Drawing.Point(92, 52)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(195, 16)
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblChars
        '
        Me.lblChars.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.lblChars.Location = New System.Drawing.Point(3, 52)
        Me.lblChars.Name = "lblChars"
        Me.lblChars.Size = New System.Drawing.Size(91, 16)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(290, 285)
        Me.Controls.Add(Me.btnContactsOK)
        Me.Controls.Add(Me.lstContacts)
        Me.Controls.Add(Me.picContacts)
        Me.Controls.Add(Me.lblChars)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.txtTo)
        Me.Controls.Add(Me.btnTo)
        Me.Controls.Add(Me.txtText)
        Me.MaximizeBox = False
        Me.Menu = Me.mainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "xtraSMS"
        Me.ResumeLayout(False)

    End Sub

End Class
