' Tests start processes and measure their CPU share: run them one at a time, so they do not
' compete for the cores.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Namespace VALSALOR.Tools.ProcessMonitoring.Tests
    ''' <summary>
    ''' Processes and folders of the tests' own.
    ''' </summary>
    Public Module TestProcesses

        ''' <summary>
        ''' A copy of a program under the given name, by default one no other process has, so a search
        ''' by name finds only it.
        ''' </summary>
        Public Function CopyOf(program As String, Optional name As String = Nothing) As String
            If name Is Nothing Then name = "pm" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim path As String = IO.Path.Combine(NewFolder(), name)
            IO.File.Copy(program, path)
            IO.File.SetUnixFileMode(path, IO.UnixFileMode.UserRead Or IO.UnixFileMode.UserWrite Or IO.UnixFileMode.UserExecute)
            Return path
        End Function

        ''' <summary>
        ''' A shell that keeps one core busy.
        ''' </summary>
        Public Function StartBusy() As Process
            Return Process.Start("sh", "-c ""while :; do :; done""")
        End Function

        ''' <summary>
        ''' Waits until the condition holds or the seconds have passed, and tells whether it holds.
        ''' </summary>
        Public Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
            Dim deadline As Date = Date.Now.AddSeconds(seconds)
            Do Until condition() OrElse Date.Now > deadline
                Threading.Thread.Sleep(50)
            Loop
            Return condition()
        End Function

        Public Function NewFolder() As String
            Return IO.Directory.CreateTempSubdirectory("pmtest").FullName
        End Function

        Public Function SettingsForId(processId As Integer) As Configuration.MonitoringSettings
            Dim settings As New Configuration.MonitoringSettings
            settings.ProcessSpecification.ProcessId = processId
            Return settings
        End Function

    End Module
End Namespace
