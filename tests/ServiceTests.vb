Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' Drives the service through the OnStart and OnStop calls its host makes, and checks the event log
''' messages and the names the installer gives. The constructor calls TestCompany.Reset, so each
''' test starts from freshly seeded rows, default settings and an empty log. Dispose stops the
''' service before disposing it.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>The service as mono-service runs it: OnStart and OnStop are what its host calls.</summary>
    Private Class HostedService
        Inherits MainService
        Public Sub StartService()
            OnStart(New String() {})
        End Sub
        Public Sub StopService()
            OnStop()
        End Sub
    End Class

    Private ReadOnly service As HostedService

    Public Sub New()
        ' Reset comes before the service is built, so the new service never sees the previous
        ' test's settings or log.
        TestCompany.Reset()
        service = New HostedService
    End Sub

    ''' <summary>Dispose leaves the service's timer running, so the service is stopped first.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        service.StopService()
        service.Dispose()
    End Sub

    <Fact>
    Public Sub StartReadsTheTimerAndLogsTheStart()
        SetSetting("timer", "1234")
        service.StartService()
        Assert.Contains("Timer interval set to 1234ms", Messages())
        Assert.Contains("Service started", Messages())
    End Sub

    <Fact>
    Public Sub StartWithABadTimerIsLoggedAndFails()
        ' "soon" is not numeric, so the conversion throws. The test expects the error to be logged
        ' and rethrown, and no start message to follow.
        SetSetting("timer", "soon")
        Assert.Throws(Of InvalidCastException)(Sub() service.StartService())
        Assert.Contains(Messages(), Function(m) m.StartsWith("Error on starting"))
        Assert.DoesNotContain("Service started", Messages())
    End Sub

    <Fact>
    Public Sub StopIsLogged()
        service.StartService()
        service.StopService()
        Assert.Contains("Stopping service", Messages())
    End Sub

    <Fact>
    Public Sub InstallAndUninstallUseTheGivenOrTheDefaultName()
        Dim installer As New ProjectInstaller With {.Context = New InstallContext()}
        installer.Context.Parameters("servicename") = "Rentevio AES Test"
        installer.Install(New Hashtable)
        Dim serviceInstaller = installer.Installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal("Rentevio AES Test", serviceInstaller.ServiceName)
        Assert.Equal("Rentevio AES Test", serviceInstaller.DisplayName)

        ' This context has no servicename parameter, so the default name applies. Uninstall
        ' resolves the name in the same way Install does.
        Dim defaultInstaller As New ProjectInstaller With {.Context = New InstallContext()}
        defaultInstaller.Uninstall(New Hashtable)
        Assert.Equal("Rentevio Avatax Event Service v26.06.00.00", defaultInstaller.Installers.OfType(Of ServiceInstaller)().Single().ServiceName)
    End Sub
End Class
