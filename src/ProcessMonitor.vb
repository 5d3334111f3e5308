' Finds a process described by the monitoring settings, watches it until it exits, an abort rule
' fires or a caller stops it, and then ends it and related processes while building a result. Run
' locates the process through a process locator, optionally writes interim and final results to a
' file, and hands the found process to MonitorProcess. MonitorProcess polls in a loop while an
' abort-condition monitor runs alongside, and it records child processes. Afterwards, as the
' settings and file monitor ask, it kills the process, its children, processes named SLDWORKS, an
' NXService process named in a stop batch file or a tcserver.exe process. Events from the locator
' and the abort monitor are re-raised through this class's own events, and the two fields hold
' state that callers read through properties during a run.
Imports VALSALOR.Tools.ProcessMonitoring.Results
Imports VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.ProcessLocation

Namespace VALSALOR.Tools.ProcessMonitoring

    Public Class ProcessMonitor
        Implements IProcessMonitor

#Region "Fields"

        ''' <summary>
        ''' Set just before monitoring starts, so ProcessMonitoringLoop handlers can read it. It is
        ''' Nothing until a process is found, and Run does not clear it when a later search finds
        ''' none.
        ''' </summary>
        Private MonitoredProcessInfo_lp As Process
        ''' <summary>
        ''' Starts empty. It is replaced by the abort monitor's condition list when monitoring
        ''' starts and then at most once a second during the loop, so the property returns whatever
        ''' list was last assigned.
        ''' </summary>
        Private MonitorConditionsInfo_lp As New List(Of String)

#End Region

