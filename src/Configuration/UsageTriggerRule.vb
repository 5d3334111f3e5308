Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    ''' <summary>
    ''' A limit that must be passed for timespan, sampled every averagingTimespan.
    ''' </summary>
    Public Class UsageTriggerRule

        ''' <summary>
        ''' -1 or less: off.
        ''' </summary>
        Public Property units As Double = -1
        Public Property timespan As TimeSpan
        Public Property averagingTimespan As TimeSpan

    End Class
End Namespace
