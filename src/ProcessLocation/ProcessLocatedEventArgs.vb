Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
    ''' <summary>
    ''' Hands the located process and the run's file monitor to handlers. Both are set once in the
    ''' constructor and are read-only.
    ''' </summary>
    Public Class ProcessLocatedEventArgs
        Inherits EventArgs

        Public Sub New(process_p As Process, fileMonitor_p As IFileMonitor)
            Process = process_p
            FileMonitor = fileMonitor_p
        End Sub

        Public ReadOnly Property Process As Process
        Public ReadOnly Property FileMonitor As IFileMonitor
    End Class
End Namespace
