/*
 * Locates a process from configured settings, watches it until it exits, an abort condition fires,
 * or a subscriber or file monitor asks to stop or kill it, and then records how it ended. Run
 * drives the sequence: it can write interim results to a file, uses a process locator to find the
 * target, and hands the process to MonitorProcess. MonitorProcess polls in a loop and tracks child
 * processes. Afterwards it runs optional stop steps that kill processes by name, read PIDs from a
 * batch file, and search processes by command line through WMI. Locator and abort-monitor events
 * are re-raised as this class's own events, so callers subscribe only here.
 */
using VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring;
using VALSALOR.Tools.ProcessMonitoring.Configuration;
using VALSALOR.Tools.ProcessMonitoring.ProcessLocation;
using VALSALOR.Tools.ProcessMonitoring.Results;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using NLog;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Management;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace VALSALOR.Tools.ProcessMonitoring
{
    /// <summary>
    /// MonitoredProcessInfo is set only when Run finds a process, so after a failed search it still
    /// points at the process from an earlier run, if any.
    /// </summary>
    public class ProcessMonitor : IProcessMonitor
    {
        /// <summary>
        /// Set by Run once the process is found and before monitoring starts, so a subscriber
        /// reading MonitoredProcessInfo from a monitoring event sees the current process.
        /// </summary>
        private Process MonitoredProcessInfo_lp;
        public Process MonitoredProcessInfo
        {
            get { return MonitoredProcessInfo_lp; }
        }

        /// <summary>
        /// Holds text lines from the abort-condition monitor describing its conditions. The whole
        /// list is replaced from GetMonitorConditionsInfo when monitoring starts and at most once a
        /// second during the loop, so a reader should use the list it got rather than expect one
        /// object to change.
        /// </summary>
        private List<String> MonitorConditionsInfo_lp;
        public List<String> MonitorConditionsInfo
        {
            get { return MonitorConditionsInfo_lp; }
        }

        public ProcessMonitor()
        {
            // Starts as an empty list so MonitorConditionsInfo is not null before any monitoring
            // begins.
            MonitorConditionsInfo_lp = new List<string>();
        }

        /// <summary>
        /// Returns the results of one locate-and-monitor cycle. If SaveResultsToFile_DPNE_p is
        /// non-empty, the file is written up to three times: waiting, running (only when a process
        /// is found), and final. When no process is found, a fresh result with EndType NONE
        /// replaces the waiting one, so the start time written earlier is absent from the final
        /// file. fileMonitor_p is passed by ref to the locator and to MonitorProcess.
        /// </summary>
        public ProcessMonitoringResults Run(MonitoringSettings monitoringSettings, ref IFileMonitor fileMonitor_p, string SaveResultsToFile_DPNE_p = "")
        {
            ProcessMonitoringResults processMonitoringResults = new ProcessMonitoringResults();

            // The results file is written first as waiting, then as running, so an external reader
            // can follow progress before monitoring ends. The final results replace them at the
            // end.
            if (!string.IsNullOrEmpty(SaveResultsToFile_DPNE_p))

            {
                // Records when waiting began; it is overwritten with the process's own start time
                // once the process is found.
                processMonitoringResults.StartTime = DateTime.Now;
                processMonitoringResults.EndType = ProcessEndType.WAITING_FOR_PROCESS_ID;
                processMonitoringResults.ToFile(SaveResultsToFile_DPNE_p);
            }

            IProcessSpecification processSpecification = new ProcessSpecificationFactory()
                                                              .GetProcessSpecification(monitoringSettings.ProcessSpecification);

            // 1) Find the process by the given process specification
            Process foundProcess = null;
            IProcessLocator processLocator = new ProcessLocator();

            // Subscribed before searching so the locator's wait and located notifications reach
            // this class's SearchingForProcess and ProcessLocated events during FindProcess.
            processLocator.WaitingForUpcomingProcess += new IProcessLocator.WaitingForUpcomingProcessEventHandler(ProcessLocatorWaitingForUpcomingProcess);
            processLocator.ProcessLocated += new IProcessLocator.ProcessLocatedEventHandler(ProcessLocatedForward);

            // TimeSpan.MinValue marks that no wait time is configured; the overload without a wait
            // time is used then, otherwise the configured wait is passed on.
            if (monitoringSettings.ProcessSpecification.waitForProcess == TimeSpan.MinValue)
            {
                foundProcess = processLocator.FindProcess(processSpecification, ref fileMonitor_p);
            }
            else
            {
                foundProcess = processLocator.FindProcess(processSpecification, monitoringSettings.ProcessSpecification.waitForProcess, ref fileMonitor_p);
            }

            // Ungregistrieren
            processLocator.WaitingForUpcomingProcess -= new IProcessLocator.WaitingForUpcomingProcessEventHandler(ProcessLocatorWaitingForUpcomingProcess);
            // Removing with a new delegate instance works because delegates with the same target
            // and method compare equal.
            processLocator.ProcessLocated -= new IProcessLocator.ProcessLocatedEventHandler(ProcessLocatedForward);

            // 2) Found process?
            if (foundProcess != null)
            {
                if (!string.IsNullOrEmpty(SaveResultsToFile_DPNE_p))
                {
                    processMonitoringResults.StartTime = foundProcess.StartTime;
                    processMonitoringResults.ProcessInfo = string.Format("ProcessName:{0}, Id:{1}", foundProcess.ProcessName, foundProcess.Id.ToString());
                    processMonitoringResults.EndType = ProcessEndType.PROCESS_RUNNING;
                    processMonitoringResults.ToFile(SaveResultsToFile_DPNE_p);
                }

                MonitoredProcessInfo_lp = foundProcess;

                // 2.b) Yes -> monitor
                processMonitoringResults = MonitorProcess(foundProcess, monitoringSettings, ref fileMonitor_p);
            }
            else
            {
                processMonitoringResults = new ProcessMonitoringResults();
                processMonitoringResults.EndType = ProcessEndType.NONE;
            }

            if (!string.IsNullOrEmpty(SaveResultsToFile_DPNE_p))
                processMonitoringResults.ToFile(SaveResultsToFile_DPNE_p);
            return processMonitoringResults;
        }

        /// <summary>
        /// Polls the process until one of the loop's exit conditions holds, then works out the end
        /// type, exit code and kill results. cmmStopMethodSkip_p is true only for the nested call
        /// made by the CMM stop step. It turns off both the kill-by-name step and the CMM stop
        /// step, so recursion goes at most one level deep. The abort-condition monitor is disposed
        /// when this method returns, including on the early return after the nested pass.
        /// </summary>
        private ProcessMonitoringResults MonitorProcess(Process processToMonitor,
                                                        MonitoringSettings monitoringSettings,
                                                        ref IFileMonitor fileMonitor_p,
                                                        bool cmmStopMethodSkip_p = false)
        {
            ProcessMonitoringResults processMonitoringResults = new ProcessMonitoringResults();
            // Maps each child PID seen during the loop to its start time. It is filled every five
            // seconds and passed at the end to KillChildProcessesIfStillRunning together with the
            // configured wait seconds.
            Dictionary<int, DateTime> ChildProcessesStartTime_dict = new Dictionary<int, DateTime>();

            // Set from the process before the loop; ProcessInfo and StartTime keep these values
            // even when a nested pass supplies the other result fields.
            processMonitoringResults.ProcessInfo = string.Format("ProcessName:{0}, Id:{1}", processToMonitor.ProcessName, processToMonitor.Id.ToString());
            processMonitoringResults.StartTime = processToMonitor.StartTime;

            // Create an instance of an Abort Condition Monitor
            using (IAbortConditionMonitor abortConditionMonitor = new AbortConditionMonitorFactory()
                                                            .GetAbortConditionMonitor(processToMonitor,
                                                                                      monitoringSettings.TerminationTriggerRules))
            {

                // The forwarders are subscribed before StartMonitoringAsync so the started and
                // triggered events raised by the monitor reach this class's subscribers.
                abortConditionMonitor.ProcessMonitoringStarted += new IAbortConditionMonitor.ProcessMonitoringStartedEventHandler(ProcessMonitoringStartedForward);
                abortConditionMonitor.AbortConditionMonitorTriggered += new IAbortConditionMonitor.AbortConditionMonitorTriggeredEventHandler(AbortConditionMonitorTriggeredForward);

                MonitorConditionsInfo_lp = abortConditionMonitor.GetMonitorConditionsInfo();
                abortConditionMonitor.StartMonitoringAsync();

                // MinValue makes the first one-second check true at once, so the condition text is
                // refreshed on the first pass.
                DateTime dtLastMonitorConditionInfo = DateTime.MinValue;
                // Because this starts at now, the first child scan runs as soon as the clock has
                // moved past it, and after that every five seconds.
                DateTime childProcessesTimeOutEnd = DateTime.Now;
                // One args object is reused for every pass, so a flag set by a
                // ProcessMonitoringLoop subscriber or by the file monitor stays set and ends the
                // loop at the next condition check.
                ProcessMonitoringLoopEventArgs loopArgs = new ProcessMonitoringLoopEventArgs();

                // Loop until the abort monitor is gone
                do
                {
                    // Get all childProcesses
                    if (monitoringSettings.killChildProcesses &
                        processToMonitor != null &
                        DateTime.Compare(childProcessesTimeOutEnd, DateTime.Now) < 0)
                    {
                        // every five seconds try to find new childProcesses

                        try
                        {
                            // Children are only recorded while the loop runs, so a child that
                            // starts and ends between two scans five seconds apart is never
                            // recorded.
                            IList<Process> childrenProcesses = ProcessExtensions.GetProcessTree(processToMonitor);
                            foreach (Process childProcess in childrenProcesses)
                            {
                                if (childProcess != processToMonitor)
                                {
                                    // The first start time seen for a PID is kept; later scans do
                                    // not overwrite it.
                                    if (!ChildProcessesStartTime_dict.ContainsKey(childProcess.Id))
                                    {
                                        // A child whose start time cannot be read is skipped, not the rest.
                                        try
                                        {
                                            ChildProcessesStartTime_dict.Add(childProcess.Id, childProcess.StartTime);
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                        }
                        // Reset after the try block, so a failed scan also waits five seconds
                        // before the next attempt.
                        childProcessesTimeOutEnd = DateTime.Now.AddSeconds(5);
                    }


                    // Every second update this information
                    if (DateTime.Compare(DateTime.Now, dtLastMonitorConditionInfo.AddSeconds(1)) > 0)
                    {
                        // Refreshed at most once a second, so MonitorConditionsInfo can lag the
                        // monitor by up to a second.
                        MonitorConditionsInfo_lp = abortConditionMonitor.GetMonitorConditionsInfo();
                        dtLastMonitorConditionInfo = DateTime.Now;
                    }

                    // Wait a little
                    Thread.Sleep(10);

                    // Copying the delegate before the null check keeps a concurrent unsubscribe
                    // from leaving null between the check and the call.
                    var handler = ProcessMonitoringLoop;
                    if (handler != null)
                    {
                        handler(this, loopArgs);
                    }

                    // When the file monitor sets StopProcessMonitoring, this becomes a kill
                    // request, which is handled after the loop like a triggered abort condition.
                    if (fileMonitor_p != null)
                    {
                        // Kill process if IO Scan finished
                        if (fileMonitor_p.StopProcessMonitoring)
                        {
                            loopArgs.KillMonitoredProcess = true;
                        }
                    }
                }
                // The condition is checked after each pass, so the body runs at least once even
                // for a process that has already exited. After the loop, HasExited is checked
                // before the abort and kill flags, so a process that exits just as a condition
                // fires counts as ended by itself.
                while (// Wait until the process has terminated
                       (!processToMonitor.HasExited)
                       // or the Abort Monitor has been triggered
                       && (!abortConditionMonitor.AbortConditionTriggered)
                       // the monitoring has not been canceled
                       && (!loopArgs.CancelMonitoring)
                       // the process has not been marked as to be killed
                       && (!loopArgs.KillMonitoredProcess)
                      );

                ///////////////////////////////////////////////////////////////////////////////////////////////////////
                // Stop Solid Works if configured
                ///////////////////////////////////////////////////////////////////////////////////////////////////////

                if (monitoringSettings.CMMStopSolidWorksOnEnd & !cmmStopMethodSkip_p)
                {
                    // Runs whatever ended the loop and before the exit check. Every process with
                    // the name passed to GetProcessesByName is killed, not only ones started by
                    // the monitored process, and each kill result is appended on its own line.
                    Console.WriteLine("");
                    Console.WriteLine("Stop Solid Works Process");
                    Process[] solidWorksProcesses = Process.GetProcessesByName("SLDWORKS");
                    if (solidWorksProcesses != null && solidWorksProcesses.Length > 0)
                    {
                        foreach (Process sldworksProcess in solidWorksProcesses)
                        {
                            Process processToKill = sldworksProcess;
                            if (!string.IsNullOrEmpty(processMonitoringResults.KillProcessResult))
                            {
                                processMonitoringResults.KillProcessResult += "\r\n" + ProcessExtensions.KillProcess(ref processToKill);
                            }
                            else
                            {
                                processMonitoringResults.KillProcessResult = ProcessExtensions.KillProcess(ref processToKill);
                            }
                        }
                    }
                }

                ///////////////////////////////////////////////////////////////////////////////////////////////////////
                // Use CMM Stop Method if configured
                ///////////////////////////////////////////////////////////////////////////////////////////////////////
                if (monitoringSettings.UseCMMStopMethod & !cmmStopMethodSkip_p)
                {
                    Console.WriteLine("");
                    Console.WriteLine("Use CMM Stop Method");
                    // The log from CheckCMMProcesses goes into CMMProcessResult and to the
                    // console. If the monitored process is still alive afterwards, a second pass
                    // watches it with a 15-minute runtime limit. That pass's end data replace this
                    // pass's, while ProcessInfo, StartTime and CMMProcessResult stay from this
                    // pass.
                    processMonitoringResults.CMMProcessResult = CheckCMMProcesses(monitoringSettings.CMMStopBatFile);
                    Console.WriteLine(processMonitoringResults.CMMProcessResult);
                    if (!processToMonitor.HasExited)
                    {
                        Console.WriteLine("java process has not exited, wait 15 minutes for exit");
                        // This overwrites the caller's settings object for the second pass; the
                        // caller's limit is set back after it.
                        TimeSpan runtimeLimit = monitoringSettings.TerminationTriggerRules.runtimeLimit;
                        monitoringSettings.TerminationTriggerRules.runtimeLimit = new TimeSpan(0, 15, 0);
                        // With cmmStopMethodSkip_p true, the nested pass does not repeat the
                        // kill-by-name and CMM stop steps. It builds its own abort-condition
                        // monitor from the temporarily changed rules.
                        ProcessMonitoringResults processMonitoringResultsCMMStopMethod = MonitorProcess(processToMonitor, monitoringSettings, ref fileMonitor_p, cmmStopMethodSkip_p: true);
                        monitoringSettings.TerminationTriggerRules.runtimeLimit = runtimeLimit;

                        // EndType, ExitCode, EndTime and TerminateReason come from the nested
                        // pass. Its KillProcessResult is appended after this pass's text with a
                        // CRLF between them, or used alone when this pass has no kill text.
                        processMonitoringResults.EndType = processMonitoringResultsCMMStopMethod.EndType;
                        processMonitoringResults.ExitCode = processMonitoringResultsCMMStopMethod.ExitCode;
                        processMonitoringResults.EndTime = processMonitoringResultsCMMStopMethod.EndTime;
                        if (!string.IsNullOrEmpty(processMonitoringResults.KillProcessResult))
                        {
                            processMonitoringResults.KillProcessResult += "\r\n" + processMonitoringResultsCMMStopMethod.KillProcessResult;
                        }
                        else
                        {
                            processMonitoringResults.KillProcessResult = processMonitoringResultsCMMStopMethod.KillProcessResult;
                        }

                        processMonitoringResults.TerminateReason = processMonitoringResultsCMMStopMethod.TerminateReason;

                        Console.WriteLine(string.Format("java process end type: {0}", processMonitoringResults.EndType));
                        return processMonitoringResults;

                    }
                }

                ///////////////////////////////////////////////////////////////////////////////////////////////////////
                // Process still has exited, or killing is done
                ///////////////////////////////////////////////////////////////////////////////////////////////////////

                if (processToMonitor.HasExited)
                {
                    // Reached when the process exited during the loop or during the stop steps
                    // above.
                    processMonitoringResults.EndType = ProcessEndType.PROCESS_ENDED_BY_ITSELF;

                    try
                    {
                        processMonitoringResults.ExitCode = processToMonitor.ExitCode;
                    }
                    catch (Exception ex)
                    {
                        // Ignores exception that has been thrown sometimes, since I found no way to fix it.
                        processMonitoringResults.ExitCode = 0;
                    }
                    processMonitoringResults.EndTime = DateTime.Now;
                    try
                    {
                        // Gives the process up to 60 000 ms to finish exiting; any exception from
                        // the wait is ignored.
                        processToMonitor.WaitForExit(1000 * 60); // wait max one minute
                    }
                    catch (Exception ex)
                    {
                    }

                    // Ending the process by PID even after HasExited also covers the case where
                    // the PID still resolves. When the process is gone, GetProcessById throws and
                    // nothing is recorded. A process that took over the PID has another start
                    // time and is left alone.
                    try
                    {
                        Process monitoredProcess = Process.GetProcessById(processToMonitor.Id);
                        if (monitoredProcess != null && monitoredProcess.StartTime == processMonitoringResults.StartTime)
                        {
                            processMonitoringResults.KillProcessResult = ProcessExtensions.KillProcess(ref monitoredProcess);
                        }
                    }
                    catch (Exception ex)
                    {
                    }

                    // Recorded children can outlive the parent, so they are handled even when the
                    // parent ended by itself.
                    if (monitoringSettings.killChildProcesses)
                    {
                        processMonitoringResults.KillProcessResult += ProcessExtensions.KillChildProcessesIfStillRunning(ChildProcessesStartTime_dict, monitoringSettings.childProcessesWaitForEndTimeSec);
                    }
                    // When the file monitor carries a TCServerID, the matching server process is
                    // also killed, both here and after a condition kill.
                    if (fileMonitor_p != null)
                    {
                        if (!string.IsNullOrEmpty(fileMonitor_p.TCServerID))
                        {
                            processMonitoringResults.KillProcessResult += KillTCServerProcess(fileMonitor_p.TCServerID);
                        }
                    }
                }
                else
                {
                    ///////////////////////////////////////////////////////////////////////////////////////////////////////
                    // Kill process due to condition
                    ///////////////////////////////////////////////////////////////////////////////////////////////////////

                    if (abortConditionMonitor.AbortConditionTriggered | loopArgs.KillMonitoredProcess)
                    {
                        // Entered for a triggered abort condition or a kill request from a loop
                        // subscriber or the file monitor. Reaching neither means the loop ended
                        // through CancelMonitoring.
                        var handler = KillingProcess;
                        if (handler != null)
                        {

                            // The event fires before any kill and also in simulate mode, so
                            // subscribers learn of the termination whether or not it is carried
                            // out.
                            KillingProcessEventArgs killingProcessEventArgs = new KillingProcessEventArgs(processToMonitor,
                                                                          monitoringSettings.killChildProcesses,
                                                                          monitoringSettings.simulateProcessTermination);


                            handler(this, killingProcessEventArgs);
                        }


                        // In simulate mode nothing is killed, yet EndType below is still set to
                        // PROCESS_ENDED_BY_CONDITION.
                        if (!monitoringSettings.simulateProcessTermination)
                        {
                            // Without child killing, only the process itself is killed. With it,
                            // KillProcessTree gets the process and the configured wait seconds.
                            if (!monitoringSettings.killChildProcesses)
                            {
                                if (!string.IsNullOrEmpty(processMonitoringResults.KillProcessResult))
                                {
                                    processMonitoringResults.KillProcessResult += "\r\n" + ProcessExtensions.KillProcess(ref processToMonitor);
                                }
                                else
                                {
                                    processMonitoringResults.KillProcessResult = ProcessExtensions.KillProcess(ref processToMonitor);
                                }
                            }
                            else
                            {
                                if (!string.IsNullOrEmpty(processMonitoringResults.KillProcessResult))
                                {
                                    processMonitoringResults.KillProcessResult += "\r\n" + ProcessExtensions.KillProcessTree(processToMonitor,
                                                                                                   monitoringSettings.childProcessesWaitForEndTimeSec);
                                }
                                else
                                {
                                    processMonitoringResults.KillProcessResult = ProcessExtensions.KillProcessTree(processToMonitor,
                                                                                                  monitoringSettings.childProcessesWaitForEndTimeSec);
                                }
                            }
                        }

                        // TerminateReason is taken from the abort-condition monitor even when the
                        // end was requested through KillMonitoredProcess.
                        processMonitoringResults.EndType = ProcessEndType.PROCESS_ENDED_BY_CONDITION;
                        processMonitoringResults.EndTime = DateTime.Now;
                        processMonitoringResults.TerminateReason = abortConditionMonitor.AbortReason;


                        // The recorded child PIDs are handled after the main kill, as they are
                        // after a self-ended process.
                        if (monitoringSettings.killChildProcesses)
                        {
                            processMonitoringResults.KillProcessResult += ProcessExtensions.KillChildProcessesIfStillRunning(ChildProcessesStartTime_dict,
                                                                                                monitoringSettings.childProcessesWaitForEndTimeSec);
                        }
                        if (fileMonitor_p != null)
                        {
                            if (!string.IsNullOrEmpty(fileMonitor_p.TCServerID))
                            {
                                processMonitoringResults.KillProcessResult += KillTCServerProcess(fileMonitor_p.TCServerID);
                            }
                        }
                    }
                    else
                    {
                        // The process is left running; this is the result when monitoring was
                        // cancelled.
                        processMonitoringResults.EndType = ProcessEndType.PROCESS_STILL_RUNNING;
                        processMonitoringResults.EndTime = DateTime.Now;
                        processMonitoringResults.TerminateReason = "none - process is still running";
                    }

                }
            }

            return processMonitoringResults;
        }

        /// <summary>
        /// Finds the server process whose command line contains TCServerID_p and kills it. Returns
        /// the kill text, or a message saying why nothing was killed.
        /// </summary>
        private string KillTCServerProcess(string TCServerID_p)
        {
            string resultStr = "";

            // The search key is wrapped in asterisks to get a contains-match; for example, ID abc
            // becomes *abc*, which matches any command line holding ABC in any case. Characters in
            // TCServerID_p that have meaning in a Like pattern, such as ? or #, also act as
            // pattern characters.
            string tcServerProcessIDStr = GetProcessIdByNameAndCommandLine("tcserver.exe", string.Format("*{0}*", TCServerID_p));
            int tcServerProcessID = 0;
            if (!string.IsNullOrEmpty(tcServerProcessIDStr) && int.TryParse(tcServerProcessIDStr, out tcServerProcessID))
            {
                // tcServerProcess found, kill it
                try
                {
                    Process tcServerProcess = Process.GetProcessById(tcServerProcessID);

                    resultStr = ProcessExtensions.KillProcess(ref tcServerProcess);
                }
                catch (Exception ex)
                {
                    // A process that ends between the search and GetProcessById lands here, and
                    // the exception text is returned.
                    resultStr = string.Format("tcserver.exe process [{0}] not killed: {1}", tcServerProcessID, ex.Message);
                }
            }
            else
            {
                // This message is returned only when no matching process was found or the PID
                // text did not parse.
                resultStr = string.Format("tcserver.exe process not found with command line argument [*{0}*] (tcServerProcessIDStr[{1}])", TCServerID_p, tcServerProcessIDStr);
            }

            return resultStr;
        }

        /// <summary>
        /// Runs a WMI query for processes with the given name. Returns the Handle of the first one
        /// whose command line matches the Like pattern, or an empty string when none matches.
        /// Matching ignores case in effect, because both sides are upper-cased before a binary
        /// Like.
        /// </summary>
        private string GetProcessIdByNameAndCommandLine(string processName_p, string processCommandLineSearchKey_p)
        {
            // Backslashes and single quotes are escaped so the name stays inside the quoted WQL
            // string literal; a null name becomes an empty one.
            string escapedProcessName = (processName_p ?? "").Replace("\\", "\\\\").Replace("'", "\\'");
            string query = string.Format("SELECT * FROM Win32_Process WHERE Name='{0}'", escapedProcessName);

            // Each ManagementObject is disposed as the loop leaves it, also on the early return
            // from inside the loop.
            using (ManagementObjectSearcher mosGet = new ManagementObjectSearcher(query))
            using (ManagementObjectCollection mos = mosGet.Get())
            foreach (ManagementObject mo in mos)
            using (mo)
            {
                try
                {
                    // A process whose command line cannot be read gives null here and is skipped.
                    // A failure reading one object skips only that object rather than ending the
                    // search.
                    var commandLine = mo["CommandLine"];
                    if (commandLine != null && LikeOperator.LikeString(commandLine.ToString().ToUpper(), processCommandLineSearchKey_p.ToUpper(), CompareMethod.Binary))
                    {
                        // Win32_Process exposes the process ID as Handle, as a string, which the
                        // caller parses into an int.
                        return mo["Handle"].ToString();
                    }
                }
                catch (Exception ex)
                {
                    // do nothing
                }
            }
            return "";
        }

        /// <summary>
        /// Reads PIDs from TASKKILL lines in the batch file and ends the process with the NXService
        /// PID. The batch file is read but not executed. Returns a log whose lines start with OK:,
        /// ERR: or EX:, or carry plain values.
        /// </summary>
        private string CheckCMMProcesses(string CMMStopBatFile_p)
        {
            int cmmPID = 0;
            int NXServicePID = 0;
            int XCADServicePID = 0;
            string stringToCapture = "";
            // The lazy prefix makes the group start at the first digit, or at a minus sign
            // followed by a digit. For example, TASKKILL /F /PID 4120 CMM captures 4120. A decimal
            // value such as 12.5 is captured whole, but int.TryParse then fails and gives 0.
            string searchForNumberRegEx = ".*?(?<PID>-?[0-9]+[\\.,]?[0-9]*).*";
            StringBuilder sbLog = new StringBuilder();

            // A wildcard path is resolved to the first matching file. A path without wildcards, or
            // whose wildcards match nothing, is checked with File.Exists as given.
            if (FileMonitor.ContainsWildcards(CMMStopBatFile_p) &&
                FileMonitor.WildcardFileExists(CMMStopBatFile_p))
            {
                CMMStopBatFile_p = FileMonitor.GetFirstMatchingFile(CMMStopBatFile_p, DateTime.MinValue);
            }

            if (File.Exists(CMMStopBatFile_p))
            {
                sbLog.AppendLine(string.Format("OK: CMM Stop bat file found [{0}]", CMMStopBatFile_p));
                // Find PIDs
                try
                {
                    var lines = File.ReadAllLines(CMMStopBatFile_p);
                    for (int i = 0; i < lines.Length; i++)
                    {
                        // Upper-casing the trimmed line makes the TASKKILL and name checks ignore
                        // case.
                        stringToCapture = lines[i].Trim().ToUpper();

                        // Each matching line overwrites the PID, so when several lines match, the
                        // last one wins; a failed parse also resets the PID to 0.
                        if (stringToCapture.StartsWith("TASKKILL") &
                            stringToCapture.EndsWith(" CMM") &
                            Regex.IsMatch(stringToCapture, searchForNumberRegEx))
                        {

                            int.TryParse(Regex.Match(stringToCapture, searchForNumberRegEx).Groups["PID"].Value, out cmmPID);
                            sbLog.AppendLine(string.Format("CMM Process ID: {0}", cmmPID));
                        }

                        if (stringToCapture.StartsWith("TASKKILL") &
                            stringToCapture.Contains(" NXSERVICE") &
                            Regex.IsMatch(stringToCapture, searchForNumberRegEx))
                        {
                            int.TryParse(Regex.Match(stringToCapture, searchForNumberRegEx).Groups["PID"].Value, out NXServicePID);
                            sbLog.AppendLine(string.Format("NXService Process ID: {0}", NXServicePID));
                        }

                        if (stringToCapture.StartsWith("TASKKILL") &
                            stringToCapture.Contains(" XCADSERVICE") &
                            Regex.IsMatch(stringToCapture, searchForNumberRegEx))
                        {
                            int.TryParse(Regex.Match(stringToCapture, searchForNumberRegEx).Groups["PID"].Value, out XCADServicePID);
                            sbLog.AppendLine(string.Format("XCADService Process ID: {0}", XCADServicePID));
                        }
                    }

                    // A PID of 0 means no matching line or no number that parsed, so no kill is
                    // attempted.
                    if (NXServicePID != 0)
                    {
                        // End NXService
                        Process processNXService = null;
                        try
                        {
                            // GetProcessById throws ArgumentException when no process has that ID,
                            // and the first catch turns this into an ERR line.
                            processNXService = Process.GetProcessById(NXServicePID);
                            if (processNXService != null)
                            {
                                sbLog.AppendLine(string.Format("OK: NXService process with id {0} found", NXServicePID));
                                sbLog.AppendLine(ProcessExtensions.KillProcess(ref processNXService));
                            }
                            else
                            {
                                sbLog.AppendLine(string.Format("ERR: NXService process with id {0} not found", NXServicePID));
                            }
                        }
                        catch (ArgumentException ex)
                        {
                            // Process already gone, cannot be killed
                            sbLog.AppendLine(string.Format("ERR: {0}", ex.Message));
                        }
                        catch (Exception ex)
                        {
                            sbLog.AppendLine("ERR: on killing NXService process");
                            sbLog.AppendLine(String.Format("EX: {0}", ex.Message));
                            if (!String.IsNullOrEmpty(ex.StackTrace))
                            {
                                sbLog.AppendLine(String.Format("{0}", ex.StackTrace));
                            }

                        }

                    }


                }
                catch (Exception ex)
                {
                    // Errors while reading the file or ending the process are logged with message
                    // and stack trace rather than thrown to the caller.
                    sbLog.AppendLine("ERR: on reading CMM Stop bat file");
                    sbLog.AppendLine(String.Format("EX: {0}", ex.Message));
                    if (!String.IsNullOrEmpty(ex.StackTrace))
                    {
                        sbLog.AppendLine(String.Format("{0}", ex.StackTrace));
                    }
                }
            }
            else
            {
                sbLog.AppendLine(string.Format("ERR: CMM Stop bat file NOT found [{0}]", CMMStopBatFile_p));
            }

            return sbLog.ToString();
        }

        ///////////////////////////////////////////////////////////////////////////
        public event IProcessMonitor.SearchingForProcessEventHandler SearchingForProcess;
        public event IProcessMonitor.ProcessLocatedEventHandler ProcessLocated;
        public event IProcessMonitor.ProcessMonitoringStartedEventHandler ProcessMonitoringStarted;
        public event IProcessMonitor.ProcessMonitoringLoopEventHandler ProcessMonitoringLoop;
        public event IProcessMonitor.AbortConditionMonitorTriggeredEventHandler AbortConditionMonitorTriggered;
        public event IProcessMonitor.KillingProcessEventHandler KillingProcess;

        /// <summary>
        /// Re-raises the locator's wait notification as SearchingForProcess, carrying over only the
        /// wait time.
        /// </summary>
        public void ProcessLocatorWaitingForUpcomingProcess(object sender, WaitingForUpcomingProcessEventArgs e)
        {
            var handler = SearchingForProcess;
            if (handler != null)
            {
                handler(sender, new SearchingForProcessEventArgs(e.WaitTime));
            }
        }

        /// <summary>
        /// Passes the locator's sender and args through unchanged.
        /// </summary>
        public void ProcessLocatedForward(object sender, ProcessLocatedEventArgs e)
        {
            var handler = ProcessLocated;
            if (handler != null)
            {
                handler(sender, e);
            }
        }

        /// <summary>
        /// Unlike the other forwarders, this one passes this monitor as the sender instead of the
        /// original sender.
        /// </summary>
        public void ProcessMonitoringStartedForward(object sender, ProcessMonitoringStartedEventArgs e)
        {
            var handler = ProcessMonitoringStarted;
            if (handler != null)
            {
                handler(this, e);
            }

        }

        /// <summary>
        /// Passes the abort-condition monitor's sender and args through unchanged.
        /// </summary>
        public void AbortConditionMonitorTriggeredForward(object sender, AbortConditionMonitorTriggeredEventArgs e)
        {
            var handler = AbortConditionMonitorTriggered;
            if (handler != null)
            {
                handler(sender, e);
            }

        }

    }
}
