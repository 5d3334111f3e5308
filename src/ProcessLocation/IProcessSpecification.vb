Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
    ''' <summary>
    ''' A rule that a process must meet to be the one monitored.
    ''' </summary>
    Public Interface IProcessSpecification
        Function Matches(process As Process) As Boolean
    End Interface
End Namespace
