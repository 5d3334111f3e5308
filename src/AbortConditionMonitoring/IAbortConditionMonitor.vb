Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    ''' <summary>
    ''' Watches one abort condition, or a group of them, on a background thread.
    ''' </summary>
    Public Interface IAbortConditionMonitor
        Inherits IDisposable

        Sub StartMonitoringAsync()
        Sub StopMonitoring()
        ReadOnly Property IsRunning As Boolean
        ''' <summary>
        ''' True once the condition has held longer than its limit.
        ''' </summary>
        ReadOnly Property AbortConditionTriggered As Boolean
        ReadOnly Property AbortReason As String
        ''' <summary>
        ''' Lines that describe the conditions and their limits.
        ''' </summary>
        Function GetMonitorConditionsInfo() As List(Of String)

        Event ProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs)
        ''' <summary>
        ''' Raised when the condition turns true or false.
        ''' </summary>
        Event AbortConditionMonitorTriggered(sender As Object, e As AbortConditionMonitorTriggeredEventArgs)
    End Interface
End Namespace
