Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
''' <summary>
''' The condition is true from one second after construction onwards. The runtime limit itself is
''' given only by maximumRuntime, passed to the base class.
''' </summary>
Public Class RuntimeLimitAbortConditionMonitor : Inherits AbortConditionMonitorBase

    Private monitorStartTimestamp As DateTime

    Public Sub New(maximumRuntime As TimeSpan, averagingTimespan As TimeSpan)
        MyBase.New(maximumRuntime, averagingTimespan)
        ' Time counts from construction, not from the start of monitoring.
        monitorStartTimestamp = DateTime.Now
    End Sub

    ''' <summary>
    ''' Returns the name of the Monitor, used in ToString
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetFriendlyName() As String
        Return "Runtime Limit"
    End Function

    ''' <summary>
    ''' Returns the parameterization of the abort condition, used in ToString
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetParamsString() As String
        Return "process is active"
    End Function

    ''' <summary>
    ''' Returns the current state of the abort condition.
    ''' True of condition is met
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetCurrentMonitorAbortConditionState() As Boolean
        Return DateTime.Now.Subtract(monitorStartTimestamp).TotalSeconds > 1.0
    End Function

    ''' <summary>
    ''' Returns the reason that the monitor returned True. The triggered state is ensured to be still True!
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetAbortReason() As String
        ' Rounded to whole seconds by the format.
        Return $"runtime limit of {Me.GetAbortConditionTrueTimespan.TotalSeconds:0} seconds reached"
    End Function

End Class
End Namespace
