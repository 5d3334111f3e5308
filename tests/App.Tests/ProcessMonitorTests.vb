Imports Xunit
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.Results

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    Public Class ProcessMonitorTests

        <Fact>
        Public Sub RuntimeLimitEndsProcessFoundById()
            Using sleeper As Process = Process.Start("sleep", "30")
                Dim settings As New MonitoringSettings
                settings.ProcessSpecification.ProcessId = sleeper.Id
                settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromSeconds(1)

                Dim result As ProcessMonitoringResults = New ProcessMonitor().Run(settings, Nothing)

                Assert.Equal(ProcessEndType.KillProcess, result.EndType)
                Assert.Contains("runtime limit", result.TerminateReason)
                Assert.True(sleeper.WaitForExit(5000))
            End Using
        End Sub

    End Class
End Namespace
