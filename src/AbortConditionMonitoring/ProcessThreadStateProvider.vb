' Reports the state of one thread of an observed process: its id, its CPU usage as a share of one
' core, and whether it is gone. Initialize must run first, since every member reads the stored
' ProcessThread and process provider. Exit detection combines the process's own state with its
' current thread list.
Imports NLog

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public Class ProcessThreadStateProvider : Implements IProcessThreadStateProvider

    Private Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger()

    Private process As IProcessStateProvider
    Private processThread As ProcessThread

    Public Sub Initialize(processThread As ProcessThread, process As IProcessStateProvider) Implements IProcessThreadStateProvider.Initialize
        Me.processThread = processThread
        Me.process = process
    End Sub

    Public ReadOnly Property ThreadId As Integer Implements IProcessThreadStateProvider.ThreadId
        Get
            Return processThread.Id
        End Get
    End Property

    ''' <summary>
    ''' Measures usage between two calls, and the Static locals are kept per instance, so each
    ''' thread's provider keeps its own last sample. The first call only stores a sample and returns
    ''' -1. For example, 250 ms of thread time over 500 ms of wall time gives 100 / 500 * 250 = 50.
    ''' On failure it logs the thread's state and the ids of the process's current threads, then
    ''' returns -1.
    ''' </summary>
    Public Function GetCpuCoreUsagePercent() As Double Implements IProcessThreadStateProvider.GetCpuCoreUsagePercent
        Static lastLookTimestamp As DateTime = DateTime.MinValue
        Static lastLookProcessorTime As TimeSpan = TimeSpan.MinValue

        Dim cpuUsagePercent_loc As Double = -1.0

        Try
            If lastLookProcessorTime <> TimeSpan.MinValue Then
                Dim wallTimeInModeSinceLastLook As TimeSpan = DateTime.Now.Subtract(lastLookTimestamp)
                Dim processorTimeInModeSinceLastLook As TimeSpan = processThread.TotalProcessorTime.Subtract(lastLookProcessorTime)
                cpuUsagePercent_loc = 100 / wallTimeInModeSinceLastLook.TotalMilliseconds * processorTimeInModeSinceLastLook.TotalMilliseconds
            End If

            lastLookTimestamp = DateTime.Now
            lastLookProcessorTime = processThread.TotalProcessorTime
        Catch ex As Exception
            log.Warn("cannot get cpuCoreUsagePercent of the monitored thread #{0} with threadState {1}!", processThread.Id, processThread.ThreadState)
            For Each pt As ProcessThread In process.GetProcessThreads()
                log.Info("current ProcessThread: #{0}", pt.Id)
            Next
            cpuUsagePercent_loc = -1
        End Try
        Return cpuUsagePercent_loc
    End Function

    Public ReadOnly Property HasExited As Boolean Implements IProcessThreadStateProvider.HasExited
        Get
            ' The id check comes before ThreadState, so a thread no longer listed by the process
            ' counts as exited without its state being read.
            If process.HasExited Then Return True
            If Not ThreadIsAttachedToProcess() Then Return True
            Return processThread.ThreadState = ThreadState.Terminated
        End Get
    End Property

    Private Function ThreadIsAttachedToProcess() As Boolean
        For Each pt As ProcessThread In process.GetProcessThreads()
            If pt.Id = processThread.Id Then Return True
        Next
        Return False
    End Function

End Class
End Namespace
