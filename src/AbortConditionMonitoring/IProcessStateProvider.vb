Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    ''' <summary>
    ''' Measures the observed process for the monitors.
    ''' </summary>
    Public Interface IProcessStateProvider
        Inherits IDisposable

        Sub Initialize(process As Process, processUsesNCores As Integer)
        ''' <summary>
        ''' Starts the background sampling.
        ''' </summary>
        Sub Run()
        Function GetTotalMemoryUsageMb(averageTimespan As TimeSpan) As Double
        Function GetPrivateMemoryUsageMb(averageTimespan As TimeSpan) As Double
        ReadOnly Property HasExited As Boolean
        ReadOnly Property GuiIsResponding As Boolean
        Function GetCpuUsagePercent() As Double
        Function GetProcessThreads() As IEnumerable(Of ProcessThread)
    End Interface
End Namespace
