Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
    ''' <summary>
    ''' Finds the running process that meets a specification, at once or within a wait time.
    ''' </summary>
    Public Interface IProcessLocator
        Function FindProcess(processSpecification As IProcessSpecification, ByRef fileMonitor_p As IFileMonitor) As Process
        Function FindProcess(processSpecification As IProcessSpecification, waitForProcess As TimeSpan, ByRef fileMonitor_p As IFileMonitor) As Process

        Event WaitingForUpcomingProcess(sender As Object, e As WaitingForUpcomingProcessEventArgs)
        Event ProcessLocated(sender As Object, e As ProcessLocatedEventArgs)
    End Interface
End Namespace
