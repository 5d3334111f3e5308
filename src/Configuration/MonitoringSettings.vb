Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    ''' <summary>
    ''' What ProcessMonitor.Run looks for, when it ends the process and what it does at the end.
    ''' </summary>
    Public Class MonitoringSettings

        Public Property ProcessSpecification As New ProcessSpecification
        Public Property TerminationTriggerRules As New TerminationTriggerRules

        ''' <summary>
        ''' Ends the children of the process too.
        ''' </summary>
        Public Property killChildProcesses As Boolean
        ''' <summary>
        ''' Seconds the children get to end by themselves before they are ended.
        ''' </summary>
        Public Property childProcessesWaitForEndTimeSec As Integer
        ''' <summary>
        ''' Raises KillingProcess but leaves the process running.
        ''' </summary>
        Public Property simulateProcessTermination As Boolean
        ''' <summary>
        ''' Ends every SLDWORKS process after monitoring.
        ''' </summary>
        Public Property CMMStopSolidWorksOnEnd As Boolean
        ''' <summary>
        ''' Reads the CMM stop bat file after monitoring and ends the NXService process it names.
        ''' </summary>
        Public Property UseCMMStopMethod As Boolean
        ''' <summary>
        ''' The CMM stop bat file; wildcards are allowed in its name.
        ''' </summary>
        Public Property CMMStopBatFile As String

    End Class
End Namespace
