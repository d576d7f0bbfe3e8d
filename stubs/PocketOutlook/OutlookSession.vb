' Stand-in for the phone's Pocket Outlook contacts store (Microsoft.WindowsMobile.PocketOutlook),
' a device API that this machine lacks. It reads the contacts from a plain text file that the user
' writes: ApplicationData/PocketOutlook/contacts.txt (under Mono ~/.config/PocketOutlook/contacts.txt),
' one contact a line, "name;mobile number", the number may be missing.
Imports System.IO

Public Class OutlookSession
    Implements IDisposable

    Private ReadOnly _contacts As New ContactFolder

    Public ReadOnly Property Contacts() As ContactFolder
        Get
            Return _contacts
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ContactFolder

    ''' <summary>The contacts as the file holds them now; no file gives none.</summary>
    Public ReadOnly Property Items() As List(Of Contact)
        Get
            Dim file As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PocketOutlook", "contacts.txt")
            Dim list As New List(Of Contact)
            If Not IO.File.Exists(file) Then Return list
            For Each line As String In IO.File.ReadAllLines(file)
                If line.Trim.Length = 0 Then Continue For
                Dim parts As String() = line.Split(";"c)
                list.Add(New Contact With {.FileAs = parts(0).Trim, .MobileTelephoneNumber = If(parts.Length > 1, parts(1).Trim, "")})
            Next
            Return list
        End Get
    End Property
End Class

Public Class Contact
    Public Property FileAs As String = ""
    Public Property MobileTelephoneNumber As String = ""
End Class