#Region "Methods"

        ''' <summary>
        ''' Results go to SaveResultsToFile_DPNE_p only when it is non-empty; with an empty path the
        ''' result is only returned. The file may be written up to three times: Incomplete before
        ''' the search, StartBuildingDxf once the process is found, and the final result at the end,
        ''' each write replacing the last.
        ''' </summary>
        Public Function Run(monitoringSettings As MonitoringSettings,
                            ByRef fileMonitor_p As IFileMonitor,
                            Optional SaveResultsToFile_DPNE_p As String = "") As ProcessMonitoringResults Implements IProcessMonitor.Run

            Dim result As New ProcessMonitoringResults()
            ' The results file is written with Incomplete before the search, so an interrupted run
            ' leaves a record. The final result replaces it at the end.
            If Not String.IsNullOrEmpty(SaveResultsToFile_DPNE_p) Then
                result.StartTime = System.DateTime.Now
                result.EndType = ProcessEndType.Incomplete
                result.ToFile(SaveResultsToFile_DPNE_p)
            End If

            Dim processFactory As IProcessSpecificationFactory = New ProcessSpecificationFactory
            ' The factory turns the settings' process specification into the object the locator
            ' matches against.
            Dim opt As IProcessSpecification = processFactory.GetProcessSpecification(monitoringSettings.ProcessSpecification)

            Dim processToMonitorInfo As Process = Nothing

            Dim pl As IProcessLocator = New ProcessLocator
            ' Handlers are attached only for the search and removed right after it, so locator
            ' events are re-raised through SearchingForProcess and ProcessLocated only while
            ' FindProcess runs.
            AddHandler pl.WaitingForUpcomingProcess, AddressOf ProcessLocatorWaitingForUpcomingProcess
            AddHandler pl.ProcessLocated, AddressOf ProcessLocatedForward

            ' TimeSpan.MinValue in waitForProcess selects the overload without a wait time; any
            ' other value is passed on as how long the locator may wait for the process to appear.
            If monitoringSettings.ProcessSpecification.waitForProcess = TimeSpan.MinValue Then
                processToMonitorInfo = pl.FindProcess(opt, fileMonitor_p)
            Else
                processToMonitorInfo = pl.FindProcess(opt, monitoringSettings.ProcessSpecification.waitForProcess, fileMonitor_p)
            End If

            RemoveHandler pl.WaitingForUpcomingProcess, AddressOf ProcessLocatorWaitingForUpcomingProcess
            RemoveHandler pl.ProcessLocated, AddressOf ProcessLocatedForward

            If processToMonitorInfo IsNot Nothing Then
                If Not String.IsNullOrEmpty(SaveResultsToFile_DPNE_p) Then
                    ' The interim record takes the start time from the found process, replacing
                    ' the clock time written before the search.
                    result.StartTime = processToMonitorInfo.StartTime
                    result.ProcessInfo = $"ProcessName:{processToMonitorInfo.ProcessName}, Id:{processToMonitorInfo.Id.ToString}"
                    result.EndType = ProcessEndType.StartBuildingDxf
                    result.ToFile(SaveResultsToFile_DPNE_p)
                End If

                MonitoredProcessInfo_lp = processToMonitorInfo
                ' MonitorProcess builds a fresh result, so StartTime and ProcessInfo written above
                ' are set again there rather than carried over.
                result = MonitorProcess(processToMonitorInfo, monitoringSettings, fileMonitor_p)
            Else
                ' A process that is not found gives a result with only EndType set; the StartTime
                ' of the interim record is not kept.
                result = New ProcessMonitoringResults With {
                    .EndType = ProcessEndType.ProcessNotFound
                }
            End If

            If Not String.IsNullOrEmpty(SaveResultsToFile_DPNE_p) Then result.ToFile(SaveResultsToFile_DPNE_p)
            Return result

        End Function

        Public ReadOnly Property MonitoredProcessInfo As Process Implements IProcessMonitor.MonitoredProcessInfo
            Get
                Return MonitoredProcessInfo_lp
            End Get
        End Property

        Public ReadOnly Property MonitorConditionsInfo() As List(Of String) Implements IProcessMonitor.MonitorConditionsInfo
            Get
                Return MonitorConditionsInfo_lp
            End Get
        End Property

        ''' <summary>
        ''' cmmStopMethodSkip_p is True only for the second pass that this method starts on itself
        ''' after the CMM stop method, which keeps SLDWORKS killing and the CMM stop method from
        ''' running again in that pass. fileMonitor_p may be Nothing, and each use checks for that.
        ''' </summary>
        Private Function MonitorProcess(ByVal processToMonitor As Process, monitoringSettings As MonitoringSettings, ByRef fileMonitor_p As IFileMonitor, Optional cmmStopMethodSkip_p As Boolean = False) As ProcessMonitoringResults

            Dim result As New ProcessMonitoringResults
            ' Maps each child process id seen during monitoring to its start time, so
            ' KillChildProcessesIfStillRunning gets the children known while the parent ran.
            Dim childProcessSysInfo As New Dictionary(Of Integer, DateTime)

            result.ProcessInfo = $"ProcessName:{processToMonitor.ProcessName}, Id:{processToMonitor.Id.ToString}"
            result.StartTime = processToMonitor.StartTime

            Dim amf As IAbortConditionMonitorFactory = New AbortConditionMonitorFactory
            ' The Using block disposes the abort monitor on every path out, including the early
            ' Return after the second pass.
            Using acm As IAbortConditionMonitor = amf.GetAbortConditionMonitor(processToMonitor, monitoringSettings.TerminationTriggerRules)

                AddHandler acm.ProcessMonitoringStarted, AddressOf ProcessMonitoringStartedForward
                AddHandler acm.AbortConditionMonitorTriggered, AddressOf AbortConditionMonitorTriggeredForward

                ' Read once before the loop so the property shows the conditions from the start,
                ' not only after the first refresh.
                MonitorConditionsInfo_lp = acm.GetMonitorConditionsInfo()

                ' Abort conditions are checked by the monitor alongside this loop; the loop only
                ' reads AbortConditionTriggered.
                acm.StartMonitoringAsync()

                ' DateTime.MinValue makes the first loop pass refresh the condition info at once;
                ' later refreshes come when more than one second has gone by.
                Dim lastRefreshMonitorConditionsInfo As DateTime = DateTime.MinValue

                ' The same args object is raised on every pass, so a handler that sets
                ' CancelMonitoring or KillMonitoredProcess ends the loop after that pass, and the
                ' flag stays set.
                Dim e As New ProcessMonitoringLoopEventArgs
                ' Starting at the current time makes the first child scan run as soon as the clock
                ' has moved past it; after each scan the next one is due five seconds later.
                Dim refreshChildProcessSysInfo As DateTime = Date.Now

                Do
                    If monitoringSettings.killChildProcesses Then
                        If processToMonitor IsNot Nothing AndAlso refreshChildProcessSysInfo < Date.Now Then
                            Try
                                ' Walks the tree of the monitored process, skipping the process
                                ' itself and adding only ids not seen before, so the first start
                                ' time recorded for an id is kept. If building the tree fails, the
                                ' whole scan is dropped and retried five seconds later.
                                Dim processTree = ProcessExtensions.GetProcessTree(processToMonitor)
                                For Each childProcess In processTree
                                    If childProcess IsNot processToMonitor Then
                                        If Not childProcessSysInfo.ContainsKey(childProcess.Id) Then
                                            'new child process found
                                            ' A child whose start time cannot be read is skipped, not the rest.
                                            Try
                                                childProcessSysInfo.Add(childProcess.Id, childProcess.StartTime)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                                'dont do anything
                            End Try
                            refreshChildProcessSysInfo = DateTime.Now.AddSeconds(5)
                        End If
                    End If

                    If Date.Now > lastRefreshMonitorConditionsInfo.AddSeconds(1) Then
                        MonitorConditionsInfo_lp = acm.GetMonitorConditionsInfo()
                        lastRefreshMonitorConditionsInfo = DateTime.Now
                    End If

                    ' The 10 ms sleep keeps the loop from spinning, so one pass takes at least
                    ' that long.
                    System.Threading.Thread.Sleep(10)
                    RaiseEvent ProcessMonitoringLoop(Me, e)
                    ' A stop request from the file monitor becomes a kill request, not a plain
                    ' cancel, so the process is ended after the loop.
                    If Not (fileMonitor_p Is Nothing) Then
                        If fileMonitor_p.StopProcessMonitoring Then
                            e.KillMonitoredProcess = True
                        End If
                    End If

                Loop Until processToMonitor.HasExited OrElse acm.AbortConditionTriggered OrElse e.CancelMonitoring OrElse e.KillMonitoredProcess

                ' Runs after the loop whatever ended it. Every process named SLDWORKS is killed,
                ' not only ones started by the monitored process, and the kill outputs are joined
                ' by line breaks.
                If monitoringSettings.CMMStopSolidWorksOnEnd And cmmStopMethodSkip_p = False Then
                    Console.WriteLine("")
                    Console.WriteLine("Stop Solid Works Process")
                    Dim swProcessList() As Process = Process.GetProcessesByName("SLDWORKS")
                    If Not (swProcessList Is Nothing) AndAlso swProcessList.Length > 0 Then
                        For Each swProcess As Process In swProcessList
                            If Not String.IsNullOrEmpty(result.KillProcessResult) Then
                                result.KillProcessResult &= vbCrLf & ProcessExtensions.KillProcess(swProcess)
                            Else
                                result.KillProcessResult = ProcessExtensions.KillProcess(swProcess)
                            End If
                        Next
                    End If
                End If

                ' If the monitored process is still alive after CheckCMMProcesses, a second pass
                ' waits for it under a 15-minute runtime limit. That pass supplies the end type,
                ' exit code, end time and terminate reason, while ProcessInfo, StartTime and
                ' CMMProcessResult stay from this pass. If the process has already exited, control
                ' falls through to the branches below.
                If monitoringSettings.UseCMMStopMethod And cmmStopMethodSkip_p = False Then
                    Console.WriteLine("")
                    Console.WriteLine("Use CMM Stop Method")
                    result.CMMProcessResult = CheckCMMProcesses(monitoringSettings.CMMStopBatFile)
                    Console.WriteLine(result.CMMProcessResult)
                    If Not processToMonitor.HasExited Then
                        Console.WriteLine("java process has not exited, wait 15 minutes for exit")
                        ' This changes runtimeLimit on the settings passed in, so the abort
                        ' monitor built for the second pass gets the 15-minute limit; the
                        ' caller's limit is set back after it.
                        Dim runtimeLimit As TimeSpan = monitoringSettings.TerminationTriggerRules.runtimeLimit
                        monitoringSettings.TerminationTriggerRules.runtimeLimit = New TimeSpan(0, 15, 0)
                        Dim res = MonitorProcess(processToMonitor, monitoringSettings, fileMonitor_p, True)
                        monitoringSettings.TerminationTriggerRules.runtimeLimit = runtimeLimit
                        result.EndType = res.EndType
                        result.ExitCode = res.ExitCode
                        result.EndTime = res.EndTime
                        ' Kill output from the second pass is appended after a line break to any
                        ' SLDWORKS kill output collected in this pass.
                        If Not String.IsNullOrEmpty(result.KillProcessResult) Then
                            result.KillProcessResult &= vbCrLf & res.KillProcessResult
                        Else
                            result.KillProcessResult = res.KillProcessResult
                        End If
                        result.TerminateReason = res.TerminateReason
                        Console.WriteLine("java process end type: " & result.EndType.ToString)
                        ' Returning here skips the end handling below for this pass, since the
                        ' second pass has already done it; the first abort monitor stays alive
                        ' until this Return leaves its Using block.
                        Return result
                    End If
                End If

                ' The branches are checked in order: an exited process counts as ProcessOK even if
                ' an abort rule fired at the same time, and a process still running after a plain
                ' cancel is left alone.
                If processToMonitor.HasExited Then
                    ' ProcessOK is set whatever the exit code is; the code is only recorded.
                    result.EndType = ProcessEndType.ProcessOK
                    Try
                        result.ExitCode = processToMonitor.ExitCode
                    Catch ex As Exception
                        'no access to external exit code
                        result.ExitCode = 0
                    End Try
                    result.EndTime = DateTime.Now
                    Try
                        ' Waits up to 60 seconds for the exit to complete; a failure or time-out
                        ' is ignored and the cleanup below goes on.
                        processToMonitor.WaitForExit(60000)
                    Catch ex As Exception
                        'proceed after time-out
                    End Try
                    Try
                        ' GetProcessById throws if no process with this Id runs any more, and that
                        ' is ignored. A process that took over the Id has another start time and
                        ' is left alone.
                        Dim killProcessByID = Process.GetProcessById(processToMonitor.Id)
                        ' result.StartTime was read from this process at the start of
                        ' MonitorProcess, so the comparison holds only for the same process.
                        If Not (killProcessByID Is Nothing) AndAlso killProcessByID.StartTime = result.StartTime Then
                            result.KillProcessResult = ProcessExtensions.KillProcess(killProcessByID)
                        End If
                    Catch ex As Exception
                    End Try
                    If monitoringSettings.killChildProcesses Then
                        ' Child kill output is appended directly, with no separator, after any
                        ' kill result above.
                        result.KillProcessResult &= ProcessExtensions.KillChildProcessesIfStillRunning(childProcessSysInfo,
                                                                                                       monitoringSettings.childProcessesWaitForEndTimeSec)
                    End If

                    ' A tcserver.exe process is looked for only when the file monitor reports a
                    ' TCServerID.
                    If Not (fileMonitor_p Is Nothing) AndAlso Not String.IsNullOrEmpty(fileMonitor_p.TCServerID) Then
                        result.KillProcessResult &= KillTCServerProcess(fileMonitor_p.TCServerID)
                    End If
                ElseIf acm.AbortConditionTriggered OrElse e.KillMonitoredProcess Then
                    ' Raised before anything is killed, with the child-killing and simulation
                    ' settings, so listeners learn what is about to happen.
                    RaiseEvent KillingProcess(Me, New KillingProcessEventArgs(processToMonitor, monitoringSettings.killChildProcesses, monitoringSettings.simulateProcessTermination))

                    ' With simulateProcessTermination nothing is killed here, yet the result still
                    ' reports KillProcess, the end time and the abort reason.
                    If Not monitoringSettings.simulateProcessTermination Then
                        ' Without child killing only the process itself is killed; with it the
                        ' whole tree is killed using childProcessesWaitForEndTimeSec. Either
                        ' output is appended after a line break when SLDWORKS kill output is
                        ' already there.
                        If Not monitoringSettings.killChildProcesses Then
                            If Not String.IsNullOrEmpty(result.KillProcessResult) Then
                                result.KillProcessResult &= vbCrLf & ProcessExtensions.KillProcess(processToMonitor)
                            Else
                                result.KillProcessResult = ProcessExtensions.KillProcess(processToMonitor)
                            End If
                        Else
                            If Not String.IsNullOrEmpty(result.KillProcessResult) Then
                                result.KillProcessResult &= vbCrLf & ProcessExtensions.KillProcessTree(processToMonitor, monitoringSettings.childProcessesWaitForEndTimeSec)
                            Else
                                result.KillProcessResult = ProcessExtensions.KillProcessTree(processToMonitor, monitoringSettings.childProcessesWaitForEndTimeSec)
                            End If
                        End If
                    End If

                    result.EndType = ProcessEndType.KillProcess
                    result.EndTime = DateTime.Now
                    ' AbortReason is read even when the kill came from a loop handler or the file
                    ' monitor rather than from an abort rule.
                    result.TerminateReason = acm.AbortReason
                    If monitoringSettings.killChildProcesses Then
                        ' This call sits outside the simulateProcessTermination check, so it runs
                        ' in simulation mode too.
                        result.KillProcessResult &= ProcessExtensions.KillChildProcessesIfStillRunning(childProcessSysInfo,
                            monitoringSettings.childProcessesWaitForEndTimeSec)
                    End If
                    If Not (fileMonitor_p Is Nothing) AndAlso Not String.IsNullOrEmpty(fileMonitor_p.TCServerID) Then
                        result.KillProcessResult &= KillTCServerProcess(fileMonitor_p.TCServerID)
                    End If
                Else
                    ' Reached when the loop ended through CancelMonitoring with the process alive
                    ' and no abort; nothing is killed.
                    result.EndType = ProcessEndType.ProcessStillRunning
                    result.EndTime = DateTime.Now
                    result.TerminateReason = "none - process is still running"
                End If
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Finds tcserver.exe by a command line containing TCServerID_p and kills it, returning a
        ''' message either way. For an id ABC the pattern is *ABC*, which matches any command line
        ''' containing ABC in any letter case.
        ''' </summary>
        Private Function KillTCServerProcess(TCServerID_p As String) As String
            Dim result As String = ""
            Const TCSERVER_PROCESS_NAME As String = "tcserver.exe"

            Dim searchKey As String = $"*{TCServerID_p}*"
            Dim tcServerProcessIDStr = GetProcessIdByNameAndCommandLine(TCSERVER_PROCESS_NAME, searchKey)
            Dim tcServerProcessID As Integer = 0
            ' An empty string means no match was found; TryParse also turns away a Handle that is
            ' not a number.
            If Not String.IsNullOrEmpty(tcServerProcessIDStr) AndAlso Integer.TryParse(tcServerProcessIDStr, tcServerProcessID) Then
                Try
                    Dim tcServerProcess = Process.GetProcessById(tcServerProcessID)
                    result = ProcessExtensions.KillProcess(tcServerProcess)
                Catch ex As Exception
                    ' GetProcessById throws when the process has ended between the query and this
                    ' call, and the message then names the id.
                    result = $"tcserver.exe process [{tcServerProcessID}] not killed: {ex.Message}"
                End Try
            Else
                ' This message also covers a Handle that does not parse as an integer.
                result = $"tcserver.exe process not found with command line argument [*{TCServerID_p}*] (tcServerProcessIDStr[{tcServerProcessIDStr}])"
            End If
            Return result
        End Function

        ''' <summary>
        ''' Queries WMI's Win32_Process class by exact process name. It returns the Handle, which
        ''' WMI gives as the process id, of the first process whose command line matches the Like
        ''' pattern, and an empty string when none matches.
        ''' </summary>
        Private Function GetProcessIdByNameAndCommandLine(processName_p As String, processCommandLineSearchKey_p As String) As String
            Dim selectProcessQuery As String = $"SELECT * FROM Win32_Process WHERE Name='{processName_p}'"

            Dim searcher As New Management.ManagementObjectSearcher(selectProcessQuery)

            For Each proc As Management.ManagementObject In searcher.Get

                Try
                    ' CommandLine can be null for processes whose command line cannot be read;
                    ' such processes are skipped, as is any process that throws while being read.
                    Dim value = proc("CommandLine")
                    ' Both sides are upper-cased so the Like match ignores letter case.
                    If value IsNot Nothing AndAlso value.ToString.ToUpper Like processCommandLineSearchKey_p.ToUpper Then
                        Return proc("Handle").ToString
                    End If
                Catch ex As Exception

                End Try
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Reads the CMM stop batch file for taskkill lines, logs the process ids it finds and
        ''' kills the NXService process named there. Failures are caught and written into the
        ''' report, so it returns a multi-line text of OK, ERR and EX lines rather than throwing.
        ''' </summary>
        Private Function CheckCMMProcesses(CMMStopBatFile_p As String) As String
            Dim result As New Text.StringBuilder
            'search in bat-file for something like taskkill /pid 3576
            'to stop this java-process 

            If FileMonitor.ContainsWildcards(CMMStopBatFile_p) Then
                If FileMonitor.WildcardFileExists(CMMStopBatFile_p) Then
                    CMMStopBatFile_p = FileMonitor.GetFirstMatchingFile(CMMStopBatFile_p, Date.MinValue)
                End If
            End If
            If IO.File.Exists(CMMStopBatFile_p) Then
                result.AppendLine($"OK: CMM Stop bat file found [{CMMStopBatFile_p}]")
                Try
                    Dim cmmPid As Integer = 0
                    Dim xcadPid As Integer = 0
                    Dim NXServicePid As Integer = 0
                    ' The lazy prefix stops at the first digit run in the line, with an optional
                    ' minus sign and decimal part. For TASKKILL /F /PID 3576 /T CMM the group is
                    ' 3576; for 12.5, TryParse fails and sets the id to 0.
                    Dim pattern As String = ".*?(?<PID>-?[0-9]+[\.,]?[0-9]*).*"
                    For Each line In IO.File.ReadAllLines(CMMStopBatFile_p)
                        ' Trimming and upper-casing let the checks below match taskkill lines in
                        ' any letter case and with surrounding spaces.
                        line = line.Trim.ToUpper
                        ' A CMM line must end with " CMM", while NXService and XCADService lines
                        ' only need to contain the name. When several lines match, the last one
                        ' sets the id.
                        If line.StartsWith("TASKKILL") AndAlso line.EndsWith(" CMM") Then
                            If Text.RegularExpressions.Regex.IsMatch(line, pattern) Then
                                Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(line, pattern)
                                Integer.TryParse(match.Groups("PID").Value, cmmPid)
                                result.AppendLine($"CMM Process ID: {cmmPid}")
                            End If
                        End If

                        If line.StartsWith("TASKKILL") And line.Contains(" NXSERVICE") Then
                            If Text.RegularExpressions.Regex.IsMatch(line, pattern) Then
                                Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(line, pattern)
                                Integer.TryParse(match.Groups("PID").Value, NXServicePid)
                                result.AppendLine($"NXService Process ID: {NXServicePid}")
                            End If
                        End If
                        If line.StartsWith("TASKKILL") And line.Contains(" XCADSERVICE") Then
                            If Text.RegularExpressions.Regex.IsMatch(line, pattern) Then
                                Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(line, pattern)
                                Integer.TryParse(match.Groups("PID").Value, xcadPid)
                                result.AppendLine($"XCADService Process ID: {xcadPid}")
                            End If
                        End If


                    Next
                    ' An id of 0 means that no line matched or its number did not parse, so no
                    ' kill is tried.
                    If NXServicePid <> 0 Then
                        'stop NX service
                        Dim processNXService As Process = Nothing
                        Try
                            processNXService = Process.GetProcessById(NXServicePid)
                            If Not (processNXService Is Nothing) Then
                                result.AppendLine($"OK: NXService process with id {NXServicePid} found")
                                result.AppendLine(ProcessExtensions.KillProcess(processNXService))
                            Else
                                result.AppendLine($"ERR: NXService process with id {NXServicePid} not found")
                            End If
                        Catch argEx As ArgumentException
                            result.AppendLine($"ERR: {argEx.Message}")
                        Catch ex As Exception
                            result.AppendLine($"ERR: on killing NXService process")
                            result.AppendLine($"EX: {ex.Message}")
                            If Not String.IsNullOrEmpty(ex.StackTrace) Then
                                result.AppendLine($"{ex.StackTrace}")
                            End If
                        End Try
                    End If
                Catch ex As Exception
                    result.AppendLine($"ERR: on reading CMM Stop bat file")
                    result.AppendLine($"EX: {ex.Message}")
                    If Not String.IsNullOrEmpty(ex.StackTrace) Then
                        result.AppendLine($"{ex.StackTrace}")
                    End If
                End Try
            Else
                result.AppendLine($"ERR: CMM Stop bat file NOT found [{CMMStopBatFile_p}]")
            End If
            Return result.ToString
        End Function

