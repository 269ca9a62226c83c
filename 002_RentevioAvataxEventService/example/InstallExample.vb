Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' Does installutil's part for the service's ProjectInstaller: InstallExample [/u] [/servicename=NAME] installs
''' (or with /u uninstalls) the service, under NAME when one is given, and prints the names used.
''' </summary>
Module InstallExample
    Sub Main(args As String())
        Dim installer As New ProjectInstaller
        ' Mono's InstallContext keeps the "/" in a parameter's name and lower-cases its value, so the name is set here.
        installer.Context = New InstallContext()
        For Each arg In args.Where(Function(a) a.StartsWith("/servicename="))
            installer.Context.Parameters("servicename") = arg.Substring("/servicename=".Length)
        Next
        If args.Contains("/u") Then
            installer.Uninstall(New Hashtable)
        Else
            installer.Install(New Hashtable)
        End If
        Dim service = installer.Installers.OfType(Of ServiceInstaller)().Single()
        Console.WriteLine(If(args.Contains("/u"), "Uninstalled", "Installed") & " service name: " & service.ServiceName & ", display name: " & service.DisplayName)
    End Sub
End Module
