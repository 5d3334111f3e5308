Namespace VALSALOR.Tools.ProcessMonitoring.Results
    ''' <summary>
    ''' How a monitoring run ended.
    ''' </summary>
    Public Enum ProcessEndType
        ''' <summary>The run has not found its process yet.</summary>
        Incomplete
        ''' <summary>The process was found and is being monitored.</summary>
        StartBuildingDxf
        ProcessNotFound
        ''' <summary>The process ended by itself.</summary>
        ProcessOK
        ''' <summary>An abort condition or a kill request ended the process.</summary>
        KillProcess
        ''' <summary>Monitoring was cancelled while the process runs on.</summary>
        ProcessStillRunning
    End Enum
End Namespace
