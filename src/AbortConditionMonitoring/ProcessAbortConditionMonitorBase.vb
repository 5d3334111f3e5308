' Adds a process state provider to the monitor base; derived monitors take their samples from it,
' and the monitor owns and disposes it.
Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public MustInherit Class ProcessAbortConditionMonitorBase
  Inherits AbortConditionMonitorBase

  Protected processToMonitor As IProcessStateProvider

  ' add new state variables, enhancing the base class
  Protected Sub New(processToMonitor As IProcessStateProvider, maximumTimespan As TimeSpan, averagingTimespan As TimeSpan)
    MyBase.New(maximumTimespan, averagingTimespan)
    Me.processToMonitor = processToMonitor
    ' The provider is started here at construction, before StartMonitoringAsync is called.
    Me.processToMonitor.Run()
  End Sub

  Public Overrides Sub Dispose()
    ' The base is disposed first, then the provider.
    MyBase.Dispose()
    If Me.processToMonitor IsNot Nothing Then Me.processToMonitor.Dispose()
  End Sub

End Class
End Namespace
