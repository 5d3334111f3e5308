Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    ''' <summary>
    ''' Measures one thread of the observed process.
    ''' </summary>
    Public Interface IProcessThreadStateProvider
        Sub Initialize(processThread As ProcessThread, process As IProcessStateProvider)
        ReadOnly Property ThreadId As Integer
        Function GetCpuCoreUsagePercent() As Double
        ReadOnly Property HasExited As Boolean
    End Interface
End Namespace
