Imports Xunit
Imports VALSALOR.Tools.ProcessMonitoring.ProcessLocation

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    ''' <summary>
    ''' Checks how a ProcessSpecification chooses its match and how the locator behaves when nothing
    ''' matches.
    ''' </summary>
    Public Class ProcessLocationTests

        <Fact>
        Public Sub IdWinsOverNameAndAnEmptySpecificationMatchesNothing()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim factory As New ProcessSpecificationFactory
                Dim byId As New Configuration.ProcessSpecification With {.ProcessId = sleeper.Id, .ProcessName = "pmothername"}
                Dim byNameAnyParent As New Configuration.ProcessSpecification With {.ProcessName = "sleep", .parentProcessId = -1}
                Dim running As Process = Process.GetProcessById(sleeper.Id)

                ' A set ProcessId decides the match even though the name differs.
                Assert.True(factory.GetProcessSpecification(byId).Matches(running))
                Assert.True(factory.GetProcessSpecification(byNameAnyParent).Matches(running))
                ' A default specification, with neither id nor name set, matches nothing.
                Assert.False(factory.GetProcessSpecification(New Configuration.ProcessSpecification).Matches(running))
                sleeper.Kill()
                sleeper.WaitForExit()
                ' After the process exits, the id match fails for the Process object taken while
                ' it ran.
                Assert.False(factory.GetProcessSpecification(byId).Matches(running))
            End Using
        End Sub

        <Fact>
        Public Sub WaitingLocatorGivesNothingAfterTheWaitTime()
            Dim locator As New ProcessLocator
            Dim located As Boolean = False
            AddHandler locator.ProcessLocated, Sub(s, e) located = True
            Dim watch As Stopwatch = Stopwatch.StartNew()

            ' No file monitor is passed, so only the wait time can end the search. The full second
            ' must pass without ProcessLocated.
            Dim found As Process = locator.FindProcess(New ProcessByNameSpecification("pmnosuchname"), TimeSpan.FromSeconds(1), Nothing)

            Assert.Null(found)
            Assert.False(located)
            Assert.True(watch.Elapsed >= TimeSpan.FromSeconds(1))
        End Sub

    End Class
End Namespace
