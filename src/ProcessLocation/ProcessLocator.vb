' Finds a running process that meets a specification, either with one pass over the current
' processes or by polling until a deadline. Either way the first match in the system's process
' order wins. It is logged and announced through ProcessLocated together with the file monitor
' passed in. The waiting form first raises WaitingForUpcomingProcess with the wait time. The
' located process, or Nothing when none matched, goes back to the caller.
Imports NLog

Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
Public Class ProcessLocator
    Implements IProcessLocator

    Private Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger()


    Public Function FindProcess(processSpecification As IProcessSpecification, ByRef fileMonitor_p As IFileMonitor) As Process Implements IProcessLocator.FindProcess
        Dim processToReturn As Process = Nothing
        ' Only one snapshot is taken, so a process started after this call is not seen.
        For Each onProcess As Process In Process.GetProcesses
            If processSpecification.Matches(onProcess) Then
                processToReturn = onProcess
                Exit For
            End If
        Next
        If processToReturn IsNot Nothing Then
            log.Debug("found Process {0}:{1} by specification {2}", processToReturn.ProcessName, processToReturn.Id, processSpecification)
            RaiseEvent ProcessLocated(Me, New ProcessLocatedEventArgs(processToReturn, fileMonitor_p))
        Else
            log.Debug("no process found matching specification {0}", processSpecification)
        End If
        Return processToReturn
    End Function


    Public Function FindProcess(processSpecification As IProcessSpecification, waitForProcess As TimeSpan, ByRef fileMonitor_p As IFileMonitor) As Process Implements IProcessLocator.FindProcess
        Dim processToReturn As Process = Nothing
        Dim doneCurrent As New List(Of VALSALOR.Tools.ProcessMonitoring.ProcessExtensions.ProcessNameAndId)
        RaiseEvent WaitingForUpcomingProcess(Me, New WaitingForUpcomingProcessEventArgs(waitForProcess))
        Dim toDate As Date = Date.Now.Add(waitForProcess)
        ' The body runs at least once, so a zero wait still makes one full scan. Passes repeat
        ' about every 10 ms until the deadline.
        Do
            For Each onProcess As Process In Process.GetProcesses()
                If Not doneCurrent.Contains(VALSALOR.Tools.ProcessMonitoring.ProcessExtensions.GetProcessNameAndId(onProcess)) Then
                    If processSpecification.Matches(onProcess) Then
                        processToReturn = onProcess
                        Exit Do
                    End If
                End If
                ' Each process object that did not match is disposed before the next one is
                ' checked; the matched one is left open for the caller.
                onProcess.Dispose()
            Next
            ' When the monitor's StopProcessMonitoring is set, the wait ends after a pass that
            ' found nothing.
            If fileMonitor_p IsNot Nothing AndAlso fileMonitor_p.StopProcessMonitoring Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(10)
        Loop Until Date.Now > toDate

        If processToReturn IsNot Nothing Then
            ' Elapsed time is the wait minus what was left: with a 5000 ms wait and 1200 ms left,
            ' it logs 3800.
            log.Debug("found Process {0}:{1} by specification {2} after waiting {3}ms for it", processToReturn.ProcessName, processToReturn.Id, processSpecification, waitForProcess.Subtract(toDate.Subtract(Date.Now)).TotalMilliseconds)
            RaiseEvent ProcessLocated(Me, New ProcessLocatedEventArgs(processToReturn, fileMonitor_p))
        Else
            log.Debug("no process found matching specification {0} while waiting {1}ms for it", processSpecification, waitForProcess.TotalMilliseconds)
        End If
        Return processToReturn
    End Function

    Public Event WaitingForUpcomingProcess(sender As Object, e As WaitingForUpcomingProcessEventArgs) Implements IProcessLocator.WaitingForUpcomingProcess
    Public Event ProcessLocated(sender As Object, e As ProcessLocatedEventArgs) Implements IProcessLocator.ProcessLocated
End Class
End Namespace
