' Sets up installation for the service: the constructor calls InitializeComponent, and handlers
' are attached to the AfterInstall events of the service, process and event log installers.
Imports System.ComponentModel
Imports System.Configuration.Install

Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Private Sub ServiceInstaller1_AfterInstall(sender As Object, e As InstallEventArgs) Handles ServiceInstaller1.AfterInstall


    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(sender As Object, e As InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall


    End Sub

    Private Sub EventLogInstaller1_AfterInstall(sender As Object, e As InstallEventArgs) Handles EventLogInstaller1.AfterInstall

    End Sub
End Class