#End Region

#Region "Events"

        Public Event SearchingForProcess(sender As Object, e As SearchingForProcessEventArgs) Implements IProcessMonitor.SearchingForProcess
        ''' <summary>
        ''' Turns the locator's wait notice into SearchingForProcess, passing on only the wait time
        ''' and keeping the locator as sender.
        ''' </summary>
        Public Sub ProcessLocatorWaitingForUpcomingProcess(sender As Object, e As WaitingForUpcomingProcessEventArgs)
            RaiseEvent SearchingForProcess(sender, New SearchingForProcessEventArgs(e.WaitTime))
        End Sub

        Public Event ProcessLocated(sender As Object, e As ProcessLocatedEventArgs) Implements IProcessMonitor.ProcessLocated
        Public Sub ProcessLocatedForward(sender As Object, e As ProcessLocatedEventArgs)
            RaiseEvent ProcessLocated(sender, e)
        End Sub

        Public Event ProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs) Implements IProcessMonitor.ProcessMonitoringStarted
        Public Sub ProcessMonitoringStartedForward(sender As Object, e As ProcessMonitoringStartedEventArgs)
            ' Unlike the other forwarders, this one raises with this monitor as sender instead of
            ' the abort monitor.
            RaiseEvent ProcessMonitoringStarted(Me, e)
        End Sub

        ''' <summary>
        ''' Raised on every pass of the monitoring loop with one shared args object; handlers stop
        ''' monitoring through its CancelMonitoring and KillMonitoredProcess flags.
        ''' </summary>
        Public Event ProcessMonitoringLoop(sender As Object, e As ProcessMonitoringLoopEventArgs) Implements IProcessMonitor.ProcessMonitoringLoop

        Public Event AbortConditionMonitorTriggered(sender As Object, e As AbortConditionMonitorTriggeredEventArgs) Implements IProcessMonitor.AbortConditionMonitorTriggered
        Public Sub AbortConditionMonitorTriggeredForward(sender As Object, e As AbortConditionMonitorTriggeredEventArgs)
            RaiseEvent AbortConditionMonitorTriggered(sender, e)
        End Sub

        ''' <summary>
        ''' Raised only when the loop ended on an abort or kill request and the process had not
        ''' exited, before any real or simulated kill.
        ''' </summary>
        Public Event KillingProcess(sender As Object, e As KillingProcessEventArgs) Implements IProcessMonitor.KillingProcess

#End Region

    End Class
End Namespace
