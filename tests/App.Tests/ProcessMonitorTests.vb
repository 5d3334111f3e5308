Imports Xunit
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.Results
Imports VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    ''' <summary>
    ''' Each test runs ProcessMonitor.Run against a sleep process, or against a name that does not
    ''' exist. It checks the end type, reasons, events and results file.
    ''' </summary>
    Public Class ProcessMonitorTests

        <Fact>
        Public Sub RuntimeLimitKillsProcessFoundById()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                ' A one-second runtime limit against a 30-second sleep must make Run kill the
                ' process.
                settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromSeconds(1)
                Dim pm As New ProcessMonitor
                Dim killing As KillingProcessEventArgs = Nothing
                Dim triggered As Boolean = False
                AddHandler pm.KillingProcess, Sub(s, e) killing = e
                ' OrElse keeps the flag True once any call reports InAbortCondition.
                AddHandler pm.AbortConditionMonitorTriggered, Sub(s, e) triggered = triggered OrElse e.InAbortCondition

                Dim result As ProcessMonitoringResults = pm.Run(settings, Nothing)

                Assert.Equal(ProcessEndType.KillProcess, result.EndType)
                Assert.Matches("^runtime limit of \d+ seconds reached$", result.TerminateReason)
                Assert.EndsWith(": OK", result.KillProcessResult)
                Assert.Equal(sleeper.Id, killing.Process.Id)
                Assert.True(triggered)
                Assert.True(sleeper.WaitForExit(5000))
            End Using
        End Sub

        <Fact>
        Public Sub WaitsForProcessByNameWithAnyParent()
            ' The copied binary's file name is used as the process name, and parentProcessId -1
            ' lets a process with any parent match.
            Dim path As String = CopyOf("/bin/sleep")
            Dim settings As New MonitoringSettings
            settings.ProcessSpecification.ProcessName = IO.Path.GetFileName(path)
            settings.ProcessSpecification.parentProcessId = -1
            settings.ProcessSpecification.waitForProcess = TimeSpan.FromSeconds(20)
            Dim pm As New ProcessMonitor
            Dim waitTime As TimeSpan
            Dim located As Process = Nothing
            AddHandler pm.SearchingForProcess, Sub(s, e) waitTime = e.WaitTime
            AddHandler pm.ProcessLocated, Sub(s, e) located = e.Process

            ' Run starts first and the process is launched 500 ms later, so Run has to wait for
            ' it. The waitForProcess value is reported to SearchingForProcess.
            Dim run = Task.Run(Function() pm.Run(settings, Nothing))
            Threading.Thread.Sleep(500)
            Using late As Process = Process.Start(path, "1")
                Dim result As ProcessMonitoringResults = run.Result

                ' The process sleeps one second and ends by itself, which gives ProcessOK.
                Assert.Equal(ProcessEndType.ProcessOK, result.EndType)
                Assert.Equal(TimeSpan.FromSeconds(20), waitTime)
                Assert.Equal(late.Id, located.Id)
            End Using
        End Sub

        <Fact>
        Public Sub UnknownNameWithoutWaitIsNotFoundAndTheFileSaysSo()
            Dim settings As New MonitoringSettings
            settings.ProcessSpecification.ProcessName = "pmnosuchname"
            settings.ProcessSpecification.parentProcessId = -1
            Dim resultsFile As String = IO.Path.Combine(NewFolder(), "result.xml")
            Dim watch As Stopwatch = Stopwatch.StartNew()

            ' Without waitForProcess, a name that never runs ends quickly as ProcessNotFound, and
            ' the results file records it.
            Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, Nothing, resultsFile)

            Assert.Equal(ProcessEndType.ProcessNotFound, result.EndType)
            Assert.True(watch.Elapsed < TimeSpan.FromSeconds(5))
            Assert.Contains("<EndType>ProcessNotFound</EndType>", IO.File.ReadAllText(resultsFile))
        End Sub

        <Fact>
        Public Sub ProcessEndingByItselfIsProcessOK()
            Using sleeper As Process = Process.Start("sleep", "1")
                Dim startTime As Date = sleeper.StartTime
                Dim resultsFile As String = IO.Path.Combine(NewFolder(), "result.xml")

                ' A one-second sleep ends by itself: ProcessOK and exit code 0. StartTime comes
                ' from the process, and EndTime lies at least a second after it.
                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(SettingsForId(sleeper.Id), Nothing, resultsFile)

                Assert.Equal(ProcessEndType.ProcessOK, result.EndType)
                Assert.Equal(0, result.ExitCode)
                Assert.Equal(startTime, result.StartTime)
                Assert.True(result.EndTime >= result.StartTime.AddSeconds(1))
                Assert.Equal($"ProcessName:sleep, Id:{sleeper.Id}", result.ProcessInfo)
                Assert.Contains("<EndType>ProcessOK</EndType>", IO.File.ReadAllText(resultsFile))
            End Using
        End Sub

        <Fact>
        Public Sub SimulatedTerminationLeavesProcessRunning()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromSeconds(1)
                ' Simulated termination reports KillProcess and flags it in the event, but the
                ' process keeps running, so the test ends it itself.
                settings.simulateProcessTermination = True
                Dim pm As New ProcessMonitor
                Dim killing As KillingProcessEventArgs = Nothing
                AddHandler pm.KillingProcess, Sub(s, e) killing = e

                Dim result As ProcessMonitoringResults = pm.Run(settings, Nothing)

                Assert.Equal(ProcessEndType.KillProcess, result.EndType)
                Assert.True(killing.SimulateProcessTermination)
                Assert.False(sleeper.HasExited)
                sleeper.Kill()
            End Using
        End Sub

        <Fact>
        Public Sub LoopHandlerCancelLeavesProcessRunning()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim pm As New ProcessMonitor
                ' Cancelling from the loop handler ends monitoring at once and leaves the process
                ' running.
                AddHandler pm.ProcessMonitoringLoop, Sub(s, e) e.CancelMonitoring = True

                Dim result As ProcessMonitoringResults = pm.Run(SettingsForId(sleeper.Id), Nothing)

                Assert.Equal(ProcessEndType.ProcessStillRunning, result.EndType)
                Assert.Equal("none - process is still running", result.TerminateReason)
                Assert.False(sleeper.HasExited)
                sleeper.Kill()
            End Using
        End Sub

        <Fact>
        Public Sub LoopHandlerKillEndsProcess()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim pm As New ProcessMonitor
                ' Asking the loop handler for a kill ends the process with KillProcess.
                AddHandler pm.ProcessMonitoringLoop, Sub(s, e) e.KillMonitoredProcess = True

                Dim result As ProcessMonitoringResults = pm.Run(SettingsForId(sleeper.Id), Nothing)

                Assert.Equal(ProcessEndType.KillProcess, result.EndType)
                Assert.True(sleeper.WaitForExit(5000))
            End Using
        End Sub

        <Fact>
        Public Sub MonitorConditionsInfoListsEachRuleDuringAndAfterRun()
            Using sleeper As Process = Process.Start("sleep", "2")
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                ' A two-hour limit is 7200 seconds, so the remaining time shows 0 d and 1 hr while
                ' the two-second sleep runs. The memory rule shows its MB threshold and time span.
                settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromHours(2)
                settings.TerminationTriggerRules.MemoryUsage.HighMb.units = 100000
                settings.TerminationTriggerRules.MemoryUsage.HighMb.timespan = TimeSpan.FromSeconds(30)
                settings.TerminationTriggerRules.MemoryUsage.HighMb.averagingTimespan = TimeSpan.FromSeconds(1)
                Dim pm As New ProcessMonitor
                Dim during As List(Of String) = Nothing
                ' The handler runs on each loop pass, so the list from the last pass is kept for
                ' comparison with the one after Run.
                AddHandler pm.ProcessMonitoringLoop, Sub(s, e) during = pm.MonitorConditionsInfo

                pm.Run(settings, Nothing)

                For Each info As List(Of String) In {during, pm.MonitorConditionsInfo}
                    ' Both lists hold six entries; the first four are checked here.
                    Assert.Equal(6, info.Count)
                    Assert.Equal(" - Runtime Limit.....: process is active  max. 7200 Seconds", info(0))
                    Assert.Matches("^ - End Time Limit....: \d\d\.\d\d\.\d{4} \d\d:\d\d:\d\d$", info(1))
                    Assert.Matches("^ - Max Remaining Time: 0 d, 1 hr, \d+ min, \d+ sec$", info(2))
                    Assert.Equal(" - Memory Usage......: totalWorkingSet higherThen 100000MB  max. 30 Seconds", info(3))
                Next
            End Using
        End Sub

    End Class
End Namespace
