Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    ''' <summary>
    ''' Which process to monitor: by id, or by name and parent.
    ''' </summary>
    Public Class ProcessSpecification

        ''' <summary>
        ''' -1: not given. An id wins over a name.
        ''' </summary>
        Public Property ProcessId As Integer = -1
        ''' <summary>
        ''' "": not given. Without ".exe".
        ''' </summary>
        Public Property ProcessName As String = ""
        ''' <summary>
        ''' -1: any parent, 0: the parent of this process, else that process id.
        ''' </summary>
        Public Property parentProcessId As Integer = 0
        ''' <summary>
        ''' How long to wait for the process to appear; TimeSpan.MinValue: look once.
        ''' </summary>
        Public Property waitForProcess As TimeSpan = TimeSpan.MinValue

    End Class
End Namespace
