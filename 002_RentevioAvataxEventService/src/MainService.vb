Imports System.Configuration

Public Class MainService
    Inherits System.ServiceProcess.ServiceBase

    Dim oBiz As ProcessMessages

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            myEventLog.WriteEntry("Starting service...", EventLogEntryType.Information)
            ' The "timer" setting is the interval in milliseconds. If it cannot be read, the Catch
            ' block logs the error and the start fails.
            MainTimer.Interval = ConfigurationManager.AppSettings("timer")
            myEventLog.WriteEntry("Starting service......", EventLogEntryType.Information)
            MainTimer.Enabled = True
            myEventLog.WriteEntry("Timer interval set to " & MainTimer.Interval.ToString & "ms", EventLogEntryType.Information)
            myEventLog.WriteEntry("Service started", EventLogEntryType.Information)
            oBiz = New ProcessMessages(myEventLog)
            MainTimer.Start()

        Catch ex As Exception
            myEventLog.WriteEntry("Error on starting " & ex.Message & " // " & ex.Data.Values.ToString & "/-/" & ex.StackTrace, EventLogEntryType.Error)
            Throw

        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Try
            MainTimer.Stop()

            oBiz = Nothing

            myEventLog.WriteEntry("Stopping service", EventLogEntryType.Information)

        Catch ex As Exception
            myEventLog.WriteEntry("Error on stopping " & ex.Message, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread pool thread, so processing runs off the
    ''' service control thread.
    ''' </summary>
    Private Sub Timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles MainTimer.Elapsed
        DoProcess()
    End Sub

    ''' <summary>
    ''' The timer is stopped before processing so that a slow run cannot overlap the next tick. The
    ''' Finally block restarts it even when Process throws, so one failed run does not halt the
    ''' service, but not once OnStop has cleared the processor.
    ''' </summary>
    Private Sub DoProcess()
        Try
            MainTimer.Stop()
            MainTimer.Enabled = False

            oBiz.Process()

        Catch ex As Exception
            myEventLog.WriteEntry("Error on DoProcess " & ex.Message, EventLogEntryType.Error)

        Finally
            If oBiz IsNot Nothing Then
                MainTimer.Enabled = True
                MainTimer.Start()
            End If

        End Try
    End Sub

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MainService}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

End Class
