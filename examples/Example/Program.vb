Imports VALSALOR.Tools.ProcessMonitoring
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.Results

''' <summary>
''' Starts the program named on the command line, monitors it under a runtime limit in seconds,
''' prints the events and the result, and writes the results file:
'''   Example SECONDS PROGRAM [ARGUMENTS...]
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 when the seconds or the program is missing, and otherwise 0 whatever the
    ''' monitoring result is. A non-numeric SECONDS value makes CInt throw.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example SECONDS PROGRAM [ARGUMENTS...]")
            Return 2
        End If
        ' The file name is fixed, so every run writes to the same path in the temp folder.
        Dim resultsFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "ProcessMonitoringExample.xml")

        ' The arguments after the program are passed one by one. The Using block disposes only the
        ' Process object and does not end the program.
        Using started As Process = Process.Start(args(1), args.Skip(2))
            Dim settings As New MonitoringSettings
            settings.ProcessSpecification.ProcessId = started.Id
            settings.ProcessSpecification.waitForProcess = TimeSpan.FromSeconds(5)
            ' For "30", CInt gives 30 and the limit is 30 s. Every other rule keeps its default
            ' and stays off.
            settings.TerminationTriggerRules.runtimeLimit = TimeSpan.FromSeconds(CInt(args(0)))

            Dim pm As New ProcessMonitor
            ' The handlers are attached before Run so that events raised during monitoring are
            ' printed.
            AddHandler pm.SearchingForProcess, Sub(s, e) Console.WriteLine($"searching: waiting up to {e.WaitTime.TotalSeconds} s")
            AddHandler pm.ProcessLocated, Sub(s, e) Console.WriteLine($"located: {e.Process.ProcessName} ({e.Process.Id})")
            AddHandler pm.ProcessMonitoringStarted, Sub(s, e) Console.WriteLine("started: monitoring")
            AddHandler pm.AbortConditionMonitorTriggered, Sub(s, e) Console.WriteLine($"triggered: {e.FriendlyName} ({e.ParamsString}): {e.InAbortCondition}")
            AddHandler pm.KillingProcess, Sub(s, e) Console.WriteLine($"killing: {e.Process.Id}")

            ' The result fields are read only after Run has returned.
            Dim result As ProcessMonitoringResults = pm.Run(settings, Nothing, resultsFile)

            Console.WriteLine($"end type: {result.EndType}")
            Console.WriteLine($"exit code: {result.ExitCode}")
            Console.WriteLine($"reason: {result.TerminateReason}")
            Console.WriteLine($"kill: {result.KillProcessResult}")
            Console.WriteLine($"results file: {resultsFile}")
        End Using
        Return 0
    End Function

End Module
