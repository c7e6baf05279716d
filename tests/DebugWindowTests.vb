Imports System.Windows.Forms

Public Class DebugWindowTests
    <Fact>
    Public Sub ButtonShowsTheSubjectFromSettings()
        ' Clicking Button1 should copy the subject from the shipped settings into lblTest.
        Using window As New Failsafe.debug()
            window.Show()
            CType(window.Controls("Button1"), Button).PerformClick()
            Assert.Equal("Failsafe alert", window.Controls("lblTest").Text)
        End Using
    End Sub
End Class
