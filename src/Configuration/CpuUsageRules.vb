Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    Public Class CpuUsageRules

        ''' <summary>
        ''' The cores the process uses; Integer.MaxValue: all of this machine.
        ''' </summary>
        Public Property Cores As Integer = Integer.MaxValue
        Public Property LowPercent As New UsageTriggerRule
        Public Property HighPercent As New UsageTriggerRule
        ''' <summary>
        ''' units: the window in percentage points around the first sample.
        ''' </summary>
        Public Property StaticPercentOffset As New UsageTriggerRule
        ''' <summary>
        ''' units: the percent of one core that one thread may use.
        ''' </summary>
        Public Property ThreadCpuCoreHighPercent As New UsageTriggerRule

    End Class
End Namespace
