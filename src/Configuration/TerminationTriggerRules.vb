Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    ''' <summary>
    ''' The abort conditions. Each one is off until it is set.
    ''' </summary>
    Public Class TerminationTriggerRules

        ''' <summary>
        ''' TimeSpan.MinValue: off.
        ''' </summary>
        Public Property runtimeLimit As TimeSpan = TimeSpan.MinValue
        ''' <summary>
        ''' TimeSpan.MinValue: off.
        ''' </summary>
        Public Property noRespondingGuiTimespan As TimeSpan = TimeSpan.MinValue
        Public Property CpuUsage As New CpuUsageRules
        Public Property MemoryUsage As New MemoryUsageRules
        Public Property FileMonitoring As New FileMonitoringRules

    End Class
End Namespace
