' Runs an abort condition supplied by a subclass on its own thread, and latches a triggered flag
' once that condition has stayed true longer than a maximum span. StartMonitoringAsync creates the
' thread that runs StartMonitoring. That loop samples GetCurrentMonitorAbortConditionState once
' per averaging window, raises AbortConditionMonitorTriggered on each change of the sampled state,
' and records when the current true period began. StopMonitoring sets the stop flag, joins the
' thread and raises a final false event. The triggered, running and true-since values each have
' their own ReaderWriterLock so other threads can read them while the loop runs, while the stop
' flag uses memory barriers instead.
Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public MustInherit Class AbortConditionMonitorBase : Implements IAbortConditionMonitor

#Region "protected fields"

    Protected Shared ReadOnly log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#End Region

#Region "private fields"

    Private ReadOnly averagingTimespan As TimeSpan
    Private ReadOnly maximumTimespan As TimeSpan
    Private monitoringThread As Threading.Thread
    Private ReadOnly AbortConditionTriggeredLock As Threading.ReaderWriterLock
    Private AbortConditionTriggered_lp As Boolean
    Private stopMonitoringRequested_lp As Boolean
    Private ReadOnly isRunningLock As Threading.ReaderWriterLock
    Private isRunning_lp As Boolean
    Private ReadOnly abortConditionTrueSinceLock As Threading.ReaderWriterLock
    ''' <summary>
    ''' DateTime.MinValue means no true period is in progress, and every getter and setter below
    ''' compares against it.
    ''' </summary>
    Private abortConditionTrueSince_lp As DateTime
    ''' <summary>
    ''' Guards the one-time computation of the end time limit, since GetMonitorConditionsInfo may be
    ''' called from several threads.
    ''' </summary>
    Private ReadOnly endTimeLimitLock As New Object()
    Private endTimeLimitInitialized As Boolean
    Private endTimeLimitDate As DateTime
    Private endTimeLimitText As String

#End Region

#Region "abstract functions"

    Protected MustOverride Function GetFriendlyName() As String
    Protected MustOverride Function GetParamsString() As String
    Protected MustOverride Function GetAbortReason() As String
    Protected MustOverride Function GetCurrentMonitorAbortConditionState() As Boolean

#End Region

    ''' <summary>
    ''' maximumTimespan is how long the condition must stay true before it triggers;
    ''' averagingTimespan is the pause between two samples.
    ''' </summary>
    Protected Sub New(maximumTimespan As TimeSpan, averagingTimespan As TimeSpan)
        monitoringThread = Nothing
        AbortConditionTriggeredLock = New Threading.ReaderWriterLock()
        AbortConditionTriggered_lp = False
        stopMonitoringRequested_lp = False
        isRunningLock = New Threading.ReaderWriterLock()
        isRunning_lp = False
        abortConditionTrueSinceLock = New Threading.ReaderWriterLock()
        abortConditionTrueSince_lp = DateTime.MinValue
        Me.maximumTimespan = maximumTimespan
        Me.averagingTimespan = averagingTimespan
    End Sub

