Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' Carries the wait time of a process search to SearchingForProcess handlers; it is set only
    ''' once.
    ''' </summary>
    Public Class SearchingForProcessEventArgs
        Inherits EventArgs

        Public Sub New(waitTime_p As TimeSpan)
            WaitTime = waitTime_p
        End Sub

        Public ReadOnly Property WaitTime As TimeSpan
    End Class
End Namespace
