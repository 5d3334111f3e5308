Imports VALSALOR.Tools.ProcessMonitoring.Configuration

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
''' <summary>
''' Builds one monitor group for a process. Each rule becomes a monitor only when it is set, and
''' all monitors share one process state provider.
''' </summary>
Public Class AbortConditionMonitorFactory : Implements IAbortConditionMonitorFactory

    ''' <summary>
    ''' A new group and a new provider are made on every call, so two calls never share sampling
    ''' state. Each rule is tested on its own in a fixed order, and any mix of them may be added.
    ''' </summary>
    Public Function GetAbortConditionMonitor(process As Process, triggerRules As TerminationTriggerRules) As IAbortConditionMonitor Implements IAbortConditionMonitorFactory.GetAbortConditionMonitor
        ' The group is what the caller gets back as the single IAbortConditionMonitor that stands
        ' for every monitor added to it.
        Dim monitorGroup As New AbortConditionMonitorGroup()
        ' Only the CPU, thread, memory and GUI monitors are given this provider. The runtime and
        ' file monitors are built without it, and its Run is not called here.
        Dim processStateProvider As IProcessStateProvider = New ProcessStateProvider()
        ' The provider is set up with the configured core count before any monitor is built
        ' that reads from it.
        processStateProvider.Initialize(process, triggerRules.CpuUsage.Cores)
        ' A limit is switched off by leaving it at TimeSpan.MinValue.
        If triggerRules.runtimeLimit > TimeSpan.MinValue Then
            ' The runtime limit is passed with a fixed pause of 100 ms, which the configuration
            ' cannot change.
            monitorGroup.Add(New RuntimeLimitAbortConditionMonitor(
                triggerRules.runtimeLimit, TimeSpan.FromMilliseconds(100.0)))
        End If
        If triggerRules.noRespondingGuiTimespan > TimeSpan.MinValue Then
            ' The GUI check also uses a fixed 100 ms pause, while the CPU and memory rules take
            ' their own averagingTimespan.
            monitorGroup.Add(New NoRespondingGuiAbortConditionMonitor(
                processStateProvider, triggerRules.noRespondingGuiTimespan, TimeSpan.FromMilliseconds(100.0)))
        End If
        ' A limit is switched off by a value of -1 or less; 0 is a valid limit.
        If triggerRules.CpuUsage.LowPercent.units > -1.0 Then
            ' The three CPU rules build the same monitor type and differ only in the MeasureMode
            ' passed.
            monitorGroup.Add(New CpuUsageAbsoluteAbortConditionMonitor(
                processStateProvider, CpuUsageAbsoluteAbortConditionMonitor.MeasureMode.lowerThen,
                triggerRules.CpuUsage.LowPercent.units, triggerRules.CpuUsage.LowPercent.timespan,
                triggerRules.CpuUsage.LowPercent.averagingTimespan))
        End If
        ' A high CPU rule can be set together with a low one, and both monitors are then added to
        ' the group.
        If triggerRules.CpuUsage.HighPercent.units > -1.0 Then
            monitorGroup.Add(New CpuUsageAbsoluteAbortConditionMonitor(
                processStateProvider, CpuUsageAbsoluteAbortConditionMonitor.MeasureMode.higherThen,
                triggerRules.CpuUsage.HighPercent.units, triggerRules.CpuUsage.HighPercent.timespan,
                triggerRules.CpuUsage.HighPercent.averagingTimespan))
        End If
        ' In percentWindow mode, units is read as a window in percentage points, as the
        ' CpuUsageRules setting describes.
        If triggerRules.CpuUsage.StaticPercentOffset.units > -1.0 Then
            monitorGroup.Add(New CpuUsageAbsoluteAbortConditionMonitor(
                processStateProvider, CpuUsageAbsoluteAbortConditionMonitor.MeasureMode.percentWindow,
                triggerRules.CpuUsage.StaticPercentOffset.units, triggerRules.CpuUsage.StaticPercentOffset.timespan,
                triggerRules.CpuUsage.StaticPercentOffset.averagingTimespan))
        End If
        ' The per-thread rule gets no mode. Its units are the percent of one core that one thread
        ' may use.
        If triggerRules.CpuUsage.ThreadCpuCoreHighPercent.units > -1.0 Then
            monitorGroup.Add(New ThreadCpuCoreUsageAbortConditionMonitor(
                processStateProvider, triggerRules.CpuUsage.ThreadCpuCoreHighPercent.units,
                triggerRules.CpuUsage.ThreadCpuCoreHighPercent.timespan,
                triggerRules.CpuUsage.ThreadCpuCoreHighPercent.averagingTimespan))
        End If
        ' The choice of memory set applies to all three memory limits.
        Dim memorySet As MemoryUsageAbsoluteAbortConditionMonitor.MemorySet =
            MemoryUsageAbsoluteAbortConditionMonitor.MemorySet.totalWorkingSet
        ' When UsePrivateWorkingSet is False, the total working set is measured.
        If triggerRules.MemoryUsage.UsePrivateWorkingSet Then
            memorySet = MemoryUsageAbsoluteAbortConditionMonitor.MemorySet.privateWorkingSet
        End If
        If triggerRules.MemoryUsage.LowMb.units > -1.0 Then
            monitorGroup.Add(New MemoryUsageAbsoluteAbortConditionMonitor(
                processStateProvider, MemoryUsageAbsoluteAbortConditionMonitor.MeasureMode.lowerThen, memorySet,
                triggerRules.MemoryUsage.LowMb.units, triggerRules.MemoryUsage.LowMb.timespan,
                triggerRules.MemoryUsage.LowMb.averagingTimespan))
        End If
        If triggerRules.MemoryUsage.HighMb.units > -1.0 Then
            monitorGroup.Add(New MemoryUsageAbsoluteAbortConditionMonitor(
                processStateProvider, MemoryUsageAbsoluteAbortConditionMonitor.MeasureMode.higherThen, memorySet,
                triggerRules.MemoryUsage.HighMb.units, triggerRules.MemoryUsage.HighMb.timespan,
                triggerRules.MemoryUsage.HighMb.averagingTimespan))
        End If
        ' StaticMbOffset reuses percentWindow mode, with units in MB rather than percent.
        If triggerRules.MemoryUsage.StaticMbOffset.units > -1.0 Then
            monitorGroup.Add(New MemoryUsageAbsoluteAbortConditionMonitor(
                processStateProvider, MemoryUsageAbsoluteAbortConditionMonitor.MeasureMode.percentWindow, memorySet,
                triggerRules.MemoryUsage.StaticMbOffset.units, triggerRules.MemoryUsage.StaticMbOffset.timespan,
                triggerRules.MemoryUsage.StaticMbOffset.averagingTimespan))
        End If
        ' File rules are switched on by a non-null directory, not by a numeric value.
        If triggerRules.FileMonitoring.LastModifiedDateChanges.Directory IsNot Nothing Then
            ' File monitors take the raw path and its two parts. For C:\jobs\*.log, Directory is
            ' C:\jobs and FileMask is *.log. Here TriggerData is a TimeSpan.
            monitorGroup.Add(New FileLastWriteTimeAbortConditionMonitor(
                triggerRules.FileMonitoring.LastModifiedDateChanges.pathWithFileMask,
                triggerRules.FileMonitoring.LastModifiedDateChanges.Directory,
                triggerRules.FileMonitoring.LastModifiedDateChanges.FileMask,
                triggerRules.FileMonitoring.IncludingExistingFiles,
                triggerRules.FileMonitoring.LastModifiedDateChanges.TriggerData))
        End If
        ' Here TriggerData is the string array of texts. IncludingExistingFiles is shared by both
        ' file rules.
        If triggerRules.FileMonitoring.ContainingText.Directory IsNot Nothing Then
            monitorGroup.Add(New FileContentAbortConditionMonitor(
                triggerRules.FileMonitoring.ContainingText.pathWithFileMask,
                triggerRules.FileMonitoring.ContainingText.Directory,
                triggerRules.FileMonitoring.ContainingText.FileMask,
                triggerRules.FileMonitoring.IncludingExistingFiles,
                triggerRules.FileMonitoring.ContainingText.TriggerData))
        End If
        ' The group is returned even if no rule is set and it holds no monitors.
        Return monitorGroup
    End Function

End Class
End Namespace