#Region "IAbortConditionMonitor (public)"

    ''' <summary>
    ''' While a thread object exists this only logs a warning, so a second start needs a
    ''' StopMonitoring first; this is also the only place the latched triggered flag is cleared.
    ''' </summary>
    Public Sub StartMonitoringAsync() Implements IAbortConditionMonitor.StartMonitoringAsync
        If monitoringThread Is Nothing Then
            log.Debug("starting monitoring thread now")
            ' The triggered and stop flags and the true-since timestamp are cleared here without
            ' taking their locks, since no monitoring thread is running yet.
            AbortConditionTriggered_lp = False
            stopMonitoringRequested_lp = False
            abortConditionTrueSince_lp = DateTime.MinValue
            monitoringThread = New Threading.Thread(AddressOf StartMonitoring)
            monitoringThread.Start()
        Else
            log.Warn("cannot start Monitoring, the thread exists")
        End If
    End Sub

    Public Sub StopMonitoring() Implements IAbortConditionMonitor.StopMonitoring
        If monitoringThread IsNot Nothing Then
            log.Debug("stopping monitoring thread...")
            ' The flag is set before Join so the inner wait of the loop ends within about 10 ms
            ' and the outer loop exits; Join then blocks until SetIsRunning(False) has run.
            StopMonitoringRequested = True
            monitoringThread.Join()
            monitoringThread = Nothing
            ' Raised on the caller's thread with InAbortCondition False, whatever the last sampled
            ' state was, so listeners always get a final cleared event.
            RaiseEvent AbortConditionMonitorTriggered(Me, New AbortConditionMonitorTriggeredEventArgs(False, GetFriendlyName(), GetParamsString()))
            log.Info("monitoring thread stopped!")
        Else
            log.Warn("cannot stop monitoring, no thread exists")
        End If
    End Sub

    Public ReadOnly Property AbortReason As String Implements IAbortConditionMonitor.AbortReason
        Get
            ' The subclass reason is asked for only after the latch is set; before that the text
            ' is "none".
            Return If(AbortConditionTriggered, GetAbortReason(), "none")
        End Get
    End Property

    Public Function GetMonitorConditionsInfo() As List(Of String) Implements IAbortConditionMonitor.GetMonitorConditionsInfo
        Dim info As New List(Of String)
        SyncLock endTimeLimitLock
            If Not endTimeLimitInitialized Then
                ' Computed once from the start time of the monitoring program, not of the watched
                ' process, so the limit shown stays fixed. Example: a start at 08:00:00 with
                ' maximumTimespan 3600 s gives 09:00:00, and at 08:15:30 the remaining text reads
                ' "0 d, 0 hr, 44 min, 30 sec".
                endTimeLimitDate = Tools_cls.ProcessMonitorStartTime.AddSeconds(maximumTimespan.TotalSeconds)
                endTimeLimitText = endTimeLimitDate.ToString("dd.MM.yyyy HH:mm:ss")
                endTimeLimitInitialized = True
            End If
        End SyncLock
        ' After the limit has passed the span is negative, and each component prints with a minus
        ' sign.
        Dim timespan As TimeSpan = endTimeLimitDate - DateTime.Now
        Dim remainingTime As String = String.Format("{0} d, {1} hr, {2} min, {3} sec", timespan.Days.ToString(),
            timespan.Hours.ToString(), timespan.Minutes.ToString(), timespan.Seconds.ToString())
        ' Labels are padded with dots or cut to 18 characters so the colons line up.
        info.Add($" - {Tools_cls.StringFixLen(GetFriendlyName(), 18, "."c)}: {GetParamsString()}  max. {maximumTimespan.TotalSeconds} Seconds")
        info.Add($" - {Tools_cls.StringFixLen("End Time Limit", 18, "."c)}: {endTimeLimitText}")
        info.Add($" - {Tools_cls.StringFixLen("Max Remaining Time", 18, "."c)}: {remainingTime}")
        Return info
    End Function

    Public Event ProcessMonitoringStarted As IAbortConditionMonitor.ProcessMonitoringStartedEventHandler Implements IAbortConditionMonitor.ProcessMonitoringStarted

    Public Event AbortConditionMonitorTriggered As IAbortConditionMonitor.AbortConditionMonitorTriggeredEventHandler Implements IAbortConditionMonitor.AbortConditionMonitorTriggered

    Public ReadOnly Property AbortConditionTriggered As Boolean Implements IAbortConditionMonitor.AbortConditionTriggered
        Get
            AbortConditionTriggeredLock.AcquireReaderLock(10)
            Dim abortConditionTriggeredLp As Boolean = AbortConditionTriggered_lp
            AbortConditionTriggeredLock.ReleaseReaderLock()
            Return abortConditionTriggeredLp
        End Get
    End Property

#End Region

