' Flags a monitored process whose CPU usage is below a limit, above a limit, or held within a band
' around a starting value. The base class receives the maximum and averaging timespans. This class
' supplies the per-sample test plus the name, parameter and reason texts.
Imports VALSALOR.Tools.ProcessMonitoring

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public Class CpuUsageAbsoluteAbortConditionMonitor
  Inherits ProcessAbortConditionMonitorBase

  Private measureMode_lp As MeasureMode
  Private usagePercent_lp As Double

  ' add new state variables, enhancing the base class
  Sub New(processToMonitor As IProcessStateProvider, measureMode As MeasureMode, usagePercent As Double, maximumTimespan As TimeSpan, averagingTimespan As TimeSpan)
    MyBase.New(processToMonitor, maximumTimespan, averagingTimespan)
    Me.measureMode_lp = measureMode
    Me.usagePercent_lp = usagePercent
  End Sub

  Protected Overrides Function GetFriendlyName() As String
    Return "CPU Usage"
  End Function

  ''' <summary>
  ''' Gives, for example, "higherThen 80%".
  ''' </summary>
  Protected Overrides Function GetParamsString() As String
    Return $"{measureMode_lp} {usagePercent_lp}%"
  End Function

  ' implement the actual measurement here. 
  ' The value returned will be accumulated internally and returned as averaged value for the same duration
  Protected Overrides Function GetCurrentMonitorAbortConditionState() As Boolean
    ' The static local keeps the band anchor between calls on this instance; NaN means the next
    ' sample sets a new anchor.
    Static minMaxWindow As Double = Double.NaN
    Dim currentCpuUsagePercent As Double = Me.processToMonitor.GetCpuUsagePercent()
    Dim compareResult As Boolean
    Select Case Me.measureMode_lp
      Case MeasureMode.lowerThen
        compareResult = currentCpuUsagePercent < Me.usagePercent_lp
      Case MeasureMode.higherThen
        compareResult = currentCpuUsagePercent > Me.usagePercent_lp
      ' usagePercent_lp is a band half-width in percentage points around the anchor. With 5: 40
      ' becomes the anchor and gives true, 43 gives true, 46 gives false and clears the anchor,
      ' and the next 46 becomes the new anchor and gives true. The sample that leaves the band
      ' never becomes the anchor itself.
      Case MeasureMode.percentWindow
        If Double.IsNaN(minMaxWindow) Then
          minMaxWindow = currentCpuUsagePercent
        End If
        If currentCpuUsagePercent >= minMaxWindow - Me.usagePercent_lp And
          currentCpuUsagePercent <= minMaxWindow + Me.usagePercent_lp Then
          compareResult = True
        Else
          minMaxWindow = Double.NaN
          compareResult = False
        End If
      ' An unrecognised mode never reports the condition.
      Case Else
        compareResult = False
    End Select
    Return compareResult
  End Function

  ''' <summary>
  ''' The duration in the text comes from the base class's true-timespan.
  ''' </summary>
  Protected Overrides Function GetAbortReason() As String
    Select Case Me.measureMode_lp
      Case MeasureMode.lowerThen
        Return $"process cpu usage was lower then {Me.usagePercent_lp}% for more then {Me.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
      Case MeasureMode.higherThen
        Return $"process cpu usage was higher then {Me.usagePercent_lp}% for more then {Me.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
      Case MeasureMode.percentWindow
        Return $"process cpu usage was within a static percentage window of +/- {Me.usagePercent_lp}% for more then {Me.GetAbortConditionTrueTimespan.TotalSeconds} seconds"
    End Select
    Return "unknown cpuUsage compare mode"
  End Function

  Public Enum MeasureMode
    lowerThen
    higherThen
    percentWindow
  End Enum

End Class
End Namespace
