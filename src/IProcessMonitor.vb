Imports VALSALOR.Tools.ProcessMonitoring.Results
Imports VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.ProcessLocation

Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' Finds one process, watches it against the configured abort rules and reports through its
    ''' events how the run ended.
    ''' </summary>
    Public Interface IProcessMonitor

        ''' <summary>
        ''' fileMonitor_p is ByRef, so an implementation may replace the caller's variable. The
        ''' tests pass Nothing when no log is tailed, and read EndType, TerminateReason,
        ''' KillProcessResult and CMMProcessResult from the result.
        ''' </summary>
        Function Run(monitoringSettings As MonitoringSettings,
                     ByRef fileMonitor_p As IFileMonitor,
                     Optional SaveResultsToFile_DPNE_p As String = "") As ProcessMonitoringResults

        ReadOnly Property MonitoredProcessInfo As Process
        ''' <summary>
        ''' One line per monitor condition. With a CPU rule and a runtime limit set, the tests
        ''' expect six entries starting with " - ", where the runtime limit is first and CPU usage
        ''' is fourth.
        ''' </summary>
        ReadOnly Property MonitorConditionsInfo As List(Of String)

        Event SearchingForProcess(sender As Object, e As SearchingForProcessEventArgs)
        Event ProcessLocated(sender As Object, e As ProcessLocatedEventArgs)
        Event ProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs)
        ''' <summary>
        ''' Raised on every pass of the monitoring loop; handlers may cancel or ask for the kill.
        ''' </summary>
        Event ProcessMonitoringLoop(sender As Object, e As ProcessMonitoringLoopEventArgs)
        Event AbortConditionMonitorTriggered(sender As Object, e As AbortConditionMonitorTriggeredEventArgs)
        Event KillingProcess(sender As Object, e As KillingProcessEventArgs)

    End Interface
End Namespace
