Imports Xunit
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.Results
Imports VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    ''' <summary>
    ''' Integration tests that start real Unix processes and check two things: each abort rule fires
    ''' for the process it fits, and it stays quiet for the other one. Every check polls the
    ''' monitor's AbortConditionTriggered flag against a time limit in seconds.
    ''' </summary>
    Public Class AbortConditionTests

        ''' <summary>
        ''' Builds the monitor as ProcessMonitor.Run does and starts it.
        ''' </summary>
        Private Shared Function StartMonitor(p As Process, rules As TerminationTriggerRules) As IAbortConditionMonitor
            ' GetProcessById gives the monitor its own Process object for the same PID. The test's
            ' own instance can then be killed and disposed without sharing state with the monitor.
            Dim monitor As IAbortConditionMonitor = New AbortConditionMonitorFactory().GetAbortConditionMonitor(Process.GetProcessById(p.Id), rules)
            ' The start call is not waited on. The monitor works in the background, and the tests
            ' poll its flag afterwards.
            monitor.StartMonitoringAsync()
            Return monitor
        End Function

        Private Shared Function Fires(monitor As IAbortConditionMonitor, seconds As Double) As Boolean
            ' Hands the flag check to WaitUntil with a limit in seconds. The asserts read the
            ' boolean as "fired" or "not fired within that time".
            Return WaitUntil(Function() monitor.AbortConditionTriggered, seconds)
        End Function

        ''' <summary>
        ''' Builds rules with a single CPU sub-rule: configure picks which UsageTriggerRule of
        ''' CpuUsage to fill. Cores = 1 measures against one core, so a single spinning process can
        ''' pass a 20% threshold. The 250 ms averaging window is much shorter than the rule's
        ''' duration.
        ''' </summary>
        Private Shared Function CpuRules(configure As Func(Of CpuUsageRules, UsageTriggerRule), units As Double, seconds As Double) As TerminationTriggerRules
            Dim rules As New TerminationTriggerRules
            rules.CpuUsage.Cores = 1
            Dim rule As UsageTriggerRule = configure(rules.CpuUsage)
            rule.units = units
            rule.timespan = TimeSpan.FromSeconds(seconds)
            rule.averagingTimespan = TimeSpan.FromMilliseconds(250)
            Return rules
        End Function

        ''' <summary>
        ''' The rule fires for the first process, and the second has not fired by then, nor a while later.
        ''' </summary>
        Private Shared Sub AssertFiresOnlyFor(rules As TerminationTriggerRules, firing As Process, quiet As Process, reasonStart As String)
            ' The Finally block kills both processes even when an assert fails, so no sleep or
            ' busy loop outlives the test.
            Try
                ' Both monitors share the same rules object. The quiet one is checked only after
                ' the firing one has fired, over a further 3 seconds.
                Using fired As IAbortConditionMonitor = StartMonitor(firing, rules), calm As IAbortConditionMonitor = StartMonitor(quiet, rules)
                    Assert.True(Fires(fired, 15))
                    ' Only the start of the reason is fixed here; whatever follows it is not
                    ' checked.
                    Assert.StartsWith(reasonStart, fired.AbortReason)
                    Assert.False(Fires(calm, 3))
                End Using
            Finally
                firing.Kill()
                quiet.Kill()
            End Try
        End Sub

        <Fact>
        Public Sub CpuLowPercentFiresForIdleProcess()
            ' An idle sleep stays under 5% of one core for the whole second and must fire. The
            ' StartBusy process must not.
            AssertFiresOnlyFor(CpuRules(Function(c) c.LowPercent, 5, 1), Process.Start("sleep", "60"), StartBusy(), "process cpu usage was lower then 5%")
        End Sub

        <Fact>
        Public Sub CpuHighPercentFiresForBusyProcess()
            ' The mirror case: StartBusy's process is over 20% for a second and fires, while the
            ' idle sleep stays quiet.
            AssertFiresOnlyFor(CpuRules(Function(c) c.HighPercent, 20, 1), StartBusy(), Process.Start("sleep", "60"), "process cpu usage was higher then 20%")
        End Sub

        <Fact>
        Public Sub CpuStaticPercentOffsetFiresForSteadyProcess()
            ' Busy until the clock's second turns, then idle for a second, over and over.
            Dim alternating As Process = Process.Start("bash", "-c ""while :; do s=$SECONDS; while [ $SECONDS -eq $s ]; do :; done; sleep 1; done""")
            ' The sleeper holds steady at zero, inside the ±10 window for 2.5 s, so it fires. The
            ' alternating loop swings each second between about one full core and nothing, leaves
            ' the window, and must stay quiet.
            AssertFiresOnlyFor(CpuRules(Function(c) c.StaticPercentOffset, 10, 2.5), Process.Start("sleep", "60"), alternating, "process cpu usage was within a static percentage window of +/- 10%")
        End Sub

        ''' <summary>
        ''' The second argument of Initialize caps the core count used to divide the CPU share. With
        ''' 1, the busy loop reads over 50%. With Integer.MaxValue, the share is divided by all of
        ''' the machine's cores.
        ''' </summary>
        <Fact>
        Public Sub CoresDivideTheCpuShareUpToTheMachinesCores()
            Using busy As Process = StartBusy(), onOneCore As New ProcessStateProvider, onAllCores As New ProcessStateProvider
                onOneCore.Initialize(busy, 1)
                onAllCores.Initialize(busy, Integer.MaxValue)
                ' These first readings are discarded. The values that are compared are taken after
                ' the one-second sleep.
                onOneCore.GetCpuUsagePercent()
                onAllCores.GetCpuUsagePercent()
                Threading.Thread.Sleep(1000)

                Dim oneCore As Double = onOneCore.GetCpuUsagePercent()
                Dim allCores As Double = onAllCores.GetCpuUsagePercent()

                ' Killed before the asserts, so a failing assert leaves no busy loop running.
                busy.Kill()
                Assert.True(oneCore > 50)
                ' On an 8-core machine, oneCore near 100 and allCores near 12.5 give a ratio of 8,
                ' which lies inside 7.2 to 8.8.
                Assert.InRange(oneCore / allCores, Environment.ProcessorCount * 0.9, Environment.ProcessorCount * 1.1)
            End Using
        End Sub

        <Theory>
        <InlineData(False)>
        <InlineData(True)>
        Public Sub MemoryLimitsFireAboveBelowAndWhenSteady(usePrivateWorkingSet As Boolean)
            ' The theory runs once measuring total memory and once measuring the private working
            ' set. Only the aboveOneMb check expects a different outcome between the two runs.
            Using sleeper As Process = Process.Start("sleep", "60")
                ' The same shape as CpuRules, but for MemoryUsage: a 1 s duration and 200 ms
                ' averaging. usePrivateWorkingSet is captured from the theory data.
                Dim rulesFor = Function(configure As Func(Of MemoryUsageRules, UsageTriggerRule), units As Double) As TerminationTriggerRules
                                   Dim rules As New TerminationTriggerRules
                                   rules.MemoryUsage.UsePrivateWorkingSet = usePrivateWorkingSet
                                   Dim rule As UsageTriggerRule = configure(rules.MemoryUsage)
                                   rule.units = units
                                   rule.timespan = TimeSpan.FromSeconds(1)
                                   rule.averagingTimespan = TimeSpan.FromMilliseconds(200)
                                   Return rules
                               End Function
                ' never gets a high limit of 100000 and a low limit of 0.01. Both are out of reach
                ' for sleep, so this monitor has rules configured yet must not fire.
                Dim never As TerminationTriggerRules = rulesFor(Function(m) m.HighMb, 100000)
                never.MemoryUsage.LowMb.units = 0.01
                never.MemoryUsage.LowMb.timespan = TimeSpan.FromSeconds(1)
                never.MemoryUsage.LowMb.averagingTimespan = TimeSpan.FromMilliseconds(200)

                ' sleep holds about 2 MB in all and under 1 MB of private memory.
                Using high As IAbortConditionMonitor = StartMonitor(sleeper, rulesFor(Function(m) m.HighMb, 0.01)),
                      low As IAbortConditionMonitor = StartMonitor(sleeper, rulesFor(Function(m) m.LowMb, 100000)),
                      steady As IAbortConditionMonitor = StartMonitor(sleeper, rulesFor(Function(m) m.StaticMbOffset, 1)),
                      aboveOneMb As IAbortConditionMonitor = StartMonitor(sleeper, rulesFor(Function(m) m.HighMb, 1)),
                      quiet As IAbortConditionMonitor = StartMonitor(sleeper, never)
                    ' The thresholds are chosen so sleep always crosses them: above 0.01, below
                    ' 100000, and steady within a window of 1.
                    Assert.True(Fires(high, 10))
                    Assert.True(Fires(low, 10))
                    Assert.True(Fires(steady, 10))
                    Assert.StartsWith("process memory usage was higher then 0.01", high.AbortReason)
                    Assert.StartsWith("process memory usage was lower then 100000", low.AbortReason)
                    Assert.StartsWith("process memory usage was within a static percentage window of +/- 1", steady.AbortReason)
                    ' A high limit of 1 separates the two modes. Total memory (about 2 MB) passes
                    ' it, but private memory (under 1 MB) does not, so the rule fires only when
                    ' usePrivateWorkingSet is False.
                    Assert.Equal(Not usePrivateWorkingSet, Fires(aboveOneMb, 2))
                    Assert.False(Fires(quiet, 1))
                End Using
                ' Killed only after the Using block has disposed all five monitors.
                sleeper.Kill()
            End Using
        End Sub

        <Fact>
        Public Sub ThreadCpuCoreHighPercentFiresForBusyThread()
            Dim busy As Process = StartBusy()
            ' The expected reason uses busy.Id as the thread number, because on Linux a process's
            ' main thread has the same id as the process.
            AssertFiresOnlyFor(CpuRules(Function(c) c.ThreadCpuCoreHighPercent, 20, 1), busy, Process.Start("sleep", "60"), $"the CpuCore usage of Thread #{busy.Id} was higher then 20%")
        End Sub

        <Fact>
        Public Sub ProcessEndingUnderThreadCpuRuleIsProcessOK()
            ' A 2 s sleep never reaches 20% on any thread. Run must therefore see the process end
            ' by itself and report ProcessOK, not a kill.
            Using sleeper As Process = Process.Start("sleep", "2")
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                settings.TerminationTriggerRules = CpuRules(Function(c) c.ThreadCpuCoreHighPercent, 20, 1)

                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, Nothing)

                Assert.Equal(ProcessEndType.ProcessOK, result.EndType)
            End Using
        End Sub

        <Fact>
        Public Sub ThreadCpuRuleCanBeReadWhileItRescansTheThreads()
            Using sleeper As Process = Process.Start("sleep", "1"),
                  monitor As IAbortConditionMonitor = StartMonitor(sleeper, CpuRules(Function(c) c.ThreadCpuCoreHighPercent, 20, 1))
                ' Once the process has ended, each rescan drops and adds the monitors of its threads.
                Dim deadline As Date = Date.Now.AddSeconds(5)
                ' For 5 s the flag is read in a tight loop. Meanwhile, the rescans of the ended
                ' process replace its thread monitors, and reading must neither throw nor return
                ' True.
                Do While Date.Now < deadline
                    Assert.False(monitor.AbortConditionTriggered)
                Loop
            End Using
        End Sub

        ''' <summary>
        ''' A process whose GUI answers as the test says.
        ''' </summary>
        Private Class GuiState : Implements IProcessStateProvider
            ''' <summary>
            ''' Responding is the only input. Every other member returns zero, returns an empty
            ''' thread list, or does nothing, so only the GUI rule has anything to react to.
            ''' </summary>
            Public Responding As Boolean
            Public Sub Initialize(process As Process, processUsesNCores As Integer) Implements IProcessStateProvider.Initialize
            End Sub
            Public Sub Run() Implements IProcessStateProvider.Run
            End Sub
            Public Function GetTotalMemoryUsageMb(averageTimespan As TimeSpan) As Double Implements IProcessStateProvider.GetTotalMemoryUsageMb
                Return 0
            End Function
            Public Function GetPrivateMemoryUsageMb(averageTimespan As TimeSpan) As Double Implements IProcessStateProvider.GetPrivateMemoryUsageMb
                Return 0
            End Function
            ''' <summary>
            ''' Never assigned, so it stays False and the process always counts as running.
            ''' </summary>
            Public ReadOnly Property HasExited As Boolean Implements IProcessStateProvider.HasExited
            Public ReadOnly Property GuiIsResponding As Boolean Implements IProcessStateProvider.GuiIsResponding
                Get
                    Return Responding
                End Get
            End Property
            Public Function GetCpuUsagePercent() As Double Implements IProcessStateProvider.GetCpuUsagePercent
                Return 0
            End Function
            Public Function GetProcessThreads() As IEnumerable(Of ProcessThread) Implements IProcessStateProvider.GetProcessThreads
                Return New List(Of ProcessThread)
            End Function
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class

        <Fact>
        Public Sub NoRespondingGuiFiresAfterTheSpanOnlyWhenNotResponding()
            Using hung As New NoRespondingGuiAbortConditionMonitor(New GuiState With {.Responding = False}, TimeSpan.FromSeconds(1), TimeSpan.FromMilliseconds(100)),
                  fine As New NoRespondingGuiAbortConditionMonitor(New GuiState With {.Responding = True}, TimeSpan.FromSeconds(1), TimeSpan.FromMilliseconds(100))
                hung.StartMonitoringAsync()
                fine.StartMonitoringAsync()

                ' With a 1 s span, the unresponsive state must not fire within 0.5 s but must fire
                ' within 5 s. The responsive state never fires.
                Assert.False(Fires(hung, 0.5))
                Assert.True(Fires(hung, 5))
                ' The reported seconds vary between runs, so only the shape of the number is
                ' matched.
                Assert.Matches("^process GUI did not respond for [\d.]+ seconds$", hung.AbortReason)
                Assert.False(Fires(fine, 1))
            End Using
        End Sub

        <Fact>
        Public Sub StoppedAndRestartedRulesWatchAgain()
            ' Three rule kinds are stopped and restarted half a second in, to check that a
            ' restarted monitor watches again.
            Dim folder As String = NewFolder()
            Using sleeper As Process = Process.Start("sleep", "60"), stopSpinning As New Threading.ManualResetEventSlim,
                  runtime As IAbortConditionMonitor = StartMonitor(sleeper, New TerminationTriggerRules With {.runtimeLimit = TimeSpan.FromSeconds(1)}),
                  content As IAbortConditionMonitor = StartMonitor(sleeper, ContentRules(folder)),
                  threads As IAbortConditionMonitor = StartMonitor(Process.GetCurrentProcess(), CpuRules(Function(c) c.ThreadCpuCoreHighPercent, 20, 1))
                Threading.Thread.Sleep(500)
                For Each monitor As IAbortConditionMonitor In {runtime, content, threads}
                    monitor.StopMonitoring()
                    ' Restarting after StopMonitoring must resume the checks. For the runtime
                    ' rule, that means firing again within 5 s.
                    monitor.StartMonitoringAsync()
                Next
                ' A thread that starts only now is found only by the restarted thread rule's scans.
                Dim spinner As New Threading.Thread(Sub()
                                                        ' Spins on a core until the event is set. This gives
                                                        ' the test process a new thread far above 20% of a
                                                        ' core, which only the restarted scans can see.
                                                        Do Until stopSpinning.IsSet
                                                        Loop
                                                    End Sub)
                spinner.Start()
                ' Written after the restart, so the content rule can only fire by reading it.
                IO.File.WriteAllText(IO.Path.Combine(folder, "job.log"), "FATAL" & vbLf)
                Try
                    Assert.True(Fires(runtime, 5))
                    Assert.True(Fires(content, 5))
                    Assert.True(Fires(threads, 10))
                Finally
                    ' Stopping and joining the spinner in the Finally block keeps a busy thread
                    ' from living on in the test host when an assert fails.
                    stopSpinning.Set()
                    spinner.Join()
                    sleeper.Kill()
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub MemoryRuleOnAnEndedProcessDoesNotEndTheProgram()
            Using ended As Process = Process.Start("true")
                ' Waiting for the exit makes the process gone before the monitor is built. Reading
                ' its memory then fails, and the monitor must not fire or end the program because
                ' of that.
                ended.WaitForExit()
                Dim rules As New TerminationTriggerRules
                rules.MemoryUsage.HighMb.units = 0.01
                ' The sampling thread reads the process's memory as soon as the rule is built.
                Using monitor As IAbortConditionMonitor = New AbortConditionMonitorFactory().GetAbortConditionMonitor(ended, rules)
                    monitor.StartMonitoringAsync()
                    Assert.False(Fires(monitor, 1))
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub RuntimeLimitFiresOnlyAfterTheLimit()
            Using sleeper As Process = Process.Start("sleep", "60")
                ' The flag turns true after about 1 s and must then hold for another 1 s. That
                ' gives roughly 2 s in total, so it is False at 1.5 s and True within 5 s.
                Using monitor As IAbortConditionMonitor = StartMonitor(sleeper, New TerminationTriggerRules With {.runtimeLimit = TimeSpan.FromSeconds(1)})
                    ' True one second after construction, then it must hold for the limit.
                    Assert.False(Fires(monitor, 1.5))
                    Assert.True(Fires(monitor, 5))
                End Using
                sleeper.Kill()
            End Using
        End Sub

        ''' <summary>
        ''' Fires when no *.log file in the folder changes its last-modified time within 2 s.
        ''' includingExistingFiles decides whether files present at start take part.
        ''' </summary>
        Private Shared Function FileRules(folder As String, includingExistingFiles As Boolean) As TerminationTriggerRules
            Dim rules As New TerminationTriggerRules
            rules.FileMonitoring.IncludingExistingFiles = includingExistingFiles
            rules.FileMonitoring.LastModifiedDateChanges.pathWithFileMask = IO.Path.Combine(folder, "*.log")
            rules.FileMonitoring.LastModifiedDateChanges.TriggerData = TimeSpan.FromSeconds(2)
            Return rules
        End Function

        <Fact>
        Public Sub NoFileWrittenWithinSpanFiresAfterTheSpan()
            ' All three folders start with one written log. stale is never touched again; written
            ' gets one character every 300 ms; old is like stale but with existing files excluded.
            Dim stale As String = NewFolder(), written As String = NewFolder(), old As String = NewFolder()
            For Each folder As String In {stale, written, old}
                IO.File.WriteAllText(IO.Path.Combine(folder, "job.log"), "start")
            Next
            Using sleeper As Process = Process.Start("sleep", "60"),
                  staleMonitor As IAbortConditionMonitor = StartMonitor(sleeper, FileRules(stale, True)),
                  writtenMonitor As IAbortConditionMonitor = StartMonitor(sleeper, FileRules(written, True)),
                  oldMonitor As IAbortConditionMonitor = StartMonitor(sleeper, FileRules(old, False))
                Dim deadline As Date = Date.Now.AddSeconds(6)
                ' Checked first: the 2 s span has not passed within 1.5 s, so a firing here would
                ' be too early.
                Dim firedBeforeSpan As Boolean = Fires(staleMonitor, 1.5)
                ' Keeps written's log changing until stale fires or 6 s have passed, so both are
                ' observed over the same time.
                Do While Date.Now < deadline AndAlso Not staleMonitor.AbortConditionTriggered
                    IO.File.AppendAllText(IO.Path.Combine(written, "job.log"), "x")
                    Threading.Thread.Sleep(300)
                Loop

                Assert.False(firedBeforeSpan)
                Assert.True(staleMonitor.AbortConditionTriggered)
                Assert.Equal("none of the monitored files was written to within 2 sec.", staleMonitor.AbortReason)
                Assert.False(Fires(writtenMonitor, 1))
                ' old never fires, because its only log existed before monitoring started and is
                ' left out.
                Assert.False(oldMonitor.AbortConditionTriggered)
                sleeper.Kill()
            End Using
        End Sub

        ''' <summary>
        ''' Fires when a *.log file in the folder contains either string.
        ''' </summary>
        Private Shared Function ContentRules(folder As String) As TerminationTriggerRules
            Dim rules As New TerminationTriggerRules
            rules.FileMonitoring.ContainingText.pathWithFileMask = IO.Path.Combine(folder, "*.log")
            rules.FileMonitoring.ContainingText.TriggerData = {"FATAL", "ABORT"}
            Return rules
        End Function

        <Fact>
        Public Sub FileContainingAbortStringFiresNamingFileAndString()
            Dim folder As String = NewFolder()
            Dim log As String = IO.Path.Combine(folder, "job.log")
            Using sleeper As Process = Process.Start("sleep", "60"), monitor As IAbortConditionMonitor = StartMonitor(sleeper, ContentRules(folder))
                Dim reasonInTheEvent As String = Nothing
                ' Records AbortReason at the moment the event is raised, to show the reason is
                ' already set by then.
                AddHandler monitor.AbortConditionMonitorTriggered, Sub(s, e) reasonInTheEvent = monitor.AbortReason
                IO.File.WriteAllText(log, "all is well" & vbLf)
                ' A line without FATAL or ABORT must not fire within 2.5 s.
                Assert.False(Fires(monitor, 2.5))
                IO.File.AppendAllText(log, "FATAL: out of paper" & vbLf)

                Assert.True(Fires(monitor, 5))
                ' The reason names the full file path and the matched string in double quotes.
                Assert.Equal($"file {log} contains the string ""FATAL""", monitor.AbortReason)
                Assert.Equal(monitor.AbortReason, reasonInTheEvent)
                sleeper.Kill()
            End Using
        End Sub

        <Fact>
        Public Sub TruncatedFileIsReadAgainFromItsStart()
            Dim folder As String = NewFolder()
            Dim log As String = IO.Path.Combine(folder, "job.log")
            ' 32 characters including the line feed are present at start and, with existing files
            ' included, are read at once.
            IO.File.WriteAllText(log, "a long first run that went well" & vbLf)
            Dim rules As TerminationTriggerRules = ContentRules(folder)
            rules.FileMonitoring.IncludingExistingFiles = True
            Using sleeper As Process = Process.Start("sleep", "60"), monitor As IAbortConditionMonitor = StartMonitor(sleeper, rules)
                Assert.False(Fires(monitor, 2.5))
                ' The rewrite leaves 6 characters, fewer than the 32 already read. The monitor
                ' must notice the shorter file and read again from the start to find ABORT.
                IO.File.WriteAllText(log, "ABORT" & vbLf)

                Assert.True(Fires(monitor, 5))
                sleeper.Kill()
            End Using
        End Sub

        <Fact>
        Public Sub TextWrittenWhileTheFileWasLockedIsReadOnceItIsFree()
            Dim folder As String = NewFolder()
            Using sleeper As Process = Process.Start("sleep", "60"), monitor As IAbortConditionMonitor = StartMonitor(sleeper, ContentRules(folder))
                ' FileShare.None keeps other openers out. ABORT is written and flushed but cannot
                ' be read while the stream stays open.
                Using locked As New IO.FileStream(IO.Path.Combine(folder, "job.log"), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                    locked.Write(Text.Encoding.ASCII.GetBytes("ABORT" & vbLf))
                    locked.Flush()
                    Assert.False(Fires(monitor, 2.5))
                End Using

                ' Once the Using block has closed the stream, the same text must now be found.
                Assert.True(Fires(monitor, 5))
                sleeper.Kill()
            End Using
        End Sub

        <Fact>
        Public Sub FirstFiringRuleOfTheGroupEndsTheRun()
            Using busy As Process = StartBusy()
                Dim settings As MonitoringSettings = SettingsForId(busy.Id)
                ' Both a CPU rule and a 60 s runtime limit are set. The busy loop trips the CPU
                ' rule long before 60 s, so that rule's reason ends the run with a kill.
                settings.TerminationTriggerRules = CpuRules(Function(c) c.HighPercent, 20, 1)
                settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromSeconds(60)
                Dim pm As New ProcessMonitor

                Dim result As ProcessMonitoringResults = pm.Run(settings, Nothing)

                Assert.Equal(ProcessEndType.KillProcess, result.EndType)
                Assert.StartsWith("process cpu usage was higher then 20%", result.TerminateReason)
                Assert.Equal(6, pm.MonitorConditionsInfo.Count)
                Assert.StartsWith(" - Runtime Limit", pm.MonitorConditionsInfo(0))
                Assert.StartsWith(" - CPU Usage", pm.MonitorConditionsInfo(3))
            End Using
        End Sub

    End Class
End Namespace
