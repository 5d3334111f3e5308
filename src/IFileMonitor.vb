Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' Tails a log file beside the monitored process and tells the process monitor when monitoring
    ''' has to end.
    ''' </summary>
    Public Interface IFileMonitor
        Inherits IDisposable

        ''' <summary>
        ''' Set by the file monitor when the monitored process has to be ended.
        ''' </summary>
        Property StopProcessMonitoring As Boolean
        ''' <summary>
        ''' The Teamcenter server id read from the log file, or "".
        ''' </summary>
        Property TCServerID As String

        Sub StartMonitoring(Optional tailFromBeginning As Boolean = False,
                            Optional tailForceMilliseconds As Integer = 5000,
                            Optional fileWaitSearchTime_sec_p As Integer = -1,
                            Optional processToMonitorStartTime_p As DateTime = Nothing)
        Sub StopMonitoring()

        Event FileMonitoringEvent(sender As Object, e As FileMonitoringEventArgs)
    End Interface
End Namespace
