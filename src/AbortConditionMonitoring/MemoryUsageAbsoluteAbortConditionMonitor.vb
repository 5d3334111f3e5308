' Flags a monitored process whose memory use in MB is below a limit, above a limit, or held within
' a band around a starting value. The constructor chooses once between the provider's private and
' total memory readings and keeps the choice in a delegate. Each sample calls that delegate with
' the averaging timespan. The comparison works as in the CPU monitor, with the limit and the band
' half-width given in MB.
Imports VALSALOR.Tools.ProcessMonitoring

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public Class MemoryUsageAbsoluteAbortConditionMonitor
  Inherits ProcessAbortConditionMonitorBase

  Private measureMode_lp As MeasureMode
  Public Enum MeasureMode
    lowerThen
    higherThen
    percentWindow
  End Enum

  Private memorySet_lp As MemorySet
  Private usageMb_lp As Double
  Public Enum MemorySet
    privateWorkingSet
    totalWorkingSet
  End Enum
  Private GetMemoryUsageMb As GetMemoryUsageMbDelegate
  Private Delegate Function GetMemoryUsageMbDelegate(averagingTimespan As TimeSpan) As Double

  Private memoryUsageAveragingTimespan As TimeSpan

  ' add new state variables, enhancing the base class
  Sub New(processToMonitor As IProcessStateProvider,
          measureMode As MeasureMode,
          memorySet As MemorySet,
          usageMb As Double,
          maximumTimespan As TimeSpan,
          averagingTimespan As TimeSpan)
    MyBase.New(processToMonitor, maximumTimespan, averagingTimespan)
    Me.measureMode_lp = measureMode
    Me.memorySet_lp = memorySet
    Me.usageMb_lp = usageMb
    ' Kept separately so each sample can pass it to the provider's memory method.
    Me.memoryUsageAveragingTimespan = averagingTimespan

    Select Case memorySet
      Case MemorySet.privateWorkingSet
        Me.GetMemoryUsageMb = AddressOf processToMonitor.GetPrivateMemoryUsageMb
      ' Any value other than privateWorkingSet, including totalWorkingSet, reads the total memory
      ' figure.
      Case Else
        Me.GetMemoryUsageMb = AddressOf processToMonitor.GetTotalMemoryUsageMb
    End Select
  End Sub

  Protected Overrides Function GetFriendlyName() As String
    Return "Memory Usage"
  End Function

  ''' <summary>
  ''' Gives, for example, "privateWorkingSet higherThen 500MB".
  ''' </summary>
  Protected Overrides Function GetParamsString() As String
    Return $"{Me.memorySet_lp} {Me.measureMode_lp} {Me.usageMb_lp}MB"
  End Function

  Protected Overrides Function GetCurrentMonitorAbortConditionState() As Boolean
    ' Per-instance band anchor kept across calls; NaN means the next sample sets it.
    Static minMaxWindow As Double = Double.NaN
    Dim currentMemoryUsageMb As Double = Me.GetMemoryUsageMb(Me.memoryUsageAveragingTimespan)
    Dim compareResult As Boolean
    Select Case Me.measureMode_lp
      Case MeasureMode.lowerThen
        compareResult = currentMemoryUsageMb < Me.usageMb_lp
      Case MeasureMode.higherThen
        compareResult = currentMemoryUsageMb > Me.usageMb_lp
      ' Band of +/- usageMb_lp around the anchor. With 50: 300 becomes the anchor and gives true,
      ' 340 gives true, and 360 gives false and clears the anchor, so the following sample becomes
      ' the new anchor.
      Case MeasureMode.percentWindow
        If Double.IsNaN(minMaxWindow) Then
          minMaxWindow = currentMemoryUsageMb
        End If
        If currentMemoryUsageMb >= minMaxWindow - Me.usageMb_lp And
          currentMemoryUsageMb <= minMaxWindow + Me.usageMb_lp Then
          compareResult = True
        Else
          minMaxWindow = Double.NaN
          compareResult = False
        End If
      ' An unknown mode never reports the condition.
      Case Else
        compareResult = False
    End Select
    Return compareResult
  End Function

  Protected Overrides Function GetAbortReason() As String
    Select Case Me.measureMode_lp
      Case MeasureMode.lowerThen
        Return $"process memory usage was lower then {Me.usageMb_lp}% for more then {Me.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
      Case MeasureMode.higherThen
        Return $"process memory usage was higher then {Me.usageMb_lp}% for more then {Me.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
      Case MeasureMode.percentWindow
        Return $"process memory usage was within a static percentage window of +/- {Me.usageMb_lp}% for more then {Me.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
    End Select
    Return "unknown memoryUsage compare mode"
  End Function

End Class
End Namespace
