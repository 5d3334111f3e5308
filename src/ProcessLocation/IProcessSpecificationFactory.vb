Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
    ''' <summary>
    ''' Turns a configured process specification into the matching rule used to pick the process.
    ''' </summary>
    Public Interface IProcessSpecificationFactory
        Function GetProcessSpecification(cfg As Configuration.ProcessSpecification) As IProcessSpecification
    End Interface
End Namespace
