' Applies a per-thread core usage limit to every thread of a process by keeping one single-thread
' monitor per thread id. A background loop started by StartMonitoringAsync rescans the process
' about once a second. It drops monitors whose threads have exited, adds monitors for new threads,
' and forwards their events as its own. The triggered state and abort reason are read from
' whichever child monitors are current. StopMonitoring ends the loop but leaves the children as
' they are until Dispose.
Imports NLog

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public NotInheritable Class ThreadCpuCoreUsageAbortConditionMonitor : Implements IAbortConditionMonitor

    Private Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger()

#Region "IAbortConditionMonitor"

    Public Event ProcessMonitoringStarted As IAbortConditionMonitor.ProcessMonitoringStartedEventHandler Implements IAbortConditionMonitor.ProcessMonitoringStarted

    Public Event AbortConditionMonitorTriggered As IAbortConditionMonitor.AbortConditionMonitorTriggeredEventHandler Implements IAbortConditionMonitor.AbortConditionMonitorTriggered

#End Region

    ''' <summary>
    ''' Shared with every child monitor and thread provider; its thread list drives both the rescans
    ''' and each child's exit check.
    ''' </summary>
    Private processToMonitor As IProcessStateProvider
    ''' <summary>
    ''' Keyed by thread id. Only the monitoring thread adds and removes entries; other threads read
    ''' them meanwhile, so the dictionary is a concurrent one, whose Values is a snapshot.
    ''' </summary>
    Private SingleThreadMonitors As Generic.IDictionary(Of Integer, SingleThreadCpuCoreUsageAbortConditionMonitor) = New Concurrent.ConcurrentDictionary(Of Integer, SingleThreadCpuCoreUsageAbortConditionMonitor)
    ''' <summary>
    ''' These three values are handed unchanged to each new child monitor.
    ''' </summary>
    Private usagePercent_lp As Double
    Private maximumTimespan As TimeSpan
    Private averagingTimespan As TimeSpan

    Sub New(processToMonitor As IProcessStateProvider, usagePercent As Double, maximumTimespan As TimeSpan, averagingTimespan As TimeSpan)
        Me.processToMonitor = processToMonitor
        Me.usagePercent_lp = usagePercent
        Me.maximumTimespan = maximumTimespan
        Me.averagingTimespan = averagingTimespan
    End Sub

#Region "background monitoring"
    Private monitoringThread As Threading.Thread = Nothing
    Private stopMonitoringRequested_lp As Boolean = False
    Private isRunning_lp As Boolean = False

    ''' <summary>
    ''' Only one loop thread may exist, and a second call only logs a warning. The stop flag is
    ''' cleared first so a flag left over from an earlier stop does not end the new loop at once.
    ''' </summary>
    Public Sub StartMonitoringAsync() Implements IAbortConditionMonitor.StartMonitoringAsync
        If monitoringThread Is Nothing Then
            log.Debug("starting monitoring thread now")
            StopMonitoringRequested = False
            monitoringThread = New Threading.Thread(AddressOf StartMonitorProcessThreads)
            monitoringThread.Start()
        Else
            log.Warn("cannot start Monitoring, the thread exists")
        End If
    End Sub

    ''' <summary>
    ''' Blocks until the loop returns, which takes the rest of the current pass plus at most one 10
    ''' ms sleep slice. Clearing the thread afterwards lets StartMonitoringAsync start a new one.
    ''' </summary>
    Public Sub StopMonitoring() Implements IAbortConditionMonitor.StopMonitoring
        If monitoringThread IsNot Nothing Then
            log.Debug("stopping monitoring thread...")
            StopMonitoringRequested = True
            monitoringThread.Join()
            monitoringThread = Nothing
            log.Info("monitoring thread stopped!")
        Else
            log.Warn("cannot stop monitoring, no thread exists")
        End If
    End Sub

    Public Property StopMonitoringRequested As Boolean
        Get
            Return stopMonitoringRequested_lp
        End Get
        Set(value As Boolean)
            stopMonitoringRequested_lp = value
        End Set
    End Property

    Private Sub StartMonitorProcessThreads()
        ' Set on the loop thread, so IsRunning can still read False shortly after
        ' StartMonitoringAsync returns.
        isRunning_lp = True
        Do While Not StopMonitoringRequested
            'remove monitors for outdated threads
            Dim outdatedThreadMonitors As New Generic.List(Of SingleThreadCpuCoreUsageAbortConditionMonitor)
            For Each singleThreadMonitor As SingleThreadCpuCoreUsageAbortConditionMonitor In Me.SingleThreadMonitors.Values
                If singleThreadMonitor.MonitoredThread.HasExited Then
                    log.Debug("the thread #{0} has exited, the corresponding monitor will be stopped", singleThreadMonitor.MonitoredThread.ThreadId)
                    outdatedThreadMonitors.Add(singleThreadMonitor)
                End If
            Next
            ' Removing an exited thread's monitor also drops its triggered state from
            ' AbortConditionTriggered and AbortReason.
            For Each singleThreadMonitor As SingleThreadCpuCoreUsageAbortConditionMonitor In outdatedThreadMonitors
                log.Debug("removing monitor for thread #{0}", singleThreadMonitor.MonitoredThread.ThreadId)
                Me.SingleThreadMonitors.Remove(singleThreadMonitor.MonitoredThread.ThreadId)
                singleThreadMonitor.StopMonitoring()
            Next


            'add new monitors for new threads
            For Each thread As ProcessThread In processToMonitor.GetProcessThreads()
                ' Ids already in the dictionary are skipped, so each live thread id gets one
                ' monitor.
                If Not Me.SingleThreadMonitors.ContainsKey(thread.Id) Then
                    'create Monitor
                    Dim threadProvider As New ProcessThreadStateProvider
                    ' The provider gets the process provider too, because its exit check looks the
                    ' thread id up in the process's current thread list.
                    threadProvider.Initialize(thread, processToMonitor)
                    Dim singleThreadMonitor As New SingleThreadCpuCoreUsageAbortConditionMonitor(processToMonitor, threadProvider, usagePercent_lp, maximumTimespan, averagingTimespan)
                    Me.SingleThreadMonitors.Add(thread.Id, singleThreadMonitor)

                    'forward events
                    AddHandler singleThreadMonitor.ProcessMonitoringStarted, AddressOf SingleThreadMonitorProcessMonitoringStarted
                    AddHandler singleThreadMonitor.AbortConditionMonitorTriggered, AddressOf SingleThreadMonitorAbortConditionMonitorTriggered
                    singleThreadMonitor.StartMonitoringAsync()
                End If
            Next

            ' 100 sleeps of 10 ms give about one second between rescans while still noticing a
            ' stop request within 10 ms.
            For i As Integer = 1 To 100
                Threading.Thread.Sleep(10)
                If Me.StopMonitoringRequested Then
                    'exit faster
                    Exit For
                End If
            Next
        Loop
        isRunning_lp = False
    End Sub

    Private Sub SingleThreadMonitorProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs)
        ' The child monitor is passed on as sender, so subscribers can tell which thread's monitor
        ' raised the event.
        RaiseEvent ProcessMonitoringStarted(sender, e)
    End Sub

    Private Sub SingleThreadMonitorAbortConditionMonitorTriggered(sender As Object, e As AbortConditionMonitorTriggeredEventArgs)
        RaiseEvent AbortConditionMonitorTriggered(sender, e)
    End Sub

#End Region

    Public ReadOnly Property IsRunning As Boolean Implements IAbortConditionMonitor.IsRunning
        Get
            Return isRunning_lp
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any current child is triggered. With no children, for example before the
    ''' first scan, it is False.
    ''' </summary>
    Public ReadOnly Property AbortConditionTriggered As Boolean Implements IAbortConditionMonitor.AbortConditionTriggered
        Get
            For Each singleThreadMonitor As SingleThreadCpuCoreUsageAbortConditionMonitor In Me.SingleThreadMonitors.Values
                If singleThreadMonitor.AbortConditionTriggered Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property AbortReason As String Implements IAbortConditionMonitor.AbortReason
        Get
            For Each singleThreadMonitor As SingleThreadCpuCoreUsageAbortConditionMonitor In Me.SingleThreadMonitors.Values
                ' Returns the reason of the first triggered child in the dictionary's enumeration
                ' order, so with several triggered threads only one reason is reported.
                If singleThreadMonitor.AbortConditionTriggered Then Return singleThreadMonitor.AbortReason
            Next
            Return "no abort reason set"
        End Get
    End Property

    Public Function GetMonitorConditionsInfo() As List(Of String) Implements IAbortConditionMonitor.GetMonitorConditionsInfo
        Dim infos As New List(Of String)
        ' One summary line built from the shared parameters; it does not list individual threads.
        infos.Add($" - Thread Core Usage.: is higher then {usagePercent_lp}%  max. {maximumTimespan.TotalSeconds} Seconds")
        Return infos
    End Function

    ''' <summary>
    ''' The loop is stopped first, so no child monitor is added after the children are disposed.
    ''' StopMonitoring logs a warning if monitoring was never started or is already stopped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopMonitoring()
        ' Children are disposed but stay in the dictionary.
        For Each singleThreadMonitor As SingleThreadCpuCoreUsageAbortConditionMonitor In Me.SingleThreadMonitors.Values
            singleThreadMonitor.Dispose()
        Next
    End Sub
End Class
End Namespace
