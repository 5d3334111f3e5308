Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    ''' <summary>
    ''' Builds the monitor for one process from its rules. AbortConditionMonitorFactory implements
    ''' it.
    ''' </summary>
    Public Interface IAbortConditionMonitorFactory
        Function GetAbortConditionMonitor(process As Process, triggerRules As Configuration.TerminationTriggerRules) As IAbortConditionMonitor
    End Interface
End Namespace
