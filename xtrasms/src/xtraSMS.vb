Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Drives the portal's login and SMS forms by posting the fields a browser would. Login must
''' succeed first, or SendSMS calls it with the stored credentials, so the session cookie in
''' _cookies goes with each send. Progress is reported through Status_Callback, and failures come
''' back as numeric return codes.
''' </summary>
Public Class xtraSMS

    Private Const xtra_login_userid As String = "isiwebuserid="
    Private Const xtra_login_pwd As String = "isiwebpasswd="
    ''' <summary>
    ''' Fixed fields of the login form. The user id and password are appended to them, escaped, each
    ''' after an &amp;.
    ''' </summary>
    Private Const xtra_login_static As String = "login.x=0&login.y=0&isiwebjavascript=No&isiwebappid=mobile&isiwebmethod=authenticate&isiweburi=/youth/youth_zone_home-de.aspx&isiwebargs="

    Private _loggedon As Boolean = False
    ''' <summary>
    ''' Stays -1 until a login reads the balance from the portal page; SendSMS compares the new
    ''' balance against it.
    ''' </summary>
    Private _numsms As Integer = -1

    Public ReadOnly Property Logged_On() As Boolean
        Get
            Return _loggedon
        End Get
    End Property
    Public ReadOnly Property Num_SMS() As Integer
        Get
            Return _numsms
        End Get
    End Property

    Private _userid As String = ""
    Private _password As String = ""

    Private _cred_path As String = ""
    Private _cred_file As String = ""

    'Session cookies from the login, sent with the later requests
    Private _cookies As New CookieContainer

    'Read the number of remaining SMS from login-response-html
    Private Const xtra_login_sms_tag As String = "<span id=""CobYouthMMSSMSKonto_lblGuthaben"">"

    Public ReadOnly Property User_ID() As String
        Get
            Return _userid
        End Get
    End Property

    Public ReadOnly Property Password() As String
        Get
            Return _password
        End Get
    End Property

    ''' <summary>
    ''' Called with each SMSStatus step in turn; when it is Nothing, no reports are made.
    ''' </summary>
    Public WriteOnly Property Status_Callback() As Status_Delegate
        Set(ByVal value As Status_Delegate)
            _statuscallback = value
        End Set
    End Property

    'Definitions
    Const xtra_sms_static As String = "__EVENTTARGET=&__EVENTARGUMENT=&__VIEWSTATE_SCM=1&__VIEWSTATE=&CobYouthSMSSenden%3AtxtMessageDisabled=+-+sent+by+xtrazone.ch&CobYouthSMSSenden%3AbtnSend=Senden&FooterControl%3AhidNavigationName=SMS+senden&FooterControl%3AhidMailToFriendUrl=youth%2Fsms_senden-de.aspx"
    Const xtra_sms_text As String = "CobYouthSMSSenden%3AtxtMessage="
    Const xtra_sms_recv As String = "CobYouthSMSSenden%3AtxtNewReceiver="

    ''' <summary>
    ''' SendSMS checks this before anything is sent; longer text gives 13.
    ''' </summary>
    Public Const SMS_Max_Length As Integer = 454
    Public Const SMS_Single_Max_Length As Integer = 134

    'Image upload spec.
    Const xtra_file_boundary As String = "t403w4ztzgh0owa5"
    Const xtra_max_image_size As Integer = 100000 '100 KB .jpg compressed
    Const xtra_img_static1 As String = "crop_x=20&crop_y=35&crop_w=390&crop_h=320&turnimage=&turnangle=0&__VIEWSTATE_SCM=2&__VIEWSTATE=&COBControl26192%3AStep3=Weiter" & _
                                      "&FooterControl%3AhidNavigationName=Bild+hochladen+Step+2&FooterControl%3AhidMailToFriendUrl=youth%2Fbild-hochladen-2-de.aspx"
    Const xtra_img_stdname As String = "xtrapic_w9zgfh"
    Const xtra_img_static2 As String = "__VIEWSTATE_SCM=3&__VIEWSTATE=&CobYouthImageUploadStep3%3ABildname=xtrapic_w9zgfh&CobYouthImageUploadStep3%3ACategory=14&CobYouthImageUploadStep3%3Abtnback=Zur%C3%BCck" & _
                                       "&FooterControl%3AhidNavigationName=Bilder+hochladen+Step+3&FooterControl%3AhidMailToFriendUrl=youth%2Fbild-hochladen-3-de.aspx"

    Public Enum SMSStatus
        OK = 0
        Validating_credentials = 1
        Login = 2
        Checking_login_result = 3
        Checking_text_length = 4
        Sending = 5
        Checking_send_result = 6
        Invisible = 7
    End Enum

    Public Delegate Sub Status_Delegate(ByVal s As SMSStatus)
    Private _statuscallback As Status_Delegate

    ''' <summary>
    ''' Sets the certificate policy for every request in the process, then loads the stored user id
    ''' and password if the file exists.
    ''' </summary>
    Public Sub New()
        'Validate server certificates
        ServicePointManager.CertificatePolicy = New CertPolicy()

        'Read stored credentials
        _cred_path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\xtrasms"
        ' The credentials file holds two lines: the user id, then the password.
        _cred_file = _cred_path + "\credentials.txt"
        If File.Exists(_cred_file) Then
            Dim f As FileStream = New FileStream(_cred_file, FileMode.Open, FileAccess.Read)
            Dim rs As StreamReader = New StreamReader(f)

            _userid = rs.ReadLine()
            _password = rs.ReadLine()
            ' A line that is not Base64, or that cannot be decrypted for this user, makes the
            ' conversion or Unprotect throw, so the line stays as read. For example, "secret" has
            ' six characters, which is not a multiple of four, so it is kept as the password.
            Try
                'The password is kept encrypted for this user; a file from before that holds it as typed
                _password = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(_password), Nothing, DataProtectionScope.CurrentUser))
            Catch ex As Exception
            End Try

            rs.Close()
            f.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 when logged in, 1 when the user id or password is still empty after falling back
    ''' to the stored ones, 3 when no response came, and 4 when the page shows no balance.
    ''' </summary>
    Public Function Login(Optional ByVal userid As String = "", Optional ByVal password As String = "") As Integer

        UpdateStatus(SMSStatus.Validating_credentials)
        Dim new_credentials As Boolean = False
        If userid.Length = 0 Then
            userid = _userid
        Else
            ' A differing value replaces the stored one at once, before the login is tried. The
            ' file, however, is rewritten only after a successful login.
            If _userid <> userid Then
                new_credentials = True
                _userid = userid
            End If
        End If
        If password.Length = 0 Then
            password = _password
        Else
            If _password <> password Then
                new_credentials = True
                _password = password
            End If
        End If
        If userid.Length = 0 Or password.Length = 0 Then
            Return 1
        End If
        UpdateStatus(SMSStatus.Login)

        Dim sb As StringBuilder = New StringBuilder(xtra_login_static)

        ' EscapeDataString keeps characters such as & and = in the password from splitting the
        ' form.
        sb.Append("&" & xtra_login_userid & Uri.EscapeDataString(userid))
        sb.Append("&" & xtra_login_pwd & Uri.EscapeDataString(password))

        ' Any 302 in reply is followed once by SendPOST, with the same form data.
        Dim res As HttpWebResponse = SendPOST("https://www.swisscom-mobile.ch/youth/sms_senden-de.aspx?login", sb.ToString)

        If res Is Nothing Then
            Return 3
        Else
            Dim response As String = New StreamReader(res.GetResponseStream()).ReadToEnd
            res.Close()
            UpdateStatus(SMSStatus.Checking_login_result)
            ' Success is judged only by the balance tag. If the tag is found, even with no digits,
            ' the client counts as logged on; if it is missing, the result is 4.
            Dim numsms As Integer = ExtractNumSMS(response)
            _loggedon = (numsms >= 0)
            If _loggedon Then
                _numsms = numsms
                If new_credentials Then
                    'Store new credentials
                    If Not Directory.Exists(_cred_path) Then
                        Directory.CreateDirectory(_cred_path)
                    End If
                    ' FileMode.Create empties an existing file. The password goes on line two as
                    ' Base64 of DPAPI bytes bound to the current user, which the constructor
                    ' decrypts.
                    Dim f As FileStream = New FileStream(_cred_file, FileMode.Create, FileAccess.Write)
                    Dim ws As StreamWriter = New StreamWriter(f)

                    ws.WriteLine(userid)
                    ws.WriteLine(Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(password), Nothing, DataProtectionScope.CurrentUser)))

                    ws.Close()
                    f.Close()
                End If
                UpdateStatus(SMSStatus.OK)
                Return 0
            Else
                UpdateStatus(SMSStatus.Invisible)
                Return 4
            End If
        End If
    End Function

    Public Sub Logout()
        ' Only clears the flag, so the next SendSMS logs in again; the cookies in _cookies are
        ' kept.
        _loggedon = False
    End Sub

    ''' <summary>
    ''' Reads the six characters after the balance tag and keeps only the digits, after a leading 0.
    ''' For example, for 49&lt;/span&gt; it sees 4, 9, &lt;, /, s and p, and parses "049" as 49. A
    ''' tag followed by no digits gives 0, and no tag gives -1.
    ''' </summary>
    Private Function ExtractNumSMS(ByRef html As String) As Integer
        Dim a As Integer = html.IndexOf(xtra_login_sms_tag)
        Dim n_sms As String = "0"
        If a < 0 Then
            Return -1
        End If
        For index As Integer = a + xtra_login_sms_tag.Length To a + xtra_login_sms_tag.Length + 5
            If Char.IsDigit(html(index)) Then
                n_sms &= html(index)
            End If
        Next
        If a >= 0 Then
            Return Integer.Parse(n_sms)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns 13 for text over SMS_Max_Length, Login's code when it has to log in first, 11 when
    ''' no response came, 12 when the balance did not drop, and 0 otherwise.
    ''' </summary>
    Public Function SendSMS(ByVal receiver As String, ByVal text As String, Optional ByVal autologout As Boolean = True) As Integer
        'Check text length
        UpdateStatus(SMSStatus.Checking_text_length)
        If text.Length > SMS_Max_Length Then
            Return 13 'too long
        End If

        Dim error_state As Integer = 0

        ' Login without arguments uses the stored user id and password.
        If Not _loggedon Then
            error_state = Login()
            If error_state <> 0 Then
                Return error_state
            End If
        End If

        UpdateStatus(SMSStatus.Sending)

        Dim sb As StringBuilder = New StringBuilder(xtra_sms_static)

        sb.Append("&" & xtra_sms_text & Uri.EscapeDataString(text))
        sb.Append("&" & xtra_sms_recv & Uri.EscapeDataString(receiver))

        Dim res As HttpWebResponse = SendPOST("https://www.swisscom-mobile.ch/youth/sms_senden-de.aspx", sb.ToString)

        If res Is Nothing Then
            'Network connectivity problem
            Return 11
        Else
            Dim response As String = New StreamReader(res.GetResponseStream()).ReadToEnd
            res.Close()
            UpdateStatus(SMSStatus.Checking_send_result)
            Dim numsms As Integer = ExtractNumSMS(response)
            ' A page with no balance tag leaves both the error state and _numsms unchanged.
            If numsms >= 0 Then
                'check if we have 1 less sms
                If numsms > _numsms - 1 Then
                    error_state = 12
                End If
                _numsms = numsms
            End If
            If autologout Then
                Logout()
            End If
            If error_state = 0 Then
                UpdateStatus(SMSStatus.OK)
            Else
                UpdateStatus(SMSStatus.Invisible)
            End If
            Return error_state
        End If

    End Function


    ''' <summary>
    ''' Posts data as UTF-8, followed by binary when one is given, under one Content-Length. It
    ''' returns the response, even for HTTP error statuses, or Nothing when no response came at all.
    ''' </summary>
    Private Function SendPOST(ByVal uri As String, ByVal data As String, Optional ByRef binary As Byte() = Nothing, Optional ByVal contenttype As String = "application/x-www-form-urlencoded", Optional ByVal RecursiveCall As Boolean = False) As System.Net.HttpWebResponse
        Dim response As HttpWebResponse = Nothing
        Try
            Dim byteData As Byte() = Encoding.UTF8.GetBytes(data)

            ' Prepare web request...
            Dim myRequest As HttpWebRequest = DirectCast(WebRequest.Create(uri), HttpWebRequest)
            myRequest.Method = "POST"
            myRequest.CookieContainer = _cookies
            myRequest.ContentType = contenttype
            myRequest.ContentLength = byteData.Length
            ' Without buffering, the length must be known before the body is written. That is why
            ' Content-Length, including the bytes of binary, is set before GetRequestStream.
            myRequest.AllowWriteStreamBuffering = False
            myRequest.AllowAutoRedirect = True

            myRequest.Timeout = 60000

            If Not binary Is Nothing Then
                myRequest.ContentLength += binary.Length
            End If

            Dim newStream As Stream
            newStream = myRequest.GetRequestStream()
            newStream.Write(byteData, 0, byteData.Length)
            If Not binary Is Nothing Then
                newStream.Write(binary, 0, binary.Length)
            End If

            newStream.Close()

            response = DirectCast(myRequest.GetResponse(), HttpWebResponse)
            Return response
        Catch exp As WebException
            ' ProtocolError means a response with a non-success status arrived; that response is
            ' taken from the exception.
            If exp.Status = WebExceptionStatus.ProtocolError Then
                'in case of 302 (Redirection)
                'automatic redirection doesn't work in the Compact Framework, so it is done manually
                If response Is Nothing Then
                    response = DirectCast(exp.Response, HttpWebResponse)
                End If

                ' A 302 is retried once at its Location with the same data and binary. A redirect
                ' reached on that retry is returned as it is.
                If response.StatusCode = HttpStatusCode.Found _
                                    AndAlso Not RecursiveCall Then
                    Return SendPOST(response.Headers("Location"), data, binary, contenttype, True)
                Else
                    Return response
                End If
            Else
                ' Timeouts, failed connections and any other failure without a response give
                ' Nothing, which Login reports as 3 and SendSMS as 11.
                Return Nothing
            End If
        Catch exp As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing on any WebException, including error statuses. A malformed uri throws from
    ''' New Uri, which is outside the Try.
    ''' </summary>
    Private Function SendGET(ByVal uri As String) As System.Net.HttpWebResponse
        Dim myRequest As HttpWebRequest
        Dim remoteAddress As Uri

        remoteAddress = New Uri(uri)
        Try
            ' Prepare web request...
            myRequest = DirectCast(WebRequest.Create(remoteAddress), HttpWebRequest)
            myRequest.Method = "GET"
            myRequest.CookieContainer = _cookies
            myRequest.Timeout = 40000

            Dim response As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)
            Return response
        Catch exp As WebException
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the callback on the calling thread before the caller goes on.
    ''' </summary>
    Private Sub UpdateStatus(ByVal s As SMSStatus)
        If Not _statuscallback Is Nothing Then
            _statuscallback(s)
        End If
    End Sub
End Class

''' <summary>
''' ToString returns Text, so a list control holding these items shows Text while Value carries the
''' data.
''' </summary>
Class ListItem
    Private m_Text As String = ""
    Private m_Value As Object = Nothing

    Sub New(ByVal Text As String, ByVal Value As Object)
        Me.m_Text = Text
        Me.m_Value = Value
    End Sub

    Property Text() As String
        Get
            Return Me.m_Text
        End Get
        Set(ByVal value As String)
            Me.m_Text = value
        End Set
    End Property

    Property Value() As Object
        Get
            Return Me.m_Value
        End Get
        Set(ByVal value As Object)
            Me.m_Value = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Me.m_Text
    End Function
End Class

''' <summary>
''' The xtraSMS constructor installs this as the process-wide certificate policy.
''' </summary>
Public Class CertPolicy
    Implements ICertificatePolicy

    Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal request As System.Net.WebRequest, ByVal certificateProblem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
        ' Accepts a server certificate only when the framework reports no problem with it, that
        ' is, when the problem code is 0.
        Return certificateProblem = 0
    End Function
End Class
