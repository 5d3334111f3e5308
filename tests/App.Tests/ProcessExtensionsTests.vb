Imports Xunit

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    ''' <summary>
    ''' Each test starts real sleep processes and checks both the text returned by the kill helpers
    ''' and that the process really exits.
    ''' </summary>
    Public Class ProcessExtensionsTests

        <Fact>
        Public Sub KillProcessEndsProcessWithOneOkLine()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim text As String = ProcessExtensions.KillProcess(Process.GetProcessById(sleeper.Id))

                ' The line holds a timestamp of 2, 2 and 4 digits plus a time, then the id, the
                ' name, the kill method used and "OK".
                Assert.Matches("^\d\d\.\d\d\.\d{4} \d\d:\d\d:\d\d Process \[\d+\]\[sleep\] killed \[via [^\]]+\]: OK$", text)
                Assert.True(sleeper.WaitForExit(5000))
            End Using
        End Sub

        <Fact>
        Public Sub KillProcessOfAProcessThatEndedBeforeGivesALineWithoutName()
            Using ended As Process = Process.Start("sleep", "0.3")
                ' The Process object is taken while the process runs; after it exits, the name is
                ' empty and the method is Process.Kill(), yet the result is still OK.
                Dim byId As Process = Process.GetProcessById(ended.Id)
                ended.WaitForExit()

                Assert.EndsWith($" Process [{ended.Id}][] killed [via Process.Kill()]: OK", ProcessExtensions.KillProcess(byId))
            End Using
        End Sub

        <Fact>
        Public Sub KillChildProcessesIfStillRunningWaitsThenEndsTheRunningOnes()
            Using running As Process = Process.Start("sleep", "30"), ended As Process = Process.Start("sleep", "0")
                ended.WaitForExit()
                Dim children As New Dictionary(Of Integer, Date) From {{running.Id, Date.Now}, {ended.Id, Date.Now}}
                Dim watch As Stopwatch = Stopwatch.StartNew()

                ' With 1 passed, the call takes at least one second. Only the child still running
                ' gets a line, so the one that already ended produces no text.
                Dim text As String = ProcessExtensions.KillChildProcessesIfStillRunning(children, 1)

                Assert.True(watch.Elapsed >= TimeSpan.FromSeconds(1))
                Assert.Single(text.Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries))
                Assert.Contains($"[{running.Id}][sleep]", text)
                Assert.True(running.WaitForExit(5000))
            End Using
        End Sub

        <Fact>
        Public Sub KillProcessTreeEndsRoot()
            Using root As Process = Process.Start("sleep", "30")
                Dim text As String = ProcessExtensions.KillProcessTree(Process.GetProcessById(root.Id), 0)

                Assert.Contains($"[{root.Id}][sleep] killed", text)
                Assert.True(root.WaitForExit(5000))
            End Using
        End Sub

        <Fact>
        Public Sub ProcessNameAndIdComparesIdAndNameAndShowsBoth()
            Dim a As New ProcessExtensions.ProcessNameAndId With {.Id = 12, .Name = "app"}

            ' Equality needs the same Id and the same Name, with case counting: "app" and "App"
            ' differ.
            Assert.True(a = New ProcessExtensions.ProcessNameAndId With {.Id = 12, .Name = "app"})
            Assert.True(a <> New ProcessExtensions.ProcessNameAndId With {.Id = 12, .Name = "App"})
            Assert.True(a <> New ProcessExtensions.ProcessNameAndId With {.Id = 13, .Name = "app"})
            Assert.False(a.Equals(CObj(12)))
            ' A Nothing process does not map to Empty.
            Assert.NotEqual(ProcessExtensions.ProcessNameAndId.Empty, ProcessExtensions.GetProcessNameAndId(Nothing))
            Assert.Equal("app (12)", a.DisplayText)
        End Sub

    End Class
End Namespace
