' Combines any number of abort condition monitors so callers can treat them as one. Add subscribes
' the group to each child's started and triggered events. Start, stop and dispose go to every
' child in the order the children were added. The status queries combine the children's answers,
' and one running or triggered child is enough to make the group report that state. A child's
' trigger is re-raised with the group as sender, and Dispose unsubscribes from and disposes every
' child, so the group owns whatever is added to it.
Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public Class AbortConditionMonitorGroup : Implements IAbortConditionMonitor

  Private abortConditionMonitors As New List(Of IAbortConditionMonitor)

  ''' <summary>
  ''' Monitors should be added before StartMonitoringAsync; a child added later is not started by
  ''' the group, but its trigger is still forwarded.
  ''' </summary>
  Public Sub Add(abortConditionMonitor As IAbortConditionMonitor)
    AddHandler abortConditionMonitor.ProcessMonitoringStarted, AddressOf AbortConditionMonitorProcessMonitoringStarted
    AddHandler abortConditionMonitor.AbortConditionMonitorTriggered, AddressOf AbortConditionMonitorTriggeredForward
    abortConditionMonitors.Add(abortConditionMonitor)
  End Sub

  Public Sub StartMonitoringAsync() Implements IAbortConditionMonitor.StartMonitoringAsync
    ' start all monitors
    For Each abortConditionMonitor In Me.abortConditionMonitors
      abortConditionMonitor.StartMonitoringAsync()
    Next
    ' claim that monitoring has just started once  all monititors have been starting
    System.Threading.Thread.Sleep(20)
    RaiseEvent ProcessMonitoringStarted(Me, New ProcessMonitoringStartedEventArgs())
  End Sub
  Private Sub AbortConditionMonitorProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs)
    ' bypass this event until all internal monitors have been started
    For Each currentAbortConditionMonitor In Me.abortConditionMonitors
      If Not currentAbortConditionMonitor.IsRunning Then Return
    Next
  End Sub

  Public Sub StopMonitoring() Implements IAbortConditionMonitor.StopMonitoring
    For Each abortConditionMonitor In Me.abortConditionMonitors
      abortConditionMonitor.StopMonitoring()
    Next
  End Sub
  Public ReadOnly Property IsRunning As Boolean Implements IAbortConditionMonitor.IsRunning
    Get
      For Each abortConditionMonitor In Me.abortConditionMonitors
        If abortConditionMonitor.IsRunning Then
          Return True
        End If
      Next
      Return False
    End Get
  End Property

  Public ReadOnly Property AbortConditionTriggered As Boolean Implements IAbortConditionMonitor.AbortConditionTriggered
    Get
      For Each abortConditionMonitor In Me.abortConditionMonitors
        If abortConditionMonitor.AbortConditionTriggered Then
          Return True
        End If
      Next
      Return False
    End Get
  End Property

  ''' <summary>
  ''' When several children have triggered, the reason of the first one added wins; with none
  ''' triggered, or an empty group, the result is "none".
  ''' </summary>
  Public ReadOnly Property AbortReason As String Implements IAbortConditionMonitor.AbortReason
    Get
      For Each abortConditionMonitor In Me.abortConditionMonitors
        If abortConditionMonitor.AbortConditionTriggered Then
          Return abortConditionMonitor.AbortReason
        End If
      Next
      Return "none"
    End Get
  End Property

  ''' <summary>
  ''' Lines come grouped per child in Add order, so two file monitors yield their blocks one after
  ''' the other; an empty group returns an empty list.
  ''' </summary>
  Public Function GetMonitorConditionsInfo() As System.Collections.Generic.List(Of String) Implements IAbortConditionMonitor.GetMonitorConditionsInfo
    Dim monitorConditionsInfo As New List(Of String)
    For Each abortConditionMonitor In Me.abortConditionMonitors
      monitorConditionsInfo.AddRange(abortConditionMonitor.GetMonitorConditionsInfo())
    Next
    Return monitorConditionsInfo
  End Function

  Public Event ProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs) Implements IAbortConditionMonitor.ProcessMonitoringStarted
  Public Event AbortConditionMonitorTriggered(sender As Object, e As AbortConditionMonitorTriggeredEventArgs) Implements IAbortConditionMonitor.AbortConditionMonitorTriggered

  Private Sub AbortConditionMonitorTriggeredForward(sender As Object, e As AbortConditionMonitorTriggeredEventArgs)
    RaiseEvent AbortConditionMonitorTriggered(Me, e)
  End Sub


  Public Sub Dispose() Implements IDisposable.Dispose
    For Each abortConditionMonitor In Me.abortConditionMonitors
      RemoveHandler abortConditionMonitor.ProcessMonitoringStarted, AddressOf AbortConditionMonitorProcessMonitoringStarted
      RemoveHandler abortConditionMonitor.AbortConditionMonitorTriggered, AddressOf AbortConditionMonitorTriggeredForward
      abortConditionMonitor.Dispose()
    Next
  End Sub
End Class
End Namespace
