Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' Failsafe.exe in a folder of its own with settings.txt and hosts.txt, started as the README starts
' it, its event log entries written as files in that folder.
Friend Class Service
    Implements IDisposable

    ' Value lines of settings.txt.
    Public Const Interval = 1, AlertEnable = 4, UserName = 7, Password = 10, Port = 13, Server = 16,
        SendTo = 19, SendFrom = 22, Subject = 25, Body = 28, AuthEnable = 34

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "failsafe-" & Guid.NewGuid().ToString("N"))

    ' hosts: hosts.txt with DIR for this folder, or Nothing for none; settings: value lines and their
    ' values, changed in the settings.txt that ships.
    Public Sub New(hosts As String, ParamArray settings() As Object)
        Directory.CreateDirectory(Dir)
        Dim bin = Path.GetDirectoryName(GetType(Failsafe.Service1).Assembly.Location)
        File.Copy(Path.Combine(bin, "Failsafe.exe"), Path.Combine(Dir, "Failsafe.exe"))
        Dim lines = File.ReadAllLines(Path.Combine(bin, "settings.txt"))
        For i = 0 To settings.Length - 1 Step 2
            lines(settings(i)) = settings(i + 1)
        Next
        File.WriteAllLines(Path.Combine(Dir, "settings.txt"), lines)
        If hosts IsNot Nothing Then File.WriteAllText(Path.Combine(Dir, "hosts.txt"), hosts.Replace("DIR", Dir))
    End Sub

    ' isolated: in a network namespace of its own where no ping is answered.
    Public Sub Start(Optional isolated As Boolean = False)
        Dim command = "exec mono-service -l:lock Failsafe.exe"
        If isolated Then command = "ip link set lo up && sysctl -q -w net.ipv4.icmp_echo_ignore_all=1 && " & command
        Dim start As New ProcessStartInfo("unshare", If(isolated, "-n ", "") & "sh -c '" & command & "'") With
            {.WorkingDirectory = Dir, .UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Dir, "events")
        Process.Start(start).WaitForExit()
        Assert.True(WaitFor(Function() Exists("lock"), 20), "mono-service wrote no lock file")
    End Sub

    ' TERM to the pid in the lock file; true once mono-service has removed it.
    Public Function [Stop]() As Boolean
        Process.Start("kill", "-TERM " & File.ReadAllText(Path.Combine(Dir, "lock"))).WaitForExit()
        Return WaitFor(Function() Not Exists("lock"), 20)
    End Function

    ' The event log entries so far, in order, each as "source: message".
    Public Function Events() As String()
        Dim folder = Path.Combine(Dir, "events", "Application")
        If Not Directory.Exists(folder) Then Return {}
        Return Directory.GetFiles(folder, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).
            Select(Function(f) File.ReadAllText(f).TrimEnd(ChrW(0)).Split({vbLf}, 7, StringSplitOptions.None)).
            Select(Function(entry) entry(2).Substring("Source: ".Length) & ": " & entry(6)).ToArray()
    End Function

    Public Function Exists(name As String) As Boolean
        Return File.Exists(Path.Combine(Dir, name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Exists("lock") Then [Stop]()
        Directory.Delete(Dir, True)
    End Sub

    Public Shared Function WaitFor(done As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > until
            Thread.Sleep(100)
        Loop
        Return done()
    End Function

    ' A loopback port that nothing listens on.
    Public Shared Function ClosedPort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ClosedPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ' The hosts.txt line of a URL that refuses every request, with a script that makes the file named.
    Public Shared Function DownUrl(script As String) As String
        Return "HTTP;http://127.0.0.1:" & ClosedPort() & "/;touch DIR/" & script & ";0" & vbLf
    End Function
End Class

' A web server on loopback that answers every request and keeps the times at which they came.
Friend Class WebServer
    Implements IDisposable

    Public ReadOnly Url As String = "http://127.0.0.1:" & Service.ClosedPort() & "/"
    Public ReadOnly Times As New ConcurrentQueue(Of Date)
    Private ReadOnly listener As New HttpListener()

    Public Sub New()
        listener.Prefixes.Add(Url)
        listener.Start()
        Call New Thread(Sub()
                            Do
                                Dim context = listener.GetContext()
                                Times.Enqueue(Now)
                                context.Response.Close()
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Abort()
    End Sub
End Class

' An SMTP server on loopback that offers AUTH PLAIN, takes every message and keeps each line sent to it.
Friend Class SmtpServer
    Public ReadOnly Lines As New ConcurrentQueue(Of String)
    Public ReadOnly Port As Integer
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve()
        Do
            Using client = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()),
                writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                writer.WriteLine("220 localhost")
                Dim data = False, line = reader.ReadLine()
                Do Until line Is Nothing
                    Lines.Enqueue(line)
                    If Not data OrElse line = "." Then
                        writer.WriteLine(If(line.StartsWith("EHLO"), "250-localhost" & vbCrLf & "250 AUTH PLAIN",
                            If(line = "DATA", "354 go on", If(line.StartsWith("AUTH"), "235 OK", If(line = "QUIT", "221 bye", "250 OK")))))
                        data = line = "DATA"
                    End If
                    line = reader.ReadLine()
                Loop
            End Using
        Loop
    End Sub
End Class
