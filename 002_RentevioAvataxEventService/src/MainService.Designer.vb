<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainService
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'Service overrides dispose to clean up the component list.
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

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainTimer = New System.Timers.Timer()
        Me.myEventLog = New System.Diagnostics.EventLog()
        CType(Me.MainTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.myEventLog, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'MainTimer
        '
        Me.MainTimer.Enabled = False
        Me.MainTimer.Interval = 500
        '
        'myEventLog
        '
        Me.myEventLog.Log = "Rentevio"
        Me.myEventLog.Source = "Avatax Event Service"
        '
        'MainService
        '
        Me.ServiceName = "Service1"
        CType(Me.MainTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.myEventLog, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents MainTimer As Timers.Timer
    Friend WithEvents myEventLog As EventLog
End Class
