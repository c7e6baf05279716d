' Emails an alert about a given host over SMTP using values from a settings array. Mail first
' calls SetSettings, which fills the module-level fields from fixed indices of the array
' GetSettings returns for the program directory. Nothing is sent unless the alert flag is set, and
' both success and failure are written to the event log.
Imports System.Net.Mail


Module modMail

    Dim alertenable As Boolean = False
    Dim authenable As Boolean = False
    Dim username As String
    Dim password As String
    Dim SMTPport As String
    Dim smtpsrv As String
    Dim sendto As String
    Dim sendfrom As String
    Dim subject As String
    Dim body As String
    Dim ssl As String
    Dim progpath As String = My.Application.Info.DirectoryPath

    Public Sub Mail(ByVal host As Object)
        Call SetSettings()
        If alertenable = True Then
            Try
                Dim smtp As New SmtpClient()
                If authenable = True Then
                    smtp.Credentials = New Net.NetworkCredential(username, password)
                End If
                ' SMTPport and ssl are strings converted implicitly, so a value that doesn't
                ' convert throws and is handled by the Catch.
                smtp.Port = SMTPport
                smtp.Host = smtpsrv
                smtp.EnableSsl = ssl

                Dim oEmailto As New MailAddress(sendto)
                Dim oEmailFrom As New MailAddress(sendfrom)
                Dim oEmailMessage As New MailMessage(oEmailFrom, oEmailto)
                oEmailMessage.Subject = host & " -   " & subject
                oEmailMessage.Body = host & " -    " & body

                smtp.Send(oEmailMessage)
                oEmailMessage.Dispose()
                smtp.Dispose()

                System.Diagnostics.EventLog.WriteEntry("FailSafe Alert", "Email alert has been sent on " & host)


            Catch ex As Exception
                ' Failures are logged, not rethrown, so callers never see them.
                System.Diagnostics.EventLog.WriteEntry("FailSafe", "Error trying to send message " & ex.ToString)
            End Try
        End If
    End Sub

    Private Sub SetSettings()
        Dim settings As Array = Nothing

        settings = GetSettings(progpath)

        ' Each setting sits three slots after the previous one, from index 4 to 34.
        alertenable = settings(4)
        username = settings(7)
        password = settings(10)
        SMTPport = settings(13)
        smtpsrv = settings(16)
        sendto = settings(19)
        sendfrom = settings(22)
        subject = settings(25)
        body = settings(28)
        ssl = settings(31)
        authenable = settings(34)
    End Sub

End Module
