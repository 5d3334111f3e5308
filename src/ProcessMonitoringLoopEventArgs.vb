Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' Set by a handler of ProcessMonitoringLoop to end the loop.
    ''' </summary>
    Public Class ProcessMonitoringLoopEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Ends monitoring and leaves the process running.
        ''' </summary>
        Public Property CancelMonitoring As Boolean
        ''' <summary>
        ''' Ends monitoring and the process.
        ''' </summary>
        Public Property KillMonitoredProcess As Boolean
    End Class
End Namespace
