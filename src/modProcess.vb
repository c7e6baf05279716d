''' <summary>
''' Runs one monitoring pass: ReadHosts reads hosts.txt from the program folder and hands each entry
''' to PingHosts or wwwHosts, which recheck a failing target and eventually run its recovery script.
''' Entries are checked one after another, so a failing target delays every later entry by up to
''' three waits plus its probes.
''' </summary>
Module modProcess
    Private progpath As String = My.Application.Info.DirectoryPath
    Private Interval As Integer = 15

    ''' <summary>
    ''' Each line not containing "#" and not blank needs four fields, type;host;script;seconds, or
    ''' the indexing below throws, and the file is closed on the way out.
    ''' </summary>
    Public Function ReadHosts()
        Dim HostPath As String = progpath & "\hosts.txt"
        Dim HostLine As String
        ' A missing hosts file is created empty, so the pass then reads nothing.
        If (Not My.Computer.FileSystem.FileExists(HostPath)) Then
            My.Computer.FileSystem.WriteAllText(HostPath, "", False)
        End If
        Dim fs As System.IO.FileStream
        fs = New System.IO.FileStream(HostPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

        Dim sr As IO.StreamReader
        sr = New IO.StreamReader(fs)
        Try
            Do While sr.Peek <> -1

                HostLine = sr.ReadLine()
                ' A "#" anywhere in the line, not only at its start, skips the whole line.
                If (Not HostLine.Contains("#")) AndAlso HostLine.Trim() <> "" Then
                    Dim Params As String() = HostLine.Split(";")
                    Dim Type, Host, Script As String

                    Type = Params(0)
                    Host = Params(1)
                    Script = Params(2)
                    ' This assigns the module-level Interval, so each entry overwrites it; the
                    ' text converts implicitly and a non-numeric field throws. For
                    ' "ICMP;server1;restart.bat;30" the waits below become 30 * 1000 = 30000 ms.
                    Interval = Params(3)

                    ' The type compares in upper case, so "icmp" also matches; unknown types are
                    ' skipped.
                    If Type.ToUpper = "ICMP" Then
                        PingHosts(Host, Script, Interval * 1000)
                    ElseIf Type.ToUpper = "HTTP" Then
                        wwwHosts(Host, Script, Interval * 1000)
                    Else

                    End If
                End If
            Loop
        Finally
            sr.Close()
            fs.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Three rounds of Ping, each followed on failure by a wait of Interval milliseconds: the first
    ''' failure is logged, the second also calls Mail, and only a third consecutive failure runs
    ''' script through Shell. Any passing round ends the check.
    ''' </summary>
    Private Sub PingHosts(ByVal host, ByVal script, ByVal Interval)
        On Error Resume Next
        'Ping the host
        If Ping(host) = False Then
            EventLog.WriteEntry("Failsafe", "(First Attempt) Ping failed for host: " & host)
            System.Threading.Thread.Sleep(Interval)

            If Ping(host) = False Then
                'Email host is down (Second Attempt)
                EventLog.WriteEntry("Failsafe", "(Second Attempt) Ping failed for host: " & host)
                System.Threading.Thread.Sleep(Interval)
                Mail(host)
                If Ping(host) = False Then
                    EventLog.WriteEntry("Failsafe", "(Third Attempt) Ping failed for host: " & host)
                    System.Threading.Thread.Sleep(Interval)
                    'Call the Program
                    EventLog.WriteEntry("Failsafe", "Starting Script: " & host)
                    Shell(script)
                Else
                End If
            Else

            End If
        Else

        End If
    End Sub

    Private Sub wwwHosts(ByVal host, ByVal script, ByVal Interval)
        On Error Resume Next
        'Request the host
        If www(host) = False Then
            EventLog.WriteEntry("Failsafe", "(First Attempt) Ping failed for host: " & host)
            System.Threading.Thread.Sleep(Interval)

            If www(host) = False Then
                'Email host is down (Second Attempt)
                EventLog.WriteEntry("Failsafe", "(Second Attempt) Ping failed for host: " & host)
                System.Threading.Thread.Sleep(Interval)
                Mail(host)
                If www(host) = False Then
                    EventLog.WriteEntry("Failsafe", "(Third Attempt) Ping failed for host: " & host)
                    System.Threading.Thread.Sleep(Interval)
                    'Call the Program
                    EventLog.WriteEntry("Failsafe", "Starting Script: " & host)
                    Shell(script)
                Else
                End If
            Else

            End If
        Else

        End If
    End Sub

End Module
