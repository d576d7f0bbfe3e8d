''' <summary>
''' Turns the command-line arguments into one xtraSMS call and echoes each status change through
''' PrintStatus, which is registered as the callback before the call. An argument list that matches
''' no pattern prints usage and exits with 2 without sending any request.
''' </summary>
Module Program

    ''' <summary>
    ''' Runs one xtraSMS job from the command line, prints each status and the result code (0: done)
    ''' and returns that code as the exit code.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim sms As New xtraSMS
        Dim result As Integer

        sms.Status_Callback = AddressOf PrintStatus

        If args.Length = 1 AndAlso args(0) = "login" Then
            result = sms.Login()
        ElseIf args.Length = 3 AndAlso args(0) = "login" Then
            result = sms.Login(args(1), args(2))
        ElseIf args.Length = 3 AndAlso args(0) = "sms" Then
            result = sms.SendSMS(args(1), args(2))
        ElseIf args.Length = 5 AndAlso args(0) = "mms" Then
            ' CInt converts the picture index, so a non-numeric value throws instead of giving a
            ' result code.
            result = sms.SendMMS(args(1), args(2), args(3), CInt(args(4)))
        ElseIf args.Length = 2 AndAlso args(0) = "upload" Then
            result = sms.UploadJPEGImage(args(1))
        ElseIf args.Length = 2 AndAlso args(0) = "delete" Then
            result = sms.DeleteImage(CInt(args(1)))
        Else
            Console.WriteLine("Usage: login [USERID PASSWORD] | sms RECEIVER TEXT | mms RECEIVER SUBJECT TEXT PICINDEX | upload FILE | delete INDEX")
            Return 2
        End If

        ' Num_SMS is set only by a login that found the counter, so after a failed login on a
        ' fresh object it prints -1.
        If args(0) = "login" Then Console.WriteLine("Messages left: " & sms.Num_SMS)
        Console.WriteLine("Result code: " & result)
        Return result
    End Function

    Private Sub PrintStatus(ByVal s As xtraSMS.SMSStatus)
        Console.WriteLine("Status: " & s.ToString)
    End Sub

End Module
