''' <summary>
''' Runs Failsafe.exe under mono-service against hosts.txt rules, then checks which script files
''' appear and which event log entries are written. A host that keeps failing produces three
''' ping-failure entries followed by a script-start entry, which Escalation spells out; a host that
''' answers leaves no first-attempt entry and no script file. Each service's hosts file ends with a
''' refused URL line whose script writes a marker file, which gives the test something to wait for
''' before it asserts that nothing happened. Alerts are disabled, so the log holds only check
''' entries.
''' </summary>
Public Class CheckTests
    ''' <summary>
    ''' These are the four entries, in order, for a host that fails all three attempts; Events()
    ''' renders each one as "source: message", so "Failsafe" is the source.
    ''' </summary>
    Private Shared Function Escalation(host As String) As String()
        Return {"Failsafe: (First Attempt) Ping failed for host: " & host, "Failsafe: (Second Attempt) Ping failed for host: " & host,
            "Failsafe: (Third Attempt) Ping failed for host: " & host, "Failsafe: Starting Script: " & host}
    End Function

    <Fact>
    Public Sub IcmpHostThatAnswersIsLeftAloneAndOneThatDoesNotEscalatesToItsScript()
        Dim down = Service.DownUrl("checked")
        Using answering As New Service("ICMP;127.0.0.1;touch DIR/ran;0" & vbLf & down, Service.AlertEnable, "False"),
            silent As New Service("ICMP;127.0.0.1;touch DIR/ran;0", Service.AlertEnable, "False")
            answering.Start()
            silent.Start(isolated:=True)
            Assert.True(Service.WaitFor(Function() answering.Exists("checked") AndAlso silent.Exists("ran"), 60))
            Assert.False(answering.Exists("ran"))
            ' For the answering service, only the first entry is checked, because its down line
            ' writes its own escalation for a different host.
            Assert.DoesNotContain(Escalation("127.0.0.1")(0), answering.Events())
            Assert.Equal(Escalation("127.0.0.1"), silent.Events())
        End Using
    End Sub

    <Fact>
    Public Sub HttpUrlThatAnswersIsLeftAloneAndOneThatDoesNotEscalatesToItsScript()
        Dim down = Service.DownUrl("ran")
        Using web As New WebServer, service As New Service("HTTP;" & web.Url & ";touch DIR/up;0" & vbLf & down, Service.AlertEnable, "False")
            service.Start()
            Assert.True(Service.WaitFor(Function() service.Exists("ran"), 30))
            ' By the time the down line's script has run, the answering server has seen exactly
            ' ten requests, which is one pass's worth for an HTTP line.
            Assert.Equal(10, web.Times.Count)
            Assert.False(service.Exists("up"))
            Assert.Equal(Escalation(down.Split(";"c)(1)), service.Events())
        End Using
    End Sub

    <Fact>
    Public Sub HostsFileIsCreatedEmptyAndSkipsCommentsBlankLinesAndOtherTypes()
        ' All three rules share one closed port, so they differ only in the type field's case, the
        ' "#note" fragment and the FTP type.
        Dim port = Service.ClosedPort()
        Using missing As New Service(Nothing),
            rules As New Service("HTTP;http://127.0.0.1:" & port & "/#note;touch DIR/comment;0" & vbLf &
                "FTP;http://127.0.0.1:" & port & "/;touch DIR/ftp;0" & vbLf & vbLf &
                "http;http://127.0.0.1:" & port & "/;touch DIR/lower;0", Service.AlertEnable, "False")
            missing.Start()
            rules.Start()
            Assert.True(Service.WaitFor(Function() missing.Exists("hosts.txt") AndAlso rules.Exists("lower"), 30))
            ' Started with Nothing, this service has no hosts.txt copied in, so the service itself
            ' creates an empty one.
            Assert.Equal("", IO.File.ReadAllText(missing.Dir & "/hosts.txt"))
            Assert.False(rules.Exists("comment") OrElse rules.Exists("ftp"))
            ' Only the lowercase "http" line escalates, so the type match ignores case.
            Assert.Equal(Escalation("http://127.0.0.1:" & port & "/"), rules.Events())
        End Using
    End Sub
End Class
