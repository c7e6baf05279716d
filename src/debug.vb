Public Class debug

    Dim progpath As String = My.Application.Info.DirectoryPath

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Call SetSettings()


    End Sub

    Private Sub SetSettings()

        Dim settings As Array = Nothing

        settings = GetSettings(progpath)


        ' Index 25 is the subject in the array layout that modMail reads from.
        lblTest.Text = settings(25)


    End Sub

End Class
