Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' Declared without explicit values, so Started is 0 and each later kind is one higher.
    ''' </summary>
    Public Enum FileMonitoringEventKind
        Started
        FileNotFound
        StoppedWaitMonitoring
        StoppedMonitoring
        Deleted
    End Enum
End Namespace
