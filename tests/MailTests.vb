Imports System.Text

Public Class MailTests
    ''' <summary>
    ''' The default pairs aim SMTP at the given loopback server with authentication on. Extra pairs
    ''' are appended after the defaults, and Service.New applies pairs in order, so a later pair for
    ''' the same line overrides the default.
    ''' </summary>
    Private Shared Function MailService(down As String, server As SmtpServer, ParamArray settings() As Object) As Service
        Return New Service(down, {Service.Port, server.Port, Service.Server, "127.0.0.1", Service.SendTo, "ops@example.com",
            Service.SendFrom, "watch@example.com", Service.Subject, "Down", Service.Body, "Look at it",
            Service.AuthEnable, "True", Service.UserName, "watcher", Service.Password, "secret"}.Concat(settings).ToArray())
    End Function

    <Fact>
    Public Sub AlertGoesOutAfterTheSecondFailureUnlessDisabledAndAFailedSendIsLogged()
        Dim sending As New SmtpServer, idle As New SmtpServer
        Dim down = Service.DownUrl("ran")
        Dim host = down.Split(";"c)(1)
        Using sent = MailService(down, sending), disabled = MailService(down, idle, Service.AlertEnable, "False"),
            failed = MailService(down, idle, Service.Port, Service.ClosedPort())
            sent.Start()
            disabled.Start()
            failed.Start()
            Assert.True(Service.WaitFor(Function() sent.Exists("ran") AndAlso disabled.Exists("ran") AndAlso failed.Exists("ran"), 30))

            Dim lines = sending.Lines.ToArray()
            Assert.Contains("MAIL FROM:<watch@example.com>", lines)
            Assert.Contains("RCPT TO:<ops@example.com>", lines)
            ' The exact spacing between host and subject or body is part of what the service
            ' writes.
            Assert.Contains("Subject: " & host & " -   Down", lines)
            Assert.Contains(host & " -    Look at it", lines)
            ' The AUTH PLAIN payload is the base64 of NUL, user name, NUL, password.
            Assert.Contains("AUTH PLAIN " & Convert.ToBase64String(Encoding.ASCII.GetBytes(vbNullChar & "watcher" & vbNullChar & "secret")), lines)
            ' Index 2 is the third entry, right after the two first ping failures, which is where
            ' the alert goes out.
            Assert.Equal("FailSafe Alert: Email alert has been sent on " & host, sent.Events()(2))

            Assert.Empty(idle.Lines)
            Assert.Equal(4, disabled.Events().Length)
            Assert.StartsWith("FailSafe: Error trying to send message", failed.Events()(2))
            ' Five entries are the four escalation entries plus one send-error entry.
            Assert.Equal(5, failed.Events().Length)
        End Using
    End Sub
End Class
