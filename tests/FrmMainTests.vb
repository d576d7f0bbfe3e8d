Imports System.IO
Imports System.Reflection
Imports Xunit
Imports xtrasms

<Collection("portal")>
Public Class FrmMainTests
    Private ReadOnly _portal As PortalFixture

    Public Sub New(ByVal portal As PortalFixture)
        _portal = portal
    End Sub

    ''' <summary>
    ''' Calls the form's non-public instance method GetNumbers through reflection, so these tests
    ''' depend on that method keeping its name and taking a single String.
    ''' </summary>
    Private Shared Function GetNumbers(ByVal form As frmMain, ByVal text As String) As String()
        Return DirectCast(GetType(frmMain).GetMethod("GetNumbers", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {text}), String())
    End Function

    <Fact>
    Public Sub GetNumbersSplitsTheToFieldIntoNumbers()
        Using form As New frmMain
            ' The expected results are that spaces inside a number are dropped, "(0)" is kept as
            ' it stands, and entries with no digits give no numbers at all.
            Assert.Equal({"+4917123", "(0)"}, GetNumbers(form, "+49 171 23; Bob (0)"))
            Assert.Empty(GetNumbers(form, "Bob; Alice (*)"))
        End Using
    End Sub

    <Fact>
    Public Sub ToOpensThePickerOfContactsWithANumberAndOKAddsThePickedOne()
        ' The contacts file goes under the fixture's ConfigHome, the folder the fixture names in
        ' XDG_CONFIG_HOME. Carla has no number, so she must be left out of the picker.
        Directory.CreateDirectory(Path.Combine(_portal.ConfigHome, "PocketOutlook"))
        File.WriteAllLines(Path.Combine(_portal.ConfigHome, "PocketOutlook", "contacts.txt"), {"Anna Muster;0791112233", "Carla Ohnenummer", "Bruno Beispiel;+41 79 444 55 66"})
        Using form As New frmMain
            form.Show()
            form.btnTo.PerformClick()
            Assert.True(form.lstContacts.Visible)
            Assert.Equal({"Anna Muster (0791112233)", "Bruno Beispiel (+41 79 444 55 66)"}, form.lstContacts.Items.Cast(Of Object).Select(Function(item) item.ToString))

            form.lstContacts.SelectedIndex = 1
            form.btnContactsOK.PerformClick()
            ' Index 1 is Bruno, because Carla is not listed. StartsWith is used because the picked
            ' number is followed by a "; " separator.
            Assert.StartsWith("+41 79 444 55 66; ", form.txtTo.Text)
            Assert.False(form.lstContacts.Visible)
        End Using
    End Sub

End Class
