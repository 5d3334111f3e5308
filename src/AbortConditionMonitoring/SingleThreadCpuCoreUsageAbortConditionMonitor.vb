' Turns one thread's core usage into an abort condition that holds while the thread's usage
' exceeds the given percentage. The thread's provider is exposed so the owner can key and clean up
' monitors by thread id.
Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Friend Class SingleThreadCpuCoreUsageAbortConditionMonitor : Inherits ProcessAbortConditionMonitorBase

    Private threadToMonitor As IProcessThreadStateProvider
    Private usagePercent_lp As Double

    Public Sub New(processToMonitor As IProcessStateProvider, threadToMonitor As IProcessThreadStateProvider, usagePercent As Double, maximumRuntime As TimeSpan, averagingTimespan As TimeSpan)
        MyBase.New(processToMonitor, maximumRuntime, averagingTimespan)
        Me.threadToMonitor = threadToMonitor
        Me.usagePercent_lp = usagePercent
    End Sub

    Friend ReadOnly Property MonitoredThread As IProcessThreadStateProvider
        Get
            Return threadToMonitor
        End Get
    End Property

    Protected Overrides Function GetFriendlyName() As String
        Return $"CpuCore-Usage of Thread #{MonitoredThread.ThreadId}"
    End Function

    Protected Overrides Function GetParamsString() As String
        Return $"is higher then {usagePercent_lp}%"
    End Function

    ''' <summary>
    ''' An exited thread is never over the limit. A -1 from the provider, on the first sample or a
    ''' failed one, is below any threshold of zero or more, so such samples count as not met.
    ''' </summary>
    Protected Overrides Function GetCurrentMonitorAbortConditionState() As Boolean
        If MonitoredThread.HasExited Then Return False
        Return MonitoredThread.GetCpuCoreUsagePercent() > usagePercent_lp
    End Function

    Protected Overrides Function GetAbortReason() As String
        Return $"the CpuCore usage of Thread #{MonitoredThread.ThreadId} was higher then {usagePercent_lp}% for more then {Me.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
    End Function
End Class
End Namespace
