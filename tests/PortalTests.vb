Imports System.IO
Imports Xunit

<Collection("portal")>
Public Class PortalTests
    Private ReadOnly _portal As PortalFixture

    Public Sub New(ByVal portal As PortalFixture)
        _portal = portal
    End Sub

    ''' <summary>
    ''' Each call makes a fresh client, but the portal's balance and pictures carry over between
    ''' tests.
    ''' </summary>
    Private Function LoggedIn() As ConsoleApplication1.xtraSMS
        Dim sms As New ConsoleApplication1.xtraSMS
        Assert.Equal(0, sms.Login(PortalFixture.UserId, PortalFixture.Password))
        Return sms
    End Function

    ''' <summary>
    ''' Writes size bytes that start with FF D8, the JPEG start-of-image marker, with the rest zero.
    ''' The file lands in ConfigHome, so Dispose removes it.
    ''' </summary>
    Private Function Picture(ByVal size As Integer) As String
        Dim file As String = Path.Combine(_portal.ConfigHome, "picture" & size & ".jpg")
        Dim data(size - 1) As Byte
        data(0) = &HFF : data(1) = &HD8
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    <Fact>
    Public Sub LoginGivesTheBalanceAndRefusesAWrongPassword()
        ' Storing a different password makes the login count as new credentials, so a successful
        ' login rewrites the file.
        File.WriteAllLines(_portal.Credentials, {PortalFixture.UserId, "old"})
        Dim sms As ConsoleApplication1.xtraSMS = LoggedIn()
        Assert.True(sms.Logged_On)
        Assert.True(sms.Num_SMS > 0)
        Assert.True(_portal.Saw("login accepted: " & PortalFixture.UserId))
        ' The file must not hold the password as typed, yet a new instance must read it back.
        Assert.DoesNotContain(PortalFixture.Password, File.ReadAllText(_portal.Credentials))
        Assert.Equal(PortalFixture.Password, New ConsoleApplication1.xtraSMS().Password)

        ' A password that the portal refuses yields 4, and the file keeps the stored password.
        Assert.Equal(4, New ConsoleApplication1.xtraSMS().Login(PortalFixture.UserId, "wrong"))
    End Sub

    <Fact>
    Public Sub SendSMSDeliversAndCostsOneMessage()
        Dim sms As ConsoleApplication1.xtraSMS = LoggedIn()
        Dim before As Integer = sms.Num_SMS
        ' False leaves the client logged on for the send that follows.
        Assert.Equal(0, sms.SendSMS("0791112233", "Hello from 001", False))
        Assert.Equal(before - 1, sms.Num_SMS)
        Assert.True(_portal.Saw("SMS delivered to 0791112233: Hello from 001"))

        ' 455 is one character over the 454 limit, so 13 comes back before any request is made.
        Assert.Equal(13, sms.SendSMS("0791112233", New String("x"c, 455)))
    End Sub

    <Fact>
    Public Sub SendMMSSendsAnUploadedPicture()
        Dim sms As ConsoleApplication1.xtraSMS = LoggedIn()
        Assert.Equal(0, sms.UploadJPEGImage(Picture(2000)))
        Dim before As Integer = sms.Num_SMS
        Assert.Equal(0, sms.SendMMS("0791112233", "Holiday", "Look at this", 0, False))
        Assert.Equal(before - 1, sms.Num_SMS)
        Assert.True(_portal.Saw("MMS delivered to 0791112233: subject ""Holiday"", text ""Look at this"", picture xtrasms_mms"))
        ' Each picture test deletes what it uploaded, so that index 0 is always the test's own
        ' picture on the shared portal.
        Assert.Equal(0, sms.DeleteImage(0))
    End Sub

    <Fact>
    Public Sub UploadJPEGImageStoresThePictureUpTo100KB()
        Dim sms As ConsoleApplication1.xtraSMS = LoggedIn()
        Assert.Equal(0, sms.UploadJPEGImage(Picture(3000)))
        Assert.True(_portal.Saw("picture stored: xtrasms_mms (3000 bytes)"))
        Assert.Equal(0, sms.DeleteImage(0))

        ' 100001 bytes is one byte over 100000, so the upload must be refused with 23.
        Assert.Equal(23, sms.UploadJPEGImage(Picture(100001)))
    End Sub

    <Fact>
    Public Sub DeleteImageRemovesThePicture()
        Dim sms As ConsoleApplication1.xtraSMS = LoggedIn()
        Assert.Equal(0, sms.UploadJPEGImage(Picture(4000)))
        Assert.Equal(0, sms.DeleteImage(0))
        Assert.True(_portal.Saw("picture deleted: xtrasms_mms (4000 bytes)"))

        ' With the only picture deleted there is none at index 0, so the send must fail with 35.
        Assert.Equal(35, sms.SendMMS("0791112233", "Gone", "No picture", 0))
    End Sub

    <Fact>
    Public Sub WindowClassLogsInAndSendsSMS()
        File.WriteAllLines(_portal.Credentials, {PortalFixture.UserId, "old"})
        ' xtrasms.xtraSMS is a separate client class from ConsoleApplication1.xtraSMS. Here it is
        ' used with SendSMS's default autologout.
        Dim sms As New xtrasms.xtraSMS
        Assert.Equal(0, sms.Login(PortalFixture.UserId, PortalFixture.Password))
        Assert.DoesNotContain(PortalFixture.Password, File.ReadAllText(_portal.Credentials))
        Assert.Equal(PortalFixture.Password, New xtrasms.xtraSMS().Password)
        Dim before As Integer = sms.Num_SMS
        Assert.Equal(0, sms.SendSMS("+41791112233", "Hello from 002"))
        Assert.Equal(before - 1, sms.Num_SMS)
        Assert.True(_portal.Saw("SMS delivered to +41791112233: Hello from 002"))
    End Sub

End Class
