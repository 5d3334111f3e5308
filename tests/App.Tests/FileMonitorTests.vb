Imports Xunit
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.Results
Imports VALSALOR.Tools.ProcessMonitoring.ProcessLocation

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    ''' <summary>
    ''' Each test runs a real FileMonitor on files in a new folder and records its events through
    ''' Recorder. It then checks the lines, event kinds, messages and the StopProcessMonitoring
    ''' flag. The last three tests hand the monitor to ProcessMonitor or ProcessLocator to show that
    ''' they end when the monitor stops.
    ''' </summary>
    Public Class FileMonitorTests

        ''' <summary>
        ''' Keeps the events of one file monitor; they come from the watcher's and timer's threads.
        ''' </summary>
        Private Class Recorder
            ''' <summary>
            ''' Enumerating a ConcurrentQueue gives a snapshot in enqueue order, so each helper
            ''' below sees the events that arrived up to that moment, while handlers go on adding to
            ''' it.
            ''' </summary>
            Public ReadOnly Events As New Concurrent.ConcurrentQueue(Of FileMonitoringEventArgs)

            Public Sub New(monitor As IFileMonitor)
                ' Every test that uses a Recorder creates it before StartMonitoring, so the
                ' Started event and any lines read during the start are caught.
                AddHandler monitor.FileMonitoringEvent, Sub(s, e) Events.Enqueue(e)
            End Sub

            Public Function Lines() As List(Of String)
                ' Status events have no Lines and are skipped. The rest are flattened in arrival
                ' order, so a test can compare all text read so far with one array.
                Return Events.Where(Function(e) e.Lines IsNot Nothing).SelectMany(Function(e) e.Lines).ToList()
            End Function

            Public Function Kinds() As List(Of FileMonitoringEventKind)
                ' Kind is nullable, and events that only carry lines have none, so this gives the
                ' sequence of status kinds alone.
                Return Events.Where(Function(e) e.Kind.HasValue).Select(Function(e) e.Kind.Value).ToList()
            End Function

            Public Function Messages() As List(Of String)
                ' Only events with a Message count, so tests can check the exact set of texts the
                ' monitor reported.
                Return Events.Where(Function(e) e.Message IsNot Nothing).Select(Function(e) e.Message).ToList()
            End Function
        End Class

        <Theory>
        <InlineData(True)>
        <InlineData(False)>
        Public Sub ReportsEachLineOnceFromTheStartOrFromNow(tailFromBeginning As Boolean)
            Dim log As String = IO.Path.Combine(NewFolder(), "job.log")
            IO.File.WriteAllText(log, "one" & vbCrLf & "two" & vbCr & "three" & vbLf)
            Using monitor As New FileMonitor(log, False, False)
                Dim recorder As New Recorder(monitor)
                monitor.StartMonitoring(tailFromBeginning, 500)
                IO.File.AppendAllText(log, "four" & vbCrLf & "five")

                ' Tailing from the start reports the three existing lines plus the two appended
                ' ones, five in all; tailing from now reports only "four" and "five".
                Dim expected As String() = If(tailFromBeginning, {"one", "two", "three", "four", "five"}, {"four", "five"})
                Assert.True(WaitUntil(Function() recorder.Lines().Count >= expected.Length))
                ' The extra pause lets further reads happen after the lines arrived. The exact
                ' equality that follows then shows that no line was reported twice.
                Threading.Thread.Sleep(1500)
                Assert.Equal(expected, recorder.Lines())
                Assert.Equal(FileMonitoringEventKind.Started, recorder.Kinds().First())
                ' Line events have no Kind. With tailFromBeginning the existing lines are reported
                ' before the Started event; otherwise the very first event already has a Kind.
                Assert.Equal(tailFromBeginning, recorder.Events.TakeWhile(Function(e) e.Kind Is Nothing).Any())
            End Using
        End Sub

        <Fact>
        Public Sub FileCutShorterIsReadAgainFromItsStart()
            Dim log As String = IO.Path.Combine(NewFolder(), "job.log")
            IO.File.WriteAllText(log, "a long first line" & vbLf)
            Using monitor As New FileMonitor(log, False, False)
                Dim recorder As New Recorder(monitor)
                monitor.StartMonitoring(False, 500)
                IO.File.WriteAllText(log, "short" & vbLf)

                Assert.True(WaitUntil(Function() recorder.Lines().Contains("short")))
            End Using
        End Sub

        <Fact>
        Public Sub WildcardMaskResolvesToTheNewestMatchingFile()
            Dim folder As String = NewFolder()
            Dim older As String = IO.Path.Combine(folder, "job1.log"), newer As String = IO.Path.Combine(folder, "job2.log")
            IO.File.WriteAllText(older, "old" & vbLf)
            IO.File.WriteAllText(newer, "new" & vbLf)
            IO.File.SetLastWriteTime(older, Date.Now.AddHours(-2))
            IO.File.SetLastWriteTime(newer, Date.Now.AddHours(-1))
            Using monitor As New FileMonitor(IO.Path.Combine(folder, "job?.log"), False, False)
                Dim recorder As New Recorder(monitor)
                monitor.StartMonitoring(True)

                ' No wait is used here, so tailing from the start must report the existing content
                ' during StartMonitoring itself; only job2.log's line appears.
                Assert.Equal({"new"}, recorder.Lines())
                ' FilePath on the events names the resolved file, not the mask.
                Assert.Equal(newer, recorder.Events.Last().FilePath)
            End Using
        End Sub

        <Fact>
        Public Sub MatchingFileRules()
            Dim folder As String = NewFolder()
            Dim mask As String = IO.Path.Combine(folder, "*.log")
            Dim older As String = IO.Path.Combine(folder, "a.log"), newer As String = IO.Path.Combine(folder, "b.log")
            IO.File.WriteAllText(older, "")
            IO.File.WriteAllText(newer, "")
            IO.File.SetLastWriteTime(older, Date.Now.AddHours(-2))
            IO.File.SetLastWriteTime(newer, Date.Now.AddHours(-1))

            Assert.True(FileMonitor.ContainsWildcards(mask))
            Assert.True(FileMonitor.ContainsWildcards("job?.log"))
            Assert.False(FileMonitor.ContainsWildcards(older))
            Assert.True(FileMonitor.WildcardFileExists(mask))
            Assert.False(FileMonitor.WildcardFileExists(IO.Path.Combine(folder, "*.txt")))
            ' Without a start time, the newest match wins: b.log.
            Assert.Equal(newer, FileMonitor.GetFirstMatchingFile(mask))
            ' A start time after the program's start keeps only a newest file written after it.
            Assert.Equal(mask, FileMonitor.GetFirstMatchingFile(mask, Date.Now))
            ' Moving a.log a minute into the future makes it the newest match and newer than the
            ' start time, so it is returned instead of the mask.
            IO.File.SetLastWriteTime(older, Date.Now.AddMinutes(1))
            Assert.Equal(older, FileMonitor.GetFirstMatchingFile(mask, Date.Now))
        End Sub

        <Theory>
        <InlineData("job.log", "job.log")>
        <InlineData("job*.log", "job7.log")>
        <InlineData("\.\/job*.log", "\.\/sub/job7.log")>
        Public Sub MissingFileIsTailedFromItsStartOnceCreated(mask As String, created As String)
            Dim folder As String = NewFolder()
            ' A \.\ folder in the mask makes the wait take in its subfolders.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.Combine(folder, created)))
            Using monitor As New FileMonitor(IO.Path.Combine(folder, mask), False, False)
                Dim recorder As New Recorder(monitor)
                monitor.StartMonitoring()
                ' With no file yet, FileNotFound is the only status event; Started is not sent.
                Assert.Equal({FileMonitoringEventKind.FileNotFound}, recorder.Kinds())

                ' This file matches none of the masks, and it is written first so that a wrong
                ' pick would show.
                IO.File.WriteAllText(IO.Path.Combine(folder, "other.txt"), "not this" & vbLf)
                IO.File.WriteAllText(IO.Path.Combine(folder, created), "hello" & vbLf)

                Assert.True(WaitUntil(Function() recorder.Lines().Contains("hello")))
                ' Exactly one line shows that the new file is read from its start once.
                Assert.Equal({"hello"}, recorder.Lines())
                Assert.Equal(IO.Path.Combine(folder, created), recorder.Events.Last().FilePath)
            End Using
        End Sub

        <Fact>
        Public Sub FileNotComingWithinTheWaitStopsMonitoring()
            Using monitor As New FileMonitor(IO.Path.Combine(NewFolder(), "job.log"), False, False)
                Dim recorder As New Recorder(monitor)
                ' With a one-second wait, the single FileNotFound event reports WaitSeconds 1, and
                ' StopProcessMonitoring stays False until that wait runs out.
                monitor.StartMonitoring(fileWaitSearchTime_sec_p:=1)
                Assert.Equal(1, recorder.Events.Single().WaitSeconds)
                Assert.False(monitor.StopProcessMonitoring)

                ' Once the wait expires, the flag turns True, and both the message and
                ' StoppedWaitMonitoring are reported.
                Assert.True(WaitUntil(Function() monitor.StopProcessMonitoring, 5))
                Assert.Contains("File was not found within 1 seconds!", recorder.Messages())
                Assert.Contains(FileMonitoringEventKind.StoppedWaitMonitoring, recorder.Kinds())
            End Using
        End Sub

        <Theory>
        <InlineData(True)>
        <InlineData(False)>
        Public Sub DeletedFileStopsMonitoringAndUnderCmmStopMethodTheProcess(useCMMStopMethod As Boolean)
            Dim log As String = IO.Path.Combine(NewFolder(), "job.log")
            IO.File.WriteAllText(log, "")
            Using monitor As New FileMonitor(log, useCMMStopMethod, False)
                Dim recorder As New Recorder(monitor)
                monitor.StartMonitoring()
                IO.File.Delete(log)

                Assert.True(WaitUntil(Function() recorder.Kinds().Contains(FileMonitoringEventKind.StoppedMonitoring)))
                Assert.Equal({FileMonitoringEventKind.Started, FileMonitoringEventKind.Deleted, FileMonitoringEventKind.StoppedMonitoring}, recorder.Kinds())
                ' Waiting on equality covers both cases: with True the flag must turn on; with
                ' False it must stay off.
                Assert.True(WaitUntil(Function() monitor.StopProcessMonitoring = useCMMStopMethod))
            End Using
        End Sub

        <Fact>
        Public Sub RenamedFileStopsMonitoringAndEmptyMaskWatchesNothing()
            Dim log As String = IO.Path.Combine(NewFolder(), "job.log")
            IO.File.WriteAllText(log, "")
            Using monitor As New FileMonitor(log, True, False), unnamed As New FileMonitor("", False, False)
                Dim recorder As New Recorder(monitor), unnamedRecorder As New Recorder(unnamed)
                monitor.StartMonitoring()
                IO.File.Move(log, log & ".old")
                unnamed.StartMonitoring()

                Assert.True(WaitUntil(Function() recorder.Kinds().Contains(FileMonitoringEventKind.StoppedMonitoring)))
                Assert.Equal({"The file was renamed."}, recorder.Messages())
                Assert.False(monitor.StopProcessMonitoring)
                Assert.Equal({"Cannot monitor file, FilePath property is null or empty."}, unnamedRecorder.Messages())
                Assert.Single(unnamedRecorder.Events)
            End Using
        End Sub

        <Fact>
        Public Sub ConnectStringLineSetsTheTeamcenterServerIdOnce()
            Dim log As String = IO.Path.Combine(NewFolder(), "job.log")
            IO.File.WriteAllText(log, "Teamcenter Integration: The connect string is tctp://srv:1572/ID1" & vbLf)
            Using monitor As New FileMonitor(log, False, True), notKilling As New FileMonitor(log, False, False)
                monitor.StartMonitoring(True, 500)
                notKilling.StartMonitoring(True)
                ' No wait is used, so the existing line is parsed during StartMonitoring; the
                ' other monitor leaves TCServerID as "".
                Assert.Equal("srv:1572/ID1", monitor.TCServerID)
                Assert.Equal("", notKilling.TCServerID)

                ' A second connect string, even with different case and another id, must not
                ' replace the first id.
                IO.File.AppendAllText(log, "teamcenter integration: the connect string is TCTP://srv:1572/ID2" & vbLf)
                Threading.Thread.Sleep(1500)
                Assert.Equal("srv:1572/ID1", monitor.TCServerID)
            End Using
        End Sub

        <Fact>
        Public Sub FileMonitorStoppingEndsTheMonitoredProcess()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim monitor As IFileMonitor = New FileMonitor(IO.Path.Combine(NewFolder(), "job.log"), False, False)
                monitor.StartMonitoring(fileWaitSearchTime_sec_p:=1)

                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(SettingsForId(sleeper.Id), monitor)

                Assert.Equal(ProcessEndType.KillProcess, result.EndType)
                Assert.True(sleeper.WaitForExit(5000))
                ' The monitor is not in a Using block, so it is disposed here after the run.
                monitor.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub DeletedFileUnderCmmStopMethodEndsTheMonitoredProcess()
            Dim log As String = IO.Path.Combine(NewFolder(), "job.log")
            IO.File.WriteAllText(log, "")
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim monitor As IFileMonitor = New FileMonitor(log, True, False)
                monitor.StartMonitoring()
                ' Run blocks until the process ends, so it runs on a task. The pause lets its loop
                ' start before the file is deleted.
                Dim run = Task.Run(Function() New ProcessMonitor().Run(SettingsForId(sleeper.Id), monitor))
                Threading.Thread.Sleep(500)
                IO.File.Delete(log)

                ' Result blocks until Run returns. Deletion under the CMM stop method must have
                ' made it kill the process.
                Assert.Equal(ProcessEndType.KillProcess, run.Result.EndType)
                Assert.True(sleeper.WaitForExit(5000))
                monitor.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub LocatorStopsWaitingWhenTheFileMonitorStops()
            Dim monitor As IFileMonitor = New FileMonitor(IO.Path.Combine(NewFolder(), "job.log"), False, False)
            monitor.StartMonitoring(fileWaitSearchTime_sec_p:=1)
            Dim watch As Stopwatch = Stopwatch.StartNew()

            ' The locator would wait 30 seconds for a name that never runs. The monitor stops
            ' after one second, so FindProcess must give Nothing well under 10 seconds.
            Dim found As Process = New ProcessLocator().FindProcess(New ProcessByNameSpecification("pmnosuchname"), TimeSpan.FromSeconds(30), monitor)

            Assert.Null(found)
            Assert.True(watch.Elapsed < TimeSpan.FromSeconds(10))
            monitor.Dispose()
        End Sub

    End Class
End Namespace
