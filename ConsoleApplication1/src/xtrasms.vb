Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography



''' <summary>
''' Drives the portal's login, SMS, MMS and picture pages by replaying browser requests. Each public
''' operation logs in when needed, steps through fixed page requests in a set order, reads the
''' message counter from the returned HTML to judge success, and reports progress through the status
''' callback. Public operations return 0 on success and otherwise a number that names the step that
''' failed.
''' </summary>
Public Class xtraSMS
    ''' <summary>
    ''' Set by Login when the counter is found and cleared by Logout. SendSMS, SendMMS,
    ''' UploadJPEGImage and DeleteImage call Login first whenever it is False.
    ''' </summary>
    Private _loggedon As Boolean = False
    ''' <summary>
    ''' Last message counter read from a page, or -1 until a login has read one. SendSMS and SendMMS
    ''' compare the counter after sending against this value.
    ''' </summary>
    Private _numsms As Integer = -1
    Private _userid As String = ""
    Private _password As String = ""
    ''' <summary>
    ''' Folder and file for saved credentials, both set in the constructor. Login writes the file
    ''' and the constructor reads it back.
    ''' </summary>
    Private _cred_path As String = ""
    Private _cred_file As String = ""
    Public ReadOnly Property Logged_On As Boolean
        Get
            Return _loggedon
        End Get
    End Property
    Public ReadOnly Property Num_SMS As Integer
        Get
            Return _numsms
        End Get
    End Property
    Public ReadOnly Property User_ID As String
        Get
            Return _userid
        End Get
    End Property
    Public ReadOnly Property Password As String
        Get
            Return _password
        End Get
    End Property
    ''' <summary>
    ''' Optional; UpdateStatus skips the call when no callback was assigned.
    ''' </summary>
    Private _statuscallback As Status_Delegate
    Public WriteOnly Property Status_Callback As Status_Delegate
        Set(ByVal value As Status_Delegate)
            _statuscallback = value
        End Set
    End Property
    ''' <summary>
    ''' Cookie jar shared by every request of this instance. SetCookie fills it from Set-Cookie
    ''' headers and GetCookies sends it with each request. Login seeds fixed entries; Login,
    ''' SendSMS, SendMMS and UploadJPEGImage set the Filename entry; Logout empties it.
    ''' </summary>
    Private _cookies As New Dictionary(Of String, String)

    Const xtra_login_userid As String = "isiwebuserid="
    Const xtra_login_pwd As String = "isiwebpasswd="
    ''' <summary>
    ''' Fixed part of the login form body; Login appends the escaped user id and password fields
    ''' after it.
    ''' </summary>
    Const xtra_login_static As String = "login.x=0&login.y=0&isiwebjavascript=No&isiwebappid=mobile&isiwebmethod=authenticate&isiweburi=/youth/youth_zone_home-de.aspx&isiwebargs="
    ''' <summary>
    ''' Markers that come just before the message counter; ExtractNumSMS tries the first and falls
    ''' back to the second.
    ''' </summary>
    Const xtra_login_sms_tag As String = "<span id=""CobYouthMMSSMSKonto_lblGuthaben"">"
    Const xtra_login_alt_sms_tag As String = "<span id=""COBControl26644_lblGuthaben"">"
    ''' <summary>
    ''' Fixed SMS form fields with an empty view state; SendSMS appends the escaped text and
    ''' receiver fields.
    ''' </summary>
    Const xtra_sms_static As String = "__EVENTTARGET=&__EVENTARGUMENT=&__VIEWSTATE_SCM=1&__VIEWSTATE=&CobYouthSMSSenden%3AtxtMessageDisabled=+-+sent+by+xtrazone.ch&CobYouthSMSSenden%3AbtnSend=Senden&FooterControl%3AhidNavigationName=SMS+senden&FooterControl%3AhidMailToFriendUrl=youth%2Fsms_senden-de.aspx"
    Const xtra_sms_text As String = "CobYouthSMSSenden%3AtxtMessage="
    Const xtra_sms_recv As String = "CobYouthSMSSenden%3AtxtNewReceiver="
    ''' <summary>
    ''' Three MMS form bodies that SendMMS posts in order. The first opens the picture choice. The
    ''' second clicks picture {0}, and the index fills every {0}. The third fills subject {0}, text
    ''' {1} and receiver {2} and presses send.
    ''' </summary>
    Const xtra_mms_static1 As String = "__EVENTTARGET=CobYouthMMSSenden%3AselPicture1&__EVENTARGUMENT=&__VIEWSTATE_SCM=3&__VIEWSTATE=&CobYouthMMSSenden%3AtxtSubject=&CobYouthMMSSenden%3AtxtMessage=&CobYouthMMSSenden%3AselPicture1=Auswahl+Bilder&CobYouthMMSSenden%3AtxtNewReceiver=&FooterControl%3AhidNavigationName=MMS+senden&FooterControl%3AhidMailToFriendUrl=youth%2Fmms_senden-de.aspx"
    Const xtra_mms_static2 As String = "__EVENTTARGET=&__EVENTARGUMENT=&__VIEWSTATE_SCM=4&__VIEWSTATE=&CobYouthMMSSenden%3AtxtSubject=&CobYouthMMSSenden%3AtxtMessage=&CobYouthMMSSenden%3AdgdImages%3A_ctl{0}%3A_ctl{0}.x=50&CobYouthMMSSenden%3AdgdImages%3A_ctl{0}%3A_ctl{0}.y=50&CobYouthMMSSenden%3AtxtNewReceiver=&FooterControl%3AhidNavigationName=MMS+senden&FooterControl%3AhidMailToFriendUrl=youth%2Fmms_senden-de.aspx"
    Const xtra_mms_static3 As String = "__EVENTTARGET=&__EVENTARGUMENT=&__VIEWSTATE_SCM=5&__VIEWSTATE=&CobYouthMMSSenden%3AtxtSubject={0}&CobYouthMMSSenden%3AtxtMessage={1}&CobYouthMMSSenden%3AselPicture2=Bitte+w%C3%A4hlen&CobYouthMMSSenden%3AtxtNewReceiver={2}&CobYouthMMSSenden%3AbtnSend=Senden&FooterControl%3AhidNavigationName=MMS+senden&FooterControl%3AhidMailToFriendUrl=youth%2Fmms_senden-de.aspx"
    ''' <summary>
    ''' Upper limit in bytes (100 000) for an upload; UploadJPEGImage rejects a larger file before
    ''' reading it.
    ''' </summary>
    Const xtra_max_image_size As Integer = 100 * 1000
    ''' <summary>
    ''' Form body for the second upload page, with fixed crop values; xtra_img_static2 serves the
    ''' third page with a fixed picture name and category.
    ''' </summary>
    Const xtra_img_static1 As String = "crop_x=20&crop_y=35&crop_w=390&crop_h=320&turnimage=&turnangle=0&__VIEWSTATE_SCM=5&__VIEWSTATE=&COBControl26192%3AStep3=Weiter&FooterControl%3AhidNavigationName=Bild+hochladen+Step+2&FooterControl%3AhidMailToFriendUrl=youth%2Fbild-hochladen-2-de.aspx"
    Const xtra_img_stdname As String = "xtrasms_mms"
    Const xtra_img_static2 As String = "__VIEWSTATE_SCM=6&__VIEWSTATE=&CobYouthImageUploadStep3%3ABildname=xtrasms_mms&CobYouthImageUploadStep3%3ACategory=14&CobYouthImageUploadStep3%3Abtnweiter=Weiter&FooterControl%3AhidNavigationName=Bilder+hochladen+Step+3&FooterControl%3AhidMailToFriendUrl=youth%2Fbild-hochladen-3-de.aspx"
    ''' <summary>
    ''' Redirect cap for SendPOST and SendGET. A 302 is followed while RecursionLevel &lt;= 5, so
    ''' levels 0 through 5 may each redirect and a 302 reached at level 6 is returned as is. That
    ''' allows at most six followed redirects.
    ''' </summary>
    Const xtra_max_redirections As Integer = 5
    '<input type="image" name="COBControl29477:lstMyImages:_ctl4:btnImage" id="COBControl29477_lstMyImages__ctl4_btnImage" src="assets/aspx/showimage.aspx?ShowPreview=true&amp;ImgID=8982900&amp;FrameID=1239876518968" alt="alt="Zurück"" style="border-width:0px;" />
    Const xtra_imgid_tag As String = "<input type=""image"" name=""COBControl29477:lstMyImages:_ctl{0}:btnImage"" id=""COBControl29477_lstMyImages__ctl{0}_btnImage"" src=""assets/aspx/showimage.aspx?ShowPreview=true&amp;ImgID="

    ''' <summary>
    ''' 134 + 2 * 160 = 454 characters. Longer text makes SendSMS return 13 before any request is
    ''' made.
    ''' </summary>
    Public Const SMS_Max_Length As Integer = 134 + 2 * 160
    Public Const SMS_Single_Max_Length As Integer = 134
    Public Const MMS_Max_Length As Integer = 500

    ''' <summary>
    ''' Progress steps passed to the status callback. Invisible is reported when a login or a send
    ''' ends without the expected counter result.
    ''' </summary>
    Public Enum SMSStatus
        OK

        Validating_credentials
        Login
        Checking_login_result

        Checking_text_length
        Sending
        Checking_send_result
        Invisible

        Preparing_image_upload
        Checking_file_size
        Preparing_image_data
        Uploading_file
        Image_step_2
        Image_step_3

        Selecting_image
        Deleting_image
        Confirming_deletion
    End Enum
    Public Delegate Sub Status_Delegate(ByVal s As SMSStatus)
    ''' <summary>
    ''' Every progress report goes through here, so having no callback simply means no report.
    ''' </summary>
    Private Sub UpdateStatus(ByVal s As SMSStatus)
        If _statuscallback IsNot Nothing Then
            _statuscallback.Invoke(s)
        End If
    End Sub


    ''' <summary>
    ''' Stores one Set-Cookie value in _cookies. The name is the text before the first '=' and the
    ''' value runs to the next ';', both trimmed, and any attributes after that are dropped. For
    ''' example, "sid=abc; path=/" stores sid = abc. A header with no '=' is ignored, and a repeated
    ''' name overwrites the earlier value.
    ''' </summary>
    Private Sub SetCookie(ByVal header As String)
        Dim p As Integer = header.IndexOf("="c)
        Dim s As Integer
        If p < 0 Then
            Return
        Else
            Dim k As String = header.Substring(0, p)
            ' The search for ';' starts at the '=', so the value ends at the first ';' after the
            ' name.
            s = header.IndexOf(";"c, p)
            Dim d As String
            If s >= 0 Then
                d = header.Substring(p + 1, s - p - 1)
            Else
                d = header.Substring(p + 1)
            End If
            _cookies(k.Trim()) = d.Trim
        End If
    End Sub

    ''' <summary>
    ''' Builds the Cookie header from _cookies as "k1=v1; k2=v2". The loop adds "; " after every
    ''' pair and the last two characters are cut off; an empty jar gives an empty string.
    ''' </summary>
    Private Function GetCookies() As String
        Dim b As New StringBuilder
        For Each kvp As KeyValuePair(Of String, String) In _cookies
            b.Append(kvp.Key & "=" & kvp.Value & "; ")
        Next

        If b.Length > 0 Then
            b.Remove(b.Length - 2, 2)
        End If

        Return b.ToString
    End Function

    ''' <summary>
    ''' Reads the message counter from a page. It looks for the first marker, then the second, and
    ''' returns -1 when neither occurs. It keeps only the digits among the six characters right
    ''' after the marker and parses them behind a leading "0". So "12&lt;/span&gt;" gives "012" =
    ''' 12, and a marker followed by no digits gives 0.
    ''' </summary>
    Private Function ExtractNumSMS(ByRef html As String) As Integer
        Dim p As Integer = html.IndexOf(xtra_login_sms_tag)
        Dim cs As String = xtra_login_sms_tag
        Dim sms As String = "0"
        If p < 0 Then
            p = html.IndexOf(xtra_login_alt_sms_tag)
            cs = xtra_login_alt_sms_tag
            If (p < 0) Then
                Return -1
            End If
        End If
        Dim s = p + cs.Length
        Dim e = (p + cs.Length) + 5
        For i = s To e
            If Char.IsDigit(html(i)) Then
                sms = sms & html(i)
            End If
        Next
        If p >= 0 Then
            Return Integer.Parse(sms)
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' Collects picture ids from the picture list page. It tries control index 0, 1, 2 and so on
    ''' and stops at the first index whose button markup is missing. For each hit it takes the
    ''' digits among the eleven characters after the marker. With buttons for indexes 0 and 1 it
    ''' returns two ids; with none it returns Nothing, not an empty array.
    ''' </summary>
    Private Function ExtractImageIDs(ByRef html As String) As Integer()
        Dim imgids() As Integer = Nothing
        Dim idx As Integer = 0
        While True
            Dim fmt As String = String.Format(xtra_imgid_tag, idx)
            Dim p As Integer = html.IndexOf(fmt)
            If p < 0 Then
                Exit While
            Else
                ' Grows the array by one element per index found and keeps the earlier ids, so
                ' element idx holds the id of button idx.
                ReDim Preserve imgids(idx)
                Dim sn As String = ""
                Dim s As Integer = p + fmt.Length
                Dim e As Integer = (p + fmt.Length) + 10
                For i = s To e
                    If Char.IsDigit(html(i)) Then
                        sn = sn & html(i)
                    End If
                Next
                imgids(idx) = Integer.Parse(sn)
                idx = idx + 1
            End If
        End While

        Return imgids
    End Function

    ''' <summary>
    ''' Posts data, plus optional raw bytes, with browser-like headers and the cookie jar. It stores
    ''' any returned cookies, reads the response body into html and returns the response.
    ''' AllowAutoRedirect is off, so a 302 is replaced here by a SendGET of its Location and html
    ''' ends up holding the final page. A failed request returns Nothing, which each caller treats
    ''' as failure of its step.
    ''' </summary>
    Private Function SendPOST(ByVal uri As String, ByRef html As String, ByVal referer As String, ByVal data As String, Optional ByRef binary() As Byte = Nothing, Optional ByVal contenttype As String = "application/x-www-form-urlencoded", Optional ByVal RecursionLevel As Integer = 0) As HttpWebResponse
        Dim result As HttpWebResponse = Nothing
        ' Each redirect hop is printed one space further indented than the request before it.
        Console.WriteLine(New String(" "c, RecursionLevel) + "POST ""{0}""", uri)
        Try
            ' The form text is sent as UTF-8 bytes ahead of any binary part.
            Dim dataBytes() As Byte = Encoding.UTF8.GetBytes(data)

            Dim hwr As HttpWebRequest = DirectCast(HttpWebRequest.Create(uri), HttpWebRequest)
            hwr.Method = "POST"
            hwr.ContentType = contenttype
            ' With AllowWriteStreamBuffering off the body is not buffered, so ContentLength must
            ' be correct before the stream is opened. It is raised by the binary length below.
            hwr.ContentLength = dataBytes.Length
            hwr.AllowWriteStreamBuffering = False
            hwr.AllowAutoRedirect = False
            hwr.Timeout = 30000
            hwr.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            hwr.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.0.5) Gecko/2008120122 Firefox/3.0.5"
            hwr.KeepAlive = True
            hwr.Headers.Add(HttpRequestHeader.AcceptCharset, "ISO-8859-1,utf-8;q=0.7,*;q=0.7")
            hwr.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate")
            ' Responses are decompressed automatically, to match the gzip/deflate Accept-Encoding
            ' header.
            hwr.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            hwr.Headers.Add(HttpRequestHeader.AcceptLanguage, "en-us,en;q=0.5")
            hwr.Headers.Add(HttpRequestHeader.KeepAlive, "300")
            ' The cookies sent are _cookies as it stands, so cookies set by an earlier step of the
            ' same operation go along.
            hwr.Headers.Add(HttpRequestHeader.Cookie, GetCookies())
            ' An empty referer means no Referer header is sent; SendGET tests for Nothing instead.
            If referer.Length > 0 Then
                hwr.Referer = referer
            End If
            If Not binary Is Nothing Then
                hwr.ContentLength = hwr.ContentLength + binary.Length
            End If

            Dim reqstrm As Stream = hwr.GetRequestStream()
            reqstrm.Write(dataBytes, 0, dataBytes.Length)
            ' The binary part follows the form text directly, so the text must already end with
            ' the part headers of the file field.
            If Not binary Is Nothing Then
                reqstrm.Write(binary, 0, binary.Length)
            End If
            reqstrm.Close()

            result = DirectCast(hwr.GetResponse, HttpWebResponse)

            ' Cookies are stored before the body is read, so they reach _cookies even from a 302
            ' whose target is fetched next.
            If Array.IndexOf(result.Headers.AllKeys, "Set-Cookie") >= 0 Then
                Dim scs() As String = result.Headers.GetValues("Set-Cookie")
                For Each sc As String In scs
                    SetCookie(sc)
                Next
            End If

            ' html is overwritten only once a body has been read; a request that fails earlier
            ' leaves the caller's previous page in place.
            html = New StreamReader(result.GetResponseStream).ReadToEnd
            result.GetResponseStream.Close()

        Catch we As WebException
            ' For a protocol error such as a 4xx or 5xx status, the error response's stream is
            ' closed; every exception path returns Nothing.
            If we.Status = WebExceptionStatus.ProtocolError Then
                If result Is Nothing Then
                    result = DirectCast(we.Response, HttpWebResponse)
                    result.GetResponseStream.Close()
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            ' Follows a 302 from the normal path. A Location containing error500.aspx yields
            ' Nothing. Otherwise a relative Location gets the site's host prepended and is fetched
            ' by GET one RecursionLevel deeper, with the same referer, and the ByRef html receives
            ' the new page.
            If result IsNot Nothing AndAlso result.StatusCode = 302 AndAlso RecursionLevel <= xtra_max_redirections Then
                Dim redirto As String = result.Headers("Location")
                If redirto.Contains("error500.aspx") Then
                    result = Nothing
                Else
                    If redirto.StartsWith("/") Then
                        redirto = "http://www.swisscom-mobile.ch" & redirto
                    End If

                    result = SendGET(redirto, html, referer, "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8", RecursionLevel + 1)
                End If
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Handles a GET without a body the same way SendPOST handles a post. Cookies are sent and
    ''' stored, the body is read into html, and a 302 is followed here recursively up to the same
    ''' cap. Any failure returns Nothing, and a Nothing referer leaves out the header.
    ''' </summary>
    Private Function SendGET(ByVal uri As String, ByRef html As String, Optional ByVal referer As String = Nothing, Optional ByVal accept As String = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8", Optional ByVal RecursionLevel As Integer = 0) As HttpWebResponse
        ' The Uri is built before the Try, so a malformed address throws to the caller instead of
        ' returning Nothing.
        Dim reqUri As New Uri(uri)
        Dim result As HttpWebResponse = Nothing
        Console.WriteLine(New String(" "c, RecursionLevel) + "GET ""{0}""", uri)
        Try

            Dim hwr As HttpWebRequest = DirectCast(HttpWebRequest.Create(reqUri), HttpWebRequest)
            hwr.Method = "GET"
            hwr.AllowWriteStreamBuffering = False
            hwr.AllowAutoRedirect = False
            hwr.Timeout = 30000
            hwr.Accept = accept
            hwr.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.0.5) Gecko/2008120122 Firefox/3.0.5"
            hwr.KeepAlive = True
            hwr.Headers.Add(HttpRequestHeader.AcceptCharset, "ISO-8859-1,utf-8;q=0.7,*;q=0.7")
            hwr.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate")
            hwr.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            hwr.Headers.Add(HttpRequestHeader.AcceptLanguage, "en-us,en;q=0.5")
            hwr.Headers.Add(HttpRequestHeader.KeepAlive, "300")
            hwr.Headers.Add(HttpRequestHeader.Cookie, GetCookies())
            If Not referer Is Nothing Then
                hwr.Referer = referer
            End If

            result = DirectCast(hwr.GetResponse, HttpWebResponse)

            If Array.IndexOf(result.Headers.AllKeys, "Set-Cookie") >= 0 Then
                Dim scs() As String = result.Headers.GetValues("Set-Cookie")
                For Each sc As String In scs
                    SetCookie(sc)
                Next
            End If

            html = New StreamReader(result.GetResponseStream).ReadToEnd
            result.GetResponseStream.Close()

        Catch we As WebException
            If we.Status = WebExceptionStatus.ProtocolError Then
                If result Is Nothing Then
                    result = DirectCast(we.Response, HttpWebResponse)
                    result.GetResponseStream.Close()
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            If result IsNot Nothing AndAlso result.StatusCode = 302 AndAlso RecursionLevel <= xtra_max_redirections Then
                Dim redirto As String = result.Headers("Location")
                If redirto.Contains("error500.aspx") Then
                    result = Nothing
                Else
                    If redirto.StartsWith("/") Then
                        redirto = "http://www.swisscom-mobile.ch" & redirto
                    End If

                    result = SendGET(redirto, html, referer, "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8", RecursionLevel + 1)
                End If
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Logs in with the given credentials or the stored ones. It returns 0 on success, 1 when a
    ''' user id or password is still missing, 3 when the login post fails and 4 when the returned
    ''' page holds no counter. On success the counter goes to Num_SMS, and credentials that differ
    ''' from the stored ones are saved to the credentials file.
    ''' </summary>
    Public Function Login(Optional ByVal userid As String = "", Optional ByVal password As String = "") As Integer
        Dim sBuilder As New StringBuilder(xtra_login_static)
        Dim ret As Integer
        Dim html As String = ""
        Dim res As HttpWebResponse
        Dim newcredentials As Boolean = False
        ' The fixed cookies are reset on every call before any request, overriding values left by
        ' earlier pages.
        _cookies("NodeId") = ""
        _cookies("CP") = "null*"
        _cookies("TreeView") = "0000000"
        _cookies("Filename") = "../youth/mms_senden-de.aspx"

        UpdateStatus(SMSStatus.Validating_credentials)

        ' An empty argument falls back to the stored value, which the constructor read or an
        ' earlier call kept. A different non-empty one replaces it and marks the pair for saving.
        ' The stored values change even if the login later fails.
        If userid.Length = 0 Then
            userid = _userid
        ElseIf _userid <> userid Then
            newcredentials = True
            _userid = userid
        End If

        If password.Length = 0 Then
            password = _password
        ElseIf _password <> password Then
            newcredentials = True
            _password = password
        End If

        ' This check runs after the fallback, so 1 is returned only when neither the argument nor
        ' the stored value supplies the credential. No request is made in that case.
        If userid.Length = 0 Or password.Length = 0 Then
            Return 1
        End If

        UpdateStatus(SMSStatus.Login)

        ' Fetches the registration page first to collect its cookies. Its result is not checked,
        ' and its html is replaced by the login post.
        res = SendGET("https://www.swisscom-mobile.ch/selfreg/SelfRegistration?uri=/youth/youth_zone_home-de.aspx", html, "http://www.swisscom-mobile.ch/scm/prv_xtra-zone-de.aspx")

        ' Both values are percent-escaped so characters such as '&' or '=' cannot break the form
        ' body.
        sBuilder.Append("&" & xtra_login_userid & System.Uri.EscapeDataString(userid))
        sBuilder.Append("&" & xtra_login_pwd & System.Uri.EscapeDataString(password))

        res = SendPOST("https://www.swisscom-mobile.ch/youth/youth_zone_home-de.aspx?login", html, "https://www.swisscom-mobile.ch/selfreg/SelfRegistration?uri=/youth/youth_zone_home-de.aspx", sBuilder.ToString)
        If res Is Nothing Then
            Return 3
        End If

        UpdateStatus(SMSStatus.Checking_login_result)

        ' The counter marker serves as the login check: its presence means the home page was
        ' reached, and its value becomes Num_SMS.
        ret = ExtractNumSMS(html)
        _loggedon = (ret >= 0)
        If _loggedon Then
            _numsms = ret

            ' Credentials are saved only after a successful login, so a mistyped password is never
            ' written. The folder is created first when it is missing.
            If newcredentials Then
                If Not Directory.Exists(_cred_path) Then
                    Directory.CreateDirectory(_cred_path)
                End If
                Dim credfs As New FileStream(_cred_file, FileMode.Create, FileAccess.Write)
                Dim credsw As New StreamWriter(credfs)
                credsw.WriteLine(userid)
                ' The password is encrypted with the Windows data protection API for the current
                ' user and stored as Base64 on the second line, which the constructor decrypts.
                credsw.WriteLine(Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(password), Nothing, DataProtectionScope.CurrentUser)))
                credsw.Close()
                credfs.Close()
            End If

            UpdateStatus(SMSStatus.OK)
            Return 0
        Else
            UpdateStatus(SMSStatus.Invisible)
            Return 4
        End If

    End Function
    ''' <summary>
    ''' Ends the session by dropping the flag and all cookies, so the next operation logs in again
    ''' with the stored credentials. The user id, password and counter are kept.
    ''' </summary>
    Public Sub Logout()
        _loggedon = False
        _cookies.Clear()
    End Sub
    ''' <summary>
    ''' Sends one SMS. It returns 0 on success, 13 when the text exceeds SMS_Max_Length, the Login
    ''' code when an automatic login fails, 11 when the post fails and 12 when the counter did not
    ''' drop. With autologout, the default, Logout runs once the post has got a response.
    ''' </summary>
    Public Function SendSMS(ByVal receiver As String, ByVal text As String, Optional ByVal autologout As Boolean = True) As Integer
        'result <> 0 => error
        Dim sBuilder As New StringBuilder(xtra_sms_static)
        Dim ret As Integer
        Dim html As String = ""
        Dim res As HttpWebResponse
        Dim result As Integer = 0
        _cookies("Filename") = "../youth/sms_senden-de.aspx"

        UpdateStatus(SMSStatus.Checking_text_length)

        ' Checked before logging in, so an over-long text costs no request; for example, 455
        ' characters returns 13.
        If text.Length > SMS_Max_Length Then
            Return 13
        End If
        ' Logs in only when no session is open; a failing login code is passed up unchanged.
        If Not _loggedon Then
            result = Login()
            If Not result = 0 Then
                Return result
            End If
        End If

        UpdateStatus(SMSStatus.Sending)

        sBuilder.Append("&" & xtra_sms_text & System.Uri.EscapeDataString(text))
        sBuilder.Append("&" & xtra_sms_recv & System.Uri.EscapeDataString(receiver))

        res = SendPOST("https://www.swisscom-mobile.ch/youth/sms_senden-de.aspx", html, "https://www.swisscom-mobile.ch/youth/sms_senden-de.aspx", sBuilder.ToString)

        If res Is Nothing Then
            Return 11
        End If


        UpdateStatus(SMSStatus.Checking_send_result)

        ' A missing counter (-1) skips the check, so the send then counts as successful and
        ' Num_SMS keeps its old value.
        ret = ExtractNumSMS(html)
        If ret >= 0 Then
            ' The counter must fall by at least one. With Num_SMS at 10, a page showing 9 or less
            ' passes and 10 or more gives 12.
            If ret > _numsms - 1 Then
                result = 12
            End If
            _numsms = ret
        End If
        If autologout Then
            Logout()
        End If

        If result = 0 Then
            UpdateStatus(SMSStatus.OK)
        Else
            UpdateStatus(SMSStatus.Invisible)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Sends one MMS with a picture from the picture list. It returns 0 on success, 31 when the
    ''' text exceeds MMS_Max_Length (500) and the Login code when an automatic login fails. It
    ''' returns 32, 33 or 34 when the picture-choice, picture-click or send post fails, and 35 when
    ''' the counter did not drop by exactly one. The page fetch and the three posts must run in this
    ''' order, each using the page state and cookies left by the one before.
    ''' </summary>
    Public Function SendMMS(ByVal receiver As String, ByVal subject As String, ByVal text As String, ByVal picindex As Integer, Optional ByVal autologout As Boolean = True) As Integer
        Dim html As String = ""
        Dim ret As Integer
        Dim res As HttpWebResponse
        Dim result As Integer = 0
        _cookies("Filename") = "../youth/mms_senden-de.aspx"


        UpdateStatus(SMSStatus.Checking_text_length)

        If text.Length > MMS_Max_Length Then
            Return 31
        End If
        If Not _loggedon Then
            result = Login()
            If Not result = 0 Then
                Return result
            End If
        End If

        UpdateStatus(SMSStatus.Selecting_image)

        'get mms page
        res = SendGET("https://www.swisscom-mobile.ch/youth/mms_senden-de.aspx", html)
        'select image 1
        res = SendPOST("https://www.swisscom-mobile.ch/youth/mms_senden-de.aspx", html, "https://www.swisscom-mobile.ch/youth/mms_senden-de.aspx", xtra_mms_static1)
        ' Codes 32 to 34 name the failed step, so a caller can tell a failed picture choice from a
        ' failed send.
        If res Is Nothing Then
            Return 32
        End If
        'select image
        res = SendPOST("https://www.swisscom-mobile.ch/youth/mms_senden-de.aspx", html, "https://www.swisscom-mobile.ch/youth/mms_senden-de.aspx", String.Format(xtra_mms_static2, picindex.ToString))
        If res Is Nothing Then
            Return 33
        End If
        UpdateStatus(SMSStatus.Sending)

        'send mms
        res = SendPOST("https://www.swisscom-mobile.ch/youth/mms_senden-de.aspx", html, "https://www.swisscom-mobile.ch/youth/mms_senden-de.aspx", String.Format(xtra_mms_static3, System.Uri.EscapeDataString(subject), System.Uri.EscapeDataString(text), System.Uri.EscapeDataString(receiver)))
        If res Is Nothing Then
            Return 34
        End If

        UpdateStatus(SMSStatus.Checking_send_result)

        'extract num sms
        ret = ExtractNumSMS(html)
        If ret >= 0 Then
            ' Unlike SendSMS, the counter must drop by exactly one. With Num_SMS at 10 only 9
            ' passes, while 8 or 10 gives 35.
            If ret <> _numsms - 1 Then
                result = 35
            End If
            _numsms = ret
        End If
        If autologout Then
            Logout()
        End If

        If result = 0 Then
            UpdateStatus(SMSStatus.OK)
        Else
            UpdateStatus(SMSStatus.Invisible)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Uploads a JPEG file to the picture list through the site's three upload pages and returns 0
    ''' on success. step_p holds the code of the current step and is returned on failure, including
    ''' from any exception. The codes are 20 before the steps start, the Login codes, 21 and 22 for
    ''' the two page fetches, and 23 for a file over 100 000 bytes. After that come 24 while
    ''' building the body, 25 for the upload, 26 and 27 for the second and third pages, and 28 when
    ''' the final post fails or does not end on the picture list.
    ''' </summary>
    Public Function UploadJPEGImage(ByVal filename As String) As Integer
        Dim filedata() As Byte
        Dim filestream As FileStream = Nothing
        ' Starts at 20, so an exception before the first step reports 20.
        Dim step_p As Integer = 20
        Dim result As Integer

        Try
            Dim fi As New FileInfo(filename)

            Dim formdata As New StringBuilder
            Dim html As String = ""
            ' The boundary is 16 dashes plus the tick count, so it differs between calls made at
            ' different ticks.
            Dim randomboundary As String = ("----------------" + Environment.TickCount.ToString)
            Dim res As HttpWebResponse

            _cookies("Filename") = "../youth/eigene_bilder-de.aspx"

            If Not _loggedon Then
                step_p = Login()

                If Not step_p = 0 Then
                    Return step_p
                End If
            End If

            UpdateStatus(SMSStatus.Preparing_image_upload)

            step_p = 21

            res = SendGET("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx", html, "https://www.swisscom-mobile.ch/youth/youth_zone_home-de.aspx")
            If res Is Nothing Then
                Return step_p
            End If
            step_p = step_p + 1

            res = SendGET("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", html, "https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx")
            If res Is Nothing Then
                Return step_p
            End If
            step_p = step_p + 1

            UpdateStatus(SMSStatus.Checking_file_size)

            ' The size is checked only after the login and the two page fetches, so an oversize
            ' file still costs those requests.
            If fi.Length > xtra_max_image_size Then
                Return step_p
            End If
            step_p = step_p + 1


            UpdateStatus(SMSStatus.Preparing_image_data)

            'multipart/form-data

            formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE_SCM""" + vbCrLf + vbCrLf + "4" + vbCrLf)
            formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE""" + vbCrLf + vbCrLf + "" + vbCrLf)
            formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29466:BtnWeiter""" + vbCrLf + vbCrLf + "Weiter" + vbCrLf)
            formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidNavigationName""" + vbCrLf + vbCrLf + "Eigene Bilder" + vbCrLf)
            formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidMailToFriendUrl""" + vbCrLf + vbCrLf + "youth/eigene_bilder-de.aspx" + vbCrLf)
            ' The file part header ends with a blank line and no data. The file bytes travel
            ' separately as SendPOST's binary argument and are written straight after this text.
            formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29466:FileInputBox""; filename=""" + fi.Name + """" + vbCrLf + "Content-type: image/jpeg" + vbCrLf + vbCrLf)

            filestream = New FileStream(filename, FileMode.Open, FileAccess.Read)

            ' ReDim sets the upper bound to Length + boundary + 5, which gives Length + boundary +
            ' 6 elements. That is exactly room for the file plus the closing "CRLF--boundary--" of
            ' boundary + 6 bytes. For a 1000-byte file and a 26-character boundary the array holds
            ' 1032 bytes, and the trailer fills offsets 1000 to 1031.
            ReDim filedata((filestream.Length + (randomboundary.Length) + 5))

            ' The file is read into the front of the array, and the trailer then goes in at offset
            ' filestream.Length, right after the file bytes.
            filestream.Read(filedata, 0, filedata.Length)
            Encoding.UTF8.GetBytes(vbCrLf + "--" + randomboundary + "--").CopyTo(filedata, filestream.Length)

            ' Setting the stream to Nothing tells the Catch block that no stream is left to close.
            filestream.Close()
            filestream = Nothing

            step_p = step_p + 1

            UpdateStatus(SMSStatus.Uploading_file)
            ' The form text comes first and filedata second in one body, and SendPOST sets
            ' ContentLength to their sum.
            res = SendPOST("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", html, "https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", formdata.ToString, filedata, "multipart/form-data; boundary=" + randomboundary)
            If res Is Nothing Then
                Return step_p
            End If


            step_p = step_p + 1

            UpdateStatus(SMSStatus.Image_step_2)

            res = SendPOST("https://www.swisscom-mobile.ch/youth/bild-hochladen-2-de.aspx", html, "https://www.swisscom-mobile.ch/youth/bild-hochladen-2-de.aspx", xtra_img_static1)
            If res Is Nothing Then
                Return step_p
            End If


            step_p = step_p + 1

            UpdateStatus(SMSStatus.Image_step_3)

            res = SendGET("https://www.swisscom-mobile.ch/youth/bild-hochladen-3-de.aspx?ffredir=true", html, "https://www.swisscom-mobile.ch/youth/bild-hochladen-3-de.aspx")
            If res Is Nothing Then
                Return step_p
            End If


            step_p = step_p + 1

            res = SendPOST("https://www.swisscom-mobile.ch/youth/bild-hochladen-3-de.aspx?ffredir=true", html, "https://www.swisscom-mobile.ch/youth/bild-hochladen-3-de.aspx?ffredir=true", xtra_img_static2)
            ' Success is judged by the final response address: after the post and its redirects it
            ' must be the picture list page, otherwise 28 is returned.
            If res Is Nothing OrElse Not res.ResponseUri.AbsoluteUri.StartsWith("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx") Then
                Return step_p
            End If

            UpdateStatus(SMSStatus.OK)
            Return 0
        Catch ex As Exception
            ' Closes the file if the exception came while it was open, then reports the step
            ' reached.
            If Not filestream Is Nothing Then
                filestream.Close()
            End If
            result = step_p

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Deletes the picture at list position ImageIndex with three multipart posts on the picture
    ''' list page: click the picture, press delete, then confirm. It returns 0 on success, the Login
    ''' code when an automatic login fails, 31 for the page fetch, and 32, 33 or 34 for the three
    ''' posts. Exceptions are not caught here.
    ''' </summary>
    Public Function DeleteImage(ByVal ImageIndex As Integer) As Integer
        Dim formdata As New StringBuilder
        Dim randomboundary As String = ("----------------" + Environment.TickCount.ToString)
        Dim res As HttpWebResponse
        Dim step_p = 30
        Dim html As String = ""

        If Not _loggedon Then
            step_p = Login()

            If Not step_p = 0 Then
                Return step_p
            End If
        End If

        UpdateStatus(SMSStatus.Selecting_image)

        step_p = 31

        res = SendGET("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", html)
        If res Is Nothing Then
            Return step_p
        End If
        step_p = step_p + 1

        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE_SCM""" + vbCrLf + vbCrLf + "8" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE""" + vbCrLf + vbCrLf + "" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29466:FileInputBox""; filename=""""" + vbCrLf + "Content-type: application/octet-stream" + vbCrLf + vbCrLf + "" + vbCrLf)
        ' The picture is chosen by posting the click coordinates of button ImageIndex, the same
        ' control index that ExtractImageIDs and xtra_imgid_tag use. Index 4, for example, posts
        ' lstMyImages:_ctl4:btnImage.x and .y.
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29477:lstMyImages:_ctl" + ImageIndex.ToString() + ":btnImage.x""" + vbCrLf + vbCrLf + "50" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29477:lstMyImages:_ctl" + ImageIndex.ToString() + ":btnImage.y""" + vbCrLf + vbCrLf + "50" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidNavigationName""" + vbCrLf + vbCrLf + "Eigene Bilder" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidMailToFriendUrl""" + vbCrLf + vbCrLf + "youth/eigene_bilder-de.aspx" + vbCrLf)
        ' The closing boundary ends each body, and no binary part is passed, so the text alone is
        ' the whole request body.
        formdata.Append("--" + randomboundary + "--" + vbCrLf)

        res = SendPOST("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", html, "https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", formdata.ToString, Nothing, "multipart/form-data; boundary=" + randomboundary)
        If res Is Nothing Then
            Return step_p
        End If

        step_p = step_p + 1

        UpdateStatus(SMSStatus.Deleting_image)

        ' Each post gets a new builder, but the boundary stays the same for all three because the
        ' Content-Type header is built from the same string.
        formdata = New StringBuilder
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE_SCM""" + vbCrLf + vbCrLf + "9" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE""" + vbCrLf + vbCrLf + "" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29466:FileInputBox""; filename=""""" + vbCrLf + "Content-type: application/octet-stream" + vbCrLf + vbCrLf + "" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29477:btnDeleteImage""" + vbCrLf + vbCrLf + "Bild löschen" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidNavigationName""" + vbCrLf + vbCrLf + "Eigene Bilder" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidMailToFriendUrl""" + vbCrLf + vbCrLf + "youth/eigene_bilder-de.aspx" + vbCrLf)
        formdata.Append("--" + randomboundary + "--" + vbCrLf)

        res = SendPOST("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", html, "https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", formdata.ToString, Nothing, "multipart/form-data; boundary=" + randomboundary)
        If res Is Nothing Then
            Return step_p
        End If

        step_p = step_p + 1

        UpdateStatus(SMSStatus.Confirming_deletion)

        formdata = New StringBuilder
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE_SCM""" + vbCrLf + vbCrLf + "10" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""__VIEWSTATE""" + vbCrLf + vbCrLf + "" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29466:FileInputBox""; filename=""""" + vbCrLf + "Content-type: application/octet-stream" + vbCrLf + vbCrLf + "" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""COBControl29477:btnDeleteYes""" + vbCrLf + vbCrLf + "Ja" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidNavigationName""" + vbCrLf + vbCrLf + "Eigene Bilder" + vbCrLf)
        formdata.Append("--" + randomboundary + vbCrLf + "Content-Disposition: form-data; name=""FooterControl:hidMailToFriendUrl""" + vbCrLf + vbCrLf + "youth/eigene_bilder-de.aspx" + vbCrLf)
        formdata.Append("--" + randomboundary + "--" + vbCrLf)

        res = SendPOST("https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", html, "https://www.swisscom-mobile.ch/youth/eigene_bilder-de.aspx?ffredir=true", formdata.ToString, Nothing, "multipart/form-data; boundary=" + randomboundary)
        If res Is Nothing Then
            Return step_p
        End If

        UpdateStatus(SMSStatus.OK)

        Return 0

    End Function

    'Real POST
    'COBControl29466:FileInputBox; filename="Choose a file"
    '  ----------------88614401
    'Content-Disposition: form-data; name="__VIEWSTATE_SCM"

    '1
    '  ----------------88614401
    '  Content-Disposition: form-data; name="__VIEWSTATE"


    '
    '  ----------------88614401
    '  Content-Disposition: form-data; name="COBControl29466:FileInputBox"; filename=""
    'Content-type: application/octet-stream


    '
    '  ----------------88614401
    '  Content-Disposition: form-data; name="COBControl29477:lstMyImages:_ctl4:btnImage.x"

    '50
    '  ----------------88614401
    '  Content-Disposition: form-data; name="COBControl29477:lstMyImages:_ctl4:btnImage.y"

    '50
    '  ----------------88614401
    '  Content-Disposition: form-data; name="FooterControl:hidNavigationName"

    'Eigene Bilder
    '  ----------------88614401
    '  Content-Disposition: form-data; name="FooterControl:hidMailToFriendUrl"

    'youth/eigene_bilder-de.aspx
    '  ----------------88614401--




    Public Sub New()
        ' ServicePointManager settings apply to the whole process, so these affect every web
        ' request in the program, not just this instance.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback
        ' With the Expect: 100-continue handshake turned off, each POST sends its body at once.
        System.Net.ServicePointManager.Expect100Continue = False
        ' The credentials file lives in an xtrasms folder under the user's roaming application
        ' data folder.
        _cred_path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\xtrasms"
        _cred_file = _cred_path + "\credentials.txt"

        ' Line one holds the user id and line two the password. A missing file leaves both empty,
        ' so Login returns 1 unless credentials are passed in.
        If File.Exists(_cred_file) Then
            Dim credfs As New FileStream(_cred_file, FileMode.Open, FileAccess.Read)
            Dim credsr As New StreamReader(credfs)
            _userid = credsr.ReadLine()
            _password = credsr.ReadLine()
            Try
                ' The password is kept encrypted for this user; a file from before that holds it as typed.
                _password = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(_password), Nothing, DataProtectionScope.CurrentUser))
            Catch ex As Exception
            End Try
            credsr.Close()
            credfs.Close()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when no policy errors are reported for it.
    ''' </summary>
    Private Function RemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
End Class
