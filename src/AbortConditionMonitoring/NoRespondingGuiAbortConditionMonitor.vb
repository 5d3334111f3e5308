Imports VALSALOR.Tools.ProcessMonitoring

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
''' <summary>
''' Triggers when the process GUI has stayed unresponsive for longer than the given timespan. It
''' adds no settings of its own.
''' </summary>
Public Class NoRespondingGuiAbortConditionMonitor
  Inherits ProcessAbortConditionMonitorBase

  ' no state variables here, the GUI cannot be responding for a while

  Sub New(processToMonitor As IProcessStateProvider,
          maximumTimespanWithNoRespondingGui As TimeSpan,
          averagingTimespan As TimeSpan)
    MyBase.New(processToMonitor, maximumTimespanWithNoRespondingGui, averagingTimespan)
  End Sub

  Protected Overrides Function GetFriendlyName() As String
    Return "No responding GUI"
  End Function

  Protected Overrides Function GetParamsString() As String
    Return "not responding"
  End Function

  Protected Overrides Function GetAbortReason() As String
      Return $"process GUI did not respond for {MyBase.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
  End Function

  ' implement the actual measurement here. 
  ' The value returned will be accumulated internally and returned as averaged value for the same duration
  Protected Overrides Function GetCurrentMonitorAbortConditionState() As Boolean
    ' True means not responding, because the base class treats true as the abort condition.
    Return Not MyBase.processToMonitor.GuiIsResponding
  End Function

End Class
End Namespace
