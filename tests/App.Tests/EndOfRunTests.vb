Imports Xunit
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.Results

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    ''' <summary>
    ''' Runs ProcessMonitor end to end on short sleep processes and checks the clean-up after the
    ''' run. The clean-up covers the Teamcenter server named in a log, processes listed in a CMM
    ''' stop batch file, and SolidWorks processes. Each result text line is matched against its
    ''' exact format.
    ''' </summary>
    Public Class EndOfRunTests

        ''' <summary>
        ''' A copy of sh under the given name that waits with the given arguments on its command line.
        ''' </summary>
        Private Shared Function StartNamed(name As String, ParamArray arguments As String()) As Process
            ' CopyOf gives sh a new file name, so the process shows under that name. The arguments
            ' after the -c script land on its command line. The trailing ":" keeps the shell from
            ' replacing itself with sleep.
            Return Process.Start(CopyOf("/bin/sh", name), {"-c", "sleep 60; :"}.Concat(arguments))
        End Function

        Private Shared Function TeamcenterLog(serverId As String) As IFileMonitor
            Dim log As String = IO.Path.Combine(NewFolder(), "tc.log")
            ' The connect-string line carries the server id. StartMonitoring(True) tails from the
            ' start, so this already-written line is read.
            IO.File.WriteAllText(log, $"Teamcenter Integration: The connect string is tctp://{serverId}" & vbLf)
            Dim monitor As IFileMonitor = New FileMonitor(log, False, True)
            monitor.StartMonitoring(True)
            Return monitor
        End Function

        <Fact>
        Public Sub TeamcenterServerOfTheLogIsEndedWithTheProcess()
            ' A fresh GUID in the id separates this server from any other tcserver.exe. other has
            ' a different id and must survive the run.
            Dim serverId As String = "srv:1572/" & Guid.NewGuid().ToString("N")
            Using tcserver As Process = StartNamed("tcserver.exe", "-ID", serverId),
                  other As Process = StartNamed("tcserver.exe", "-ID", "srv:1572/other"),
                  sleeper As Process = Process.Start("sleep", "1")
                Dim monitor As IFileMonitor = TeamcenterLog(serverId)

                ' The sleeper ends by itself after 1 s, so the run is ProcessOK and the server
                ' kill happens as end-of-run clean-up.
                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(SettingsForId(sleeper.Id), monitor)

                Assert.Equal(ProcessEndType.ProcessOK, result.EndType)
                ' The line gives the PID and name of the server that was killed. The way it was
                ' killed is left open.
                Assert.Matches($"Process \[{tcserver.Id}\]\[tcserver.exe\] killed \[via [^\]]+\]: OK$", result.KillProcessResult)
                Assert.True(tcserver.WaitForExit(5000))
                Assert.False(other.HasExited)
                other.Kill()
                monitor.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub MissingTeamcenterServerIsReportedAfterAKill()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim monitor As IFileMonitor = TeamcenterLog("srv:1572/none")
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                ' No server with this id runs. The 1 s limit kills the 30 s sleeper, and the
                ' report ends with the not-found message and an empty id list.
                settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromSeconds(1)

                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, monitor)

                Assert.Equal(ProcessEndType.KillProcess, result.EndType)
                Assert.EndsWith("tcserver.exe process not found with command line argument [*srv:1572/none*] (tcServerProcessIDStr[])", result.KillProcessResult)
                monitor.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub CmmStopBatFileGivesThePidsAndEndsTheNXService()
            Using nxService As Process = Process.Start("sleep", "60"), sleeper As Process = Process.Start("sleep", "1")
                Dim folder As String = NewFolder()
                ' The asserts below show how these lines are read. CMM gets 4312 but not 999. The
                ' rem line is ignored. 12.5 yields XCADService id 0, and 777 is read despite the
                ' upper case.
                IO.File.WriteAllLines(IO.Path.Combine(folder, "stop_4711.bat"), {
                    "@echo off",
                    "taskkill /F /PID 4312 /T cmm",
                    "TASKKILL /PID 999 CMM now",
                    $"  taskkill /pid {nxService.Id} /f nxservice.exe",
                    "rem taskkill /pid 555 xcadservice",
                    "TASKKILL /PID 12.5 xcadservice",
                    "TASKKILL /PID 777 XCADSERVICE"})
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                settings.UseCMMStopMethod = True
                ' The mask stop_*.bat finds stop_4711.bat, whose full path appears in the first
                ' result line.
                settings.CMMStopBatFile = IO.Path.Combine(folder, "stop_*.bat")

                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, Nothing)

                Dim lines As String() = result.CMMProcessResult.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
                Assert.Equal($"OK: CMM Stop bat file found [{IO.Path.Combine(folder, "stop_4711.bat")}]", lines(0))
                Assert.Equal({"CMM Process ID: 4312", $"NXService Process ID: {nxService.Id}", "XCADService Process ID: 0", "XCADService Process ID: 777",
                              $"OK: NXService process with id {nxService.Id} found"}, lines.Skip(1).Take(5))
                Assert.Matches($"\[{nxService.Id}\]\[sleep\] killed \[via [^\]]+\]: OK$", lines(6))
                ' Exactly seven lines: the file found, five id lines and the NXService kill.
                Assert.Equal(7, lines.Length)
                ' The sleep listed as NXService in the batch file must really end.
                Assert.True(nxService.WaitForExit(5000))
                Assert.Equal(ProcessEndType.ProcessOK, result.EndType)
            End Using
        End Sub

        <Fact>
        Public Sub CmmStopBatFileErrorsAreReported()
            Dim folder As String = NewFolder()
            Dim goneBat As String = IO.Path.Combine(folder, "gone.bat")
            ' sleep 0 has ended before its PID is written to the batch file, so the later kill of
            ' that NXService id fails.
            Dim ended As Process = Process.Start("sleep", "0")
            ended.WaitForExit()
            IO.File.WriteAllLines(goneBat, {$"TASKKILL /PID {ended.Id} NXSERVICE"})
            Dim missingBat As String = IO.Path.Combine(folder, "missing.bat")

            For Each bat As String In {missingBat, goneBat}
                Using sleeper As Process = Process.Start("sleep", "0.5")
                    Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                    settings.UseCMMStopMethod = True
                    settings.CMMStopBatFile = bat

                    Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, Nothing)

                    If bat = missingBat Then
                        Assert.Equal($"ERR: CMM Stop bat file NOT found [{missingBat}]" & Environment.NewLine, result.CMMProcessResult)
                    Else
                        ' For this case, the third report line, after the file line and the id
                        ' line, must start with ERR:.
                        Assert.StartsWith("ERR: ", result.CMMProcessResult.Split(Environment.NewLine)(2))
                    End If
                End Using
            Next
        End Sub

        <Fact>
        Public Sub ProcessStillRunningAfterTheCmmStopGetsASecondPass()
            Using sleeper As Process = Process.Start("sleep", "4")
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromSeconds(1)
                settings.UseCMMStopMethod = True
                settings.CMMStopBatFile = IO.Path.Combine(NewFolder(), "stop.bat")

                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, Nothing)

                ' The first pass ends at the runtime limit; the second waits up to 15 minutes.
                Assert.Equal(ProcessEndType.ProcessOK, result.EndType)
                Assert.Null(result.TerminateReason)
                ' An end at least 4 s after the start shows that Run waited for the 4 s sleep
                ' instead of stopping at the 1 s limit.
                Assert.True(result.EndTime >= result.StartTime.AddSeconds(4))
                Assert.StartsWith("ERR: CMM Stop bat file NOT found", result.CMMProcessResult)
                ' The second pass must leave the caller's runtimeLimit unchanged.
                Assert.Equal(TimeSpan.FromSeconds(1), settings.TerminationTriggerRules.runtimeLimit)
            End Using
        End Sub

        <Fact>
        Public Sub SolidWorksProcessesAreEndedAfterTheRun()
            ' sleep is copied under the name SLDWORKS, so the end-of-run clean-up finds it by
            ' process name.
            Using solidWorks As Process = Process.Start(CopyOf("/bin/sleep", "SLDWORKS"), "60"), sleeper As Process = Process.Start("sleep", "1")
                Dim settings As MonitoringSettings = SettingsForId(sleeper.Id)
                settings.CMMStopSolidWorksOnEnd = True

                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, Nothing)

                ' The kill line is preceded by two space-free words and names the PID and
                ' SLDWORKS.
                Assert.Matches($"^\S+ \S+ Process \[{solidWorks.Id}\]\[SLDWORKS\] killed \[via [^\]]+\]: OK$", result.KillProcessResult)
                Assert.True(solidWorks.WaitForExit(5000))
                Assert.Equal(ProcessEndType.ProcessOK, result.EndType)
            End Using
        End Sub

    End Class
End Namespace
