Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

Public Class ServiceTests
    ' A pass makes 10 requests to the web server, so the sleep between passes lies between the 10th and the 11th.
    Private Shared Function SecondsBetweenPasses(web As WebServer) As Double
        ' With ten requests per pass, index 9 is the last request of the first pass and index 10
        ' the first of the second. An interval of 20 should therefore give a gap of about 20
        ' seconds.
        Dim times = web.Times.ToArray()
        Return (times(10) - times(9)).TotalSeconds
    End Function

    <Fact>
    Public Sub StartRunsAPassThenWaitsTheIntervalFromSettingsOf15AtLeast()
        Using web20 As New WebServer, web5 As New WebServer,
            service20 As New Service("HTTP;" & web20.Url & ";true;0", Service.Interval, "20"),
            service5 As New Service("HTTP;" & web5.Url & ";true;0", Service.Interval, "5")
            service20.Start()
            service5.Start()
            ' Forty seconds allows both services to start their second pass, even with one of them
            ' raised to 15.
            Assert.True(Service.WaitFor(Function() web20.Times.Count > 10 AndAlso web5.Times.Count > 10, 40))
            Assert.InRange(SecondsBetweenPasses(web20), 19.5, 24)
            ' The interval of 5 is raised to the 15-second minimum, so the gap falls between 14.5
            ' and 19 rather than near 5.
            Assert.InRange(SecondsBetweenPasses(web5), 14.5, 19)
        End Using
    End Sub

    <Fact>
    Public Sub TermStopsTheService()
        Using service As New Service(Nothing)
            service.Start()
            ' Because hosts.txt appears only once the service has run, its existence shows the
            ' service is up before the TERM is sent.
            Assert.True(Service.WaitFor(Function() service.Exists("hosts.txt"), 20))
            Assert.True(service.Stop())
        End Using
    End Sub

    <Fact>
    Public Sub InstallerRegistersServiceFailsafeUnderLocalService()
        ' This finds the single type marked RunInstaller(True) and instantiates it; Single throws
        ' if there is none or more than one.
        Dim installer As Installer = GetType(Failsafe.Service1).Assembly.GetTypes().
            Where(Function(type) type.GetCustomAttributes(GetType(RunInstallerAttribute), False).
                Cast(Of RunInstallerAttribute)().Any(Function(attribute) attribute.RunInstaller)).
            Select(Function(type) Activator.CreateInstance(type)).Single()
        Assert.Equal(ServiceAccount.LocalService, installer.Installers.OfType(Of ServiceProcessInstaller)().Single().Account)
        Dim service = installer.Installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal({"Failsafe", "Failsafe"}, {service.ServiceName, service.DisplayName})
        Assert.StartsWith("Checks for outage of a specific host", service.Description)
    End Sub
End Class
