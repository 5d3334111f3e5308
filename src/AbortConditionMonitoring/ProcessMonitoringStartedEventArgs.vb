Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    ''' <summary>
    ''' Carries no data; the event alone signals that monitoring began.
    ''' </summary>
    Public Class ProcessMonitoringStartedEventArgs
        Inherits EventArgs
    End Class
End Namespace
