<Global.System.ComponentModel.RunInstaller(True)> Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        Me.EventLogInstaller1 = New System.Diagnostics.EventLogInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "Service to automatically process SAP Business One Documents, calculating taxes u" &
    "sing the Avatax service."
        Me.ServiceInstaller1.DisplayName = "Rentevio Avatax Event Service v26.06.00.00"
        Me.ServiceInstaller1.ServiceName = "Rentevio Avatax Event Service v26.06.00.00"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'EventLogInstaller1
        '
        Me.EventLogInstaller1.CategoryResourceFile = Nothing
        Me.EventLogInstaller1.Log = "Rentevio"
        Me.EventLogInstaller1.MessageResourceFile = Nothing
        Me.EventLogInstaller1.ParameterResourceFile = Nothing
        Me.EventLogInstaller1.Source = "Avatax Event Service"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1, Me.EventLogInstaller1})

    End Sub

    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    Public WithEvents ServiceProcessInstaller1 As ServiceProcess.ServiceProcessInstaller

    ' Override Installer methods to support custom service names
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        GetCustomServiceName()
        MyBase.Install(stateSaver)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        GetCustomServiceName()
        MyBase.Uninstall(savedState)
    End Sub

    ' Allow UI to specify custom service names
    Private Sub GetCustomServiceName()
        Dim customServiceName As String = Me.Context.Parameters("servicename")
        If Not String.IsNullOrEmpty(customServiceName) Then
            ' Use specified custom service name
            Me.ServiceInstaller1.ServiceName = customServiceName
            Me.ServiceInstaller1.DisplayName = customServiceName
        End If
    End Sub

    Friend WithEvents EventLogInstaller1 As EventLogInstaller

End Class
