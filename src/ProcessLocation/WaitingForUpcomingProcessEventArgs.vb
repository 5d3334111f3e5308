Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
    ''' <summary>
    ''' Tells handlers how long the locator will wait for a matching process to appear.
    ''' </summary>
    Public Class WaitingForUpcomingProcessEventArgs
        Inherits EventArgs

        Public Sub New(waitTime_p As TimeSpan)
            WaitTime = waitTime_p
        End Sub

        Public ReadOnly Property WaitTime As TimeSpan
    End Class
End Namespace
