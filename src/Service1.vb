Public Class Service1
    Private progpath As String = My.Application.Info.DirectoryPath
    Private Interval As Integer = 15
    Private stopWork As Boolean = False

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' The stop flag is checked only after a full pass and its sleep, so a stop can wait for
        ' every host check.
        Do While Not stopWork
            'Do work
            ReadHosts()
            ' Interval is in seconds, so the default of 15 gives 15000 milliseconds between
            ' passes.
            System.Threading.Thread.Sleep(Interval * 1000)
            'How often we work in seconds
        Loop
    End Sub

    Private Sub SetSettings()
        Dim Settings As Array = Nothing
        Settings = GetSettings(progpath)
        If Not Settings(1) < 15 Then
            Interval = Settings(1)

        End If
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        SetSettings()
        Me.BackgroundWorker1.RunWorkerAsync()
    End Sub

    Protected Overrides Sub OnStop()
        stopWork = True

        ' This code is called when the service is stopped.  It gives each thread
        ' in this process the opportunity to quit gracefully.
    End Sub
End Class
