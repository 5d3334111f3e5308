/*
 * Builds one composite monitor for a process from a set of termination trigger rules. A single
 * ProcessStateProvider, initialized with the process and the configured CPU core count, is shared
 * by every CPU, memory and GUI monitor; the runtime and file monitors do not receive it. Each rule
 * adds one monitor to an AbortConditionMonitorGroup only when that rule is switched on. The group
 * is then returned as the single IAbortConditionMonitor.
 */
using System;
using System.Diagnostics;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    public class AbortConditionMonitorFactory : IAbortConditionMonitorFactory
    {
        public IAbortConditionMonitor GetAbortConditionMonitor(Process process, TerminationTriggerRules triggerRules)
        {
            AbortConditionMonitorGroup monitorGroup = new AbortConditionMonitorGroup();
            // Created and initialized even when no enabled rule uses it.
            IProcessStateProvider processStateProvider = new ProcessStateProvider();
            processStateProvider.Initialize(process, triggerRules.CpuUsage.Cores);
            // TimeSpan.MinValue marks the rule as off, and any other value, including zero, adds
            // the monitor. The runtime and GUI monitors use a fixed 100 ms averaging timespan
            // instead of a configured one.
            if (triggerRules.runtimeLimit > TimeSpan.MinValue)
                monitorGroup.Add(new RuntimeLimitAbortConditionMonitor(
                    triggerRules.runtimeLimit, TimeSpan.FromMilliseconds(100.0)));
            if (triggerRules.noRespondingGuiTimespan > TimeSpan.MinValue)
                monitorGroup.Add(new NoRespondingGuiAbortConditionMonitor(
                    processStateProvider, triggerRules.noRespondingGuiTimespan, TimeSpan.FromMilliseconds(100.0)));
            // Units of -1.0 or lower disable a numeric rule, while 0.0 and above enable it. For
            // example, LowPercent.units of -1 adds nothing, and 5 adds a lowerThen monitor with
            // the rule's own timespan and averaging timespan.
            if (triggerRules.CpuUsage.LowPercent.units > -1.0)
                monitorGroup.Add(new CpuUsageAbsoluteAbortConditionMonitor(
                    processStateProvider, CpuUsageAbsoluteAbortConditionMonitor.MeasureMode.lowerThen,
                    triggerRules.CpuUsage.LowPercent.units, triggerRules.CpuUsage.LowPercent.timespan,
                    triggerRules.CpuUsage.LowPercent.averagingTimespan));
            if (triggerRules.CpuUsage.HighPercent.units > -1.0)
                monitorGroup.Add(new CpuUsageAbsoluteAbortConditionMonitor(
                    processStateProvider, CpuUsageAbsoluteAbortConditionMonitor.MeasureMode.higherThen,
                    triggerRules.CpuUsage.HighPercent.units, triggerRules.CpuUsage.HighPercent.timespan,
                    triggerRules.CpuUsage.HighPercent.averagingTimespan));
            // Uses the same monitor class as the low and high rules; only the percentWindow mode
            // differs.
            if (triggerRules.CpuUsage.StaticPercentOffset.units > -1.0)
                monitorGroup.Add(new CpuUsageAbsoluteAbortConditionMonitor(
                    processStateProvider, CpuUsageAbsoluteAbortConditionMonitor.MeasureMode.percentWindow,
                    triggerRules.CpuUsage.StaticPercentOffset.units, triggerRules.CpuUsage.StaticPercentOffset.timespan,
                    triggerRules.CpuUsage.StaticPercentOffset.averagingTimespan));
            // Uses a separate monitor class, with no mode argument.
            if (triggerRules.CpuUsage.ThreadCpuCoreHighPercent.units > -1.0)
                monitorGroup.Add(new ThreadCpuCoreUsageAbortConditionMonitor(
                    processStateProvider, triggerRules.CpuUsage.ThreadCpuCoreHighPercent.units,
                    triggerRules.CpuUsage.ThreadCpuCoreHighPercent.timespan,
                    triggerRules.CpuUsage.ThreadCpuCoreHighPercent.averagingTimespan));
            // Chosen once and passed to all three memory monitors below: the total working set by
            // default, or the private working set when UsePrivateWorkingSet is true.
            MemoryUsageAbsoluteAbortConditionMonitor.MemorySet memorySet =
                MemoryUsageAbsoluteAbortConditionMonitor.MemorySet.totalWorkingSet;
            if (triggerRules.MemoryUsage.UsePrivateWorkingSet)
                memorySet = MemoryUsageAbsoluteAbortConditionMonitor.MemorySet.privateWorkingSet;
            if (triggerRules.MemoryUsage.LowMb.units > -1.0)
                monitorGroup.Add(new MemoryUsageAbsoluteAbortConditionMonitor(
                    processStateProvider, MemoryUsageAbsoluteAbortConditionMonitor.MeasureMode.lowerThen, memorySet,
                    triggerRules.MemoryUsage.LowMb.units, triggerRules.MemoryUsage.LowMb.timespan,
                    triggerRules.MemoryUsage.LowMb.averagingTimespan));
            if (triggerRules.MemoryUsage.HighMb.units > -1.0)
                monitorGroup.Add(new MemoryUsageAbsoluteAbortConditionMonitor(
                    processStateProvider, MemoryUsageAbsoluteAbortConditionMonitor.MeasureMode.higherThen, memorySet,
                    triggerRules.MemoryUsage.HighMb.units, triggerRules.MemoryUsage.HighMb.timespan,
                    triggerRules.MemoryUsage.HighMb.averagingTimespan));
            // The StaticMbOffset rule is mapped to percentWindow mode, like the CPU static offset.
            if (triggerRules.MemoryUsage.StaticMbOffset.units > -1.0)
                monitorGroup.Add(new MemoryUsageAbsoluteAbortConditionMonitor(
                    processStateProvider, MemoryUsageAbsoluteAbortConditionMonitor.MeasureMode.percentWindow, memorySet,
                    triggerRules.MemoryUsage.StaticMbOffset.units, triggerRules.MemoryUsage.StaticMbOffset.timespan,
                    triggerRules.MemoryUsage.StaticMbOffset.averagingTimespan));
            // File rules count as on when their Directory is non-null. Both file monitors receive
            // the same IncludingExistingFiles setting.
            if (triggerRules.FileMonitoring.LastModifiedDateChanges.Directory != null)
                monitorGroup.Add(new FileLastWriteTimeAbortConditionMonitor(
                    triggerRules.FileMonitoring.LastModifiedDateChanges.pathWithFileMask,
                    triggerRules.FileMonitoring.LastModifiedDateChanges.Directory,
                    triggerRules.FileMonitoring.LastModifiedDateChanges.FileMask,
                    triggerRules.FileMonitoring.IncludingExistingFiles,
                    triggerRules.FileMonitoring.LastModifiedDateChanges.TriggerData));
            if (triggerRules.FileMonitoring.ContainingText.Directory != null)
                monitorGroup.Add(new FileContentAbortConditionMonitor(
                    triggerRules.FileMonitoring.ContainingText.pathWithFileMask,
                    triggerRules.FileMonitoring.ContainingText.Directory,
                    triggerRules.FileMonitoring.ContainingText.FileMask,
                    triggerRules.FileMonitoring.IncludingExistingFiles,
                    triggerRules.FileMonitoring.ContainingText.TriggerData));
            // When no rule is enabled, the returned group has no monitors in it.
            return monitorGroup;
        }
    }
}
