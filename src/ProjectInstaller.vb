Imports System.ComponentModel
Imports System.Configuration.Install

Public Class ProjectInstaller

    ''' <summary>
    ''' Installs the service named Failsafe to run under the LocalService account.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

End Class