#Region "private"

    ''' <summary>
    ''' Only ever sets True and nothing in the loop clears it, so once triggered it stays triggered
    ''' until the next StartMonitoringAsync.
    ''' </summary>
    Private Sub SetAbortConditionTriggered()
        AbortConditionTriggeredLock.AcquireWriterLock(10)
        AbortConditionTriggered_lp = True
        AbortConditionTriggeredLock.ReleaseWriterLock()
    End Sub

    Private Sub StartMonitoring()
        SetIsRunning(True)
        Dim abortConditionState As Boolean = False
        RaiseEvent ProcessMonitoringStarted(Me, New ProcessMonitoringStartedEventArgs())
        ' The thread is named after the started event has been raised, so handlers of that event
        ' run on a thread that has no name yet.
        Threading.Thread.CurrentThread.Name = GetFriendlyName()
        Do
            Dim monitoringIsInAbortCondition As Boolean = GetCurrentMonitorAbortConditionState()
            ' Events fire only when a sample differs from the previous one, starting from False,
            ' so a condition that is false from the start raises nothing.
            If abortConditionState <> monitoringIsInAbortCondition Then
                If monitoringIsInAbortCondition Then
                    RaiseEvent AbortConditionMonitorTriggered(Me, New AbortConditionMonitorTriggeredEventArgs(True, GetFriendlyName(), GetParamsString()))
                Else
                    RaiseEvent AbortConditionMonitorTriggered(Me, New AbortConditionMonitorTriggeredEventArgs(False, GetFriendlyName(), GetParamsString()))
                End If

                abortConditionState = monitoringIsInAbortCondition
            End If

            ' Example with maximumTimespan 60 s and averagingTimespan 5 s: the first true sample
            ' at 12:00:00 stores that time. At 12:01:00 the span is exactly 60 s, which is not
            ' greater, so the trigger waits for the sample near 12:01:05.
            If monitoringIsInAbortCondition Then
                ' is true -> save timestamp if not already saved
                If Not AbortConditionTrueSinceIsSet() Then
                    log.Trace("SetAbortConditionTrueSince")
                    SetAbortConditionTrueSince(DateTime.Now)
                End If

                ' check if trueSince + maxTimespan is passed
                If GetAbortConditionTrueTimespan() > maximumTimespan Then
                    log.Trace("SetAbortConditionTriggered")
                    SetAbortConditionTriggered()
                End If
            ElseIf GetAbortConditionTrueTimespan() <> TimeSpan.MinValue Then
                ' not true -> reset timestamp
                log.Trace("clearing AbortConditionTrueSince")
                ' A single false sample restarts the count, so the condition must hold on every
                ' sample across the whole maximum span.
                ClearAbortConditionTrueSince()
            End If

            ' The window is measured from now, after the condition check, so one sampling period
            ' is the averaging span plus the time the check itself takes.
            Dim averagingFinished As DateTime = DateTime.Now.Add(averagingTimespan)
            Do
                ' Sleeping in 10 ms steps rather than one long sleep lets StopMonitoring end the
                ' wait quickly.
                Threading.Thread.Sleep(10)
            Loop While Not StopMonitoringRequested AndAlso DateTime.Compare(DateTime.Now, averagingFinished) <= 0
        Loop While Not StopMonitoringRequested

        SetIsRunning(False)
    End Sub

    ''' <summary>
    ''' Read and written without a lock; the full memory barriers keep the loop from working on a
    ''' stale cached value.
    ''' </summary>
    Private Property StopMonitoringRequested As Boolean
        Get
            Dim stopMonitoringRequestedLp As Boolean = stopMonitoringRequested_lp
            Threading.Thread.MemoryBarrier()
            Return stopMonitoringRequestedLp
        End Get
        Set(value As Boolean)
            Threading.Thread.MemoryBarrier()
            stopMonitoringRequested_lp = value
        End Set
    End Property

    Public ReadOnly Property IsRunning As Boolean Implements IAbortConditionMonitor.IsRunning
        Get
            ' The 10 passed here is the lock timeout in milliseconds.
            isRunningLock.AcquireReaderLock(10)
            Dim isRunningLp As Boolean = isRunning_lp
            isRunningLock.ReleaseReaderLock()
            Return isRunningLp
        End Get
    End Property

    Private Sub SetIsRunning(isRunning As Boolean)
        log.Trace("SetIsRunning to {0}", isRunning)
        isRunningLock.AcquireWriterLock(10)
        isRunning_lp = isRunning
        isRunningLock.ReleaseWriterLock()
    End Sub

    ''' <summary>
    ''' Set means any stored timestamp other than MinValue.
    ''' </summary>
    Private Function AbortConditionTrueSinceIsSet() As Boolean
        Return DateTime.Compare(GetAbortConditionTrueSince(), DateTime.MinValue) <> 0
    End Function

    Private Function GetAbortConditionTrueSince() As DateTime
        abortConditionTrueSinceLock.AcquireReaderLock(10)
        Dim abortConditionTrueSinceLp As DateTime = abortConditionTrueSince_lp
        abortConditionTrueSinceLock.ReleaseReaderLock()
        Return abortConditionTrueSinceLp
    End Function

    ''' <summary>
    ''' A real timestamp is written only when none is stored, so the start of a true period is never
    ''' moved forward; MinValue always passes the guard and so clears it.
    ''' </summary>
    Private Sub SetAbortConditionTrueSince(timestamp As DateTime)
        If DateTime.Compare(timestamp, DateTime.MinValue) <> 0 AndAlso
            DateTime.Compare(GetAbortConditionTrueSince(), DateTime.MinValue) <> 0 Then Return
        abortConditionTrueSinceLock.AcquireWriterLock(10)
        abortConditionTrueSince_lp = timestamp
        abortConditionTrueSinceLock.ReleaseWriterLock()
    End Sub

    Private Sub ClearAbortConditionTrueSince()
        SetAbortConditionTrueSince(DateTime.MinValue)
    End Sub

    ''' <summary>
    ''' Returns TimeSpan.MinValue when no true period is running, which the loop uses to tell
    ''' whether a clear is needed; it is Protected, so subclasses may read it too.
    ''' </summary>
    Protected Function GetAbortConditionTrueTimespan() As TimeSpan
        Dim trueSince As DateTime = GetAbortConditionTrueSince()
        If DateTime.Compare(trueSince, DateTime.MinValue) <> 0 Then Return DateTime.Now.Subtract(trueSince)
        Return TimeSpan.MinValue
    End Function

#End Region

#Region "IDisposable"

    ''' <summary>
    ''' Disposing only stops the thread; on a monitor that was never started it just logs the
    ''' warning from StopMonitoring.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        StopMonitoring()
    End Sub

#End Region

End Class
End Namespace
