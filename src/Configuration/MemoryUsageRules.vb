Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    Public Class MemoryUsageRules

        ''' <summary>
        ''' Measures private memory instead of the whole working set.
        ''' </summary>
        Public Property UsePrivateWorkingSet As Boolean
        Public Property LowMb As New UsageTriggerRule
        Public Property HighMb As New UsageTriggerRule
        ''' <summary>
        ''' units: the window in MB around the first sample.
        ''' </summary>
        Public Property StaticMbOffset As New UsageTriggerRule

    End Class
End Namespace
