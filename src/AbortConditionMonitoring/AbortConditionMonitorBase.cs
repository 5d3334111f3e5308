/*
 * Runs a background polling thread that repeatedly asks a subclass whether its abort condition
 * holds, raises an event each time that answer flips, and latches a triggered flag once the
 * condition has stayed true without a break for longer than the maximum timespan.
 * StartMonitoringAsync resets the shared state and starts the thread. StopMonitoring sets a stop
 * flag, joins the thread and then raises a final not-triggered event. The triggered flag, the
 * running flag and the true-since timestamp are shared across threads behind ReaderWriterLocks,
 * while the stop flag uses memory barriers. GetMonitorConditionsInfo reports the configured limit
 * and the remaining time as text lines.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    public abstract class AbortConditionMonitorBase : IAbortConditionMonitor
    {
        #region protected fields

        protected static readonly NLog.Logger log =
            NLog.LogManager.GetCurrentClassLogger();

        #endregion

        #region private fields

        /// <summary>
        /// Pause between two successive condition checks in the polling loop.
        /// </summary>
        private readonly TimeSpan averagingTimespan;
        /// <summary>
        /// How long the condition must stay true without interruption before the triggered flag is
        /// set; it is also added to the process monitor start time to get the end-time limit shown
        /// by GetMonitorConditionsInfo.
        /// </summary>
        private readonly TimeSpan maximumTimespan;
        private Thread monitoringThread;
        private readonly ReaderWriterLock AbortConditionTriggeredLock;
        /// <summary>
        /// Latched: the polling thread only ever sets it to true, and it is cleared again only when
        /// StartMonitoringAsync starts a new thread.
        /// </summary>
        private bool AbortConditionTriggered_lp;
        private bool stopMonitoringRequested_lp;
        private readonly ReaderWriterLock isRunningLock;
        private bool isRunning_lp;
        private readonly ReaderWriterLock abortConditionTrueSinceLock;
        /// <summary>
        /// DateTime.MinValue means no true period is running; any other value is the moment the
        /// current uninterrupted true period began.
        /// </summary>
        private DateTime abortConditionTrueSince_lp;
        private readonly object endTimeLimitLock = new object();
        /// <summary>
        /// The end-time date and text are computed once, on the first GetMonitorConditionsInfo
        /// call, under endTimeLimitLock.
        /// </summary>
        private bool endTimeLimitInitialized;
        private DateTime endTimeLimitDate;
        private string endTimeLimitText;

        #endregion

        #region abstract functions

        protected abstract string GetFriendlyName();
        protected abstract string GetParamsString();
        protected abstract string GetAbortReason();
        protected abstract bool GetCurrentMonitorAbortConditionState();

        #endregion

        protected AbortConditionMonitorBase(TimeSpan maximumTimespan, TimeSpan averagingTimespan)
        {
            monitoringThread = null;
            AbortConditionTriggeredLock = new ReaderWriterLock();
            AbortConditionTriggered_lp = false;
            stopMonitoringRequested_lp = false;
            isRunningLock = new ReaderWriterLock();
            isRunning_lp = false;
            abortConditionTrueSinceLock = new ReaderWriterLock();
            abortConditionTrueSince_lp = DateTime.MinValue;
            this.maximumTimespan = maximumTimespan;
            this.averagingTimespan = averagingTimespan;
        }

        #region IAbortConditionMonitor (public)

        public void StartMonitoringAsync()
        {
            // Allows only one thread per instance; once StopMonitoring has set the field back to
            // null, a new start is allowed.
            if (monitoringThread == null)
            {
                log.Debug("starting monitoring thread now");
                // The triggered and stop flags and the true-since timestamp are cleared here without
                // taking their locks, since no monitoring thread is running yet.
                AbortConditionTriggered_lp = false;
                stopMonitoringRequested_lp = false;
                abortConditionTrueSince_lp = DateTime.MinValue;
                monitoringThread = new Thread(StartMonitoring);
                monitoringThread.Start();
            }
            else
                log.Warn("cannot start Monitoring, the thread exists");
        }

        public void StopMonitoring()
        {
            if (monitoringThread != null)
            {
                log.Debug("stopping monitoring thread...");
                // The flag is set before Join so the loop leaves its 10 ms sleep steps promptly.
                // Join returns only after the thread has run SetIsRunning(false). Only then is the
                // field cleared, so StartMonitoringAsync can start a fresh thread.
                StopMonitoringRequested = true;
                monitoringThread.Join();
                monitoringThread = null;
                // The event is copied to a local so a handler removed between the null check and
                // the call cannot cause a null invocation.
                var monitoringTriggeredEvent = AbortConditionMonitorTriggered;
                if (monitoringTriggeredEvent != null)
                    monitoringTriggeredEvent(this,
                        new AbortConditionMonitorTriggeredEventArgs(false, GetFriendlyName(), GetParamsString()));
                log.Info("monitoring thread stopped!");
            }
            else
                log.Warn("cannot stop monitoring, no thread exists");
        }

        /// <summary>
        /// Returns "none" until the triggered flag has been latched.
        /// </summary>
        public String AbortReason => AbortConditionTriggered ? GetAbortReason() : "none";

        public List<string> GetMonitorConditionsInfo()
        {
            List<string> info = new List<string>();
            lock (endTimeLimitLock)
            {
                // The end time is fixed on the first call, for example a monitor start of 10:00:00
                // with a maximum of 3600 s gives 11:00:00. Later calls reuse that date and text.
                if (!endTimeLimitInitialized)
                {
                    endTimeLimitDate = Tools_cls.ProcessMonitorStartTime.AddSeconds(maximumTimespan.TotalSeconds);
                    endTimeLimitText = endTimeLimitDate.ToString("dd.MM.yyyy HH:mm:ss");
                    endTimeLimitInitialized = true;
                }
            }
            // At 10:15:30 in that example this prints "0 d, 0 hr, 44 min, 30 sec". After the limit
            // has passed the span is negative, so the parts print with minus signs.
            TimeSpan timespan = endTimeLimitDate - DateTime.Now;
            string remainingTime = string.Format("{0} d, {1} hr, {2} min, {3} sec", timespan.Days.ToString(),
                timespan.Hours.ToString(), timespan.Minutes.ToString(), timespan.Seconds.ToString());
            info.Add(
                $" - {Tools_cls.StringFixLen(GetFriendlyName(), 18, '.')}: {GetParamsString()}  max. {maximumTimespan.TotalSeconds} Seconds");
            info.Add($" - {Tools_cls.StringFixLen("End Time Limit", 18, '.')}: {endTimeLimitText}");
            info.Add($" - {Tools_cls.StringFixLen("Max Remaining Time", 18, '.')}: {remainingTime}");
            return info;
        }

        public event IAbortConditionMonitor.ProcessMonitoringStartedEventHandler ProcessMonitoringStarted;

        public event IAbortConditionMonitor.AbortConditionMonitorTriggeredEventHandler AbortConditionMonitorTriggered;

        public bool AbortConditionTriggered
        {
            get
            {
                // ReaderWriterLock throws an ApplicationException if the lock is not acquired
                // within the 10 ms timeout, rather than waiting longer.
                AbortConditionTriggeredLock.AcquireReaderLock(10);
                bool abortConditionTriggeredLp = AbortConditionTriggered_lp;
                AbortConditionTriggeredLock.ReleaseReaderLock();
                return abortConditionTriggeredLp;
            }
        }

        #endregion

        #region private

        private void SetAbortConditionTriggered()
        {
            AbortConditionTriggeredLock.AcquireWriterLock(10);
            AbortConditionTriggered_lp = true;
            AbortConditionTriggeredLock.ReleaseWriterLock();
        }

        private void StartMonitoring()
        {
            // Marked as running before the started event is raised, so handlers already see
            // IsRunning as true.
            SetIsRunning(true);
            // Previous state starts as false. A first true reading therefore counts as a change
            // and raises a triggered event, while a first false reading raises nothing.
            bool abortConditionState = false;
            var processMonitoringStartedEvent = ProcessMonitoringStarted;
            if (processMonitoringStartedEvent != null)
                processMonitoringStartedEvent(this, new ProcessMonitoringStartedEventArgs());
            Thread.CurrentThread.Name = GetFriendlyName();
            do
            {
                bool monitoringIsInAbortCondition = GetCurrentMonitorAbortConditionState();
                // Events fire only when the state flips, not on every poll.
                if (abortConditionState != monitoringIsInAbortCondition)
                {
                    if (monitoringIsInAbortCondition)
                    {
                        var monitoringTriggeredEvent = AbortConditionMonitorTriggered;
                        if (monitoringTriggeredEvent != null)
                            monitoringTriggeredEvent(this,
                                new AbortConditionMonitorTriggeredEventArgs(true, GetFriendlyName(),
                                    GetParamsString()));
                    }
                    else
                    {
                        var monitoringTriggeredEvent = AbortConditionMonitorTriggered;
                        if (monitoringTriggeredEvent != null)
                            monitoringTriggeredEvent(this,
                                new AbortConditionMonitorTriggeredEventArgs(false, GetFriendlyName(),
                                    GetParamsString()));
                    }

                    abortConditionState = monitoringIsInAbortCondition;
                }

                if (monitoringIsInAbortCondition)
                {
                    // is true -> save timestamp if not already saved
                    if (!AbortConditionTrueSinceIsSet())
                    {
                        // The timestamp is stored only at the start of a true period, so later
                        // polls measure from the first true reading.
                        log.Trace("SetAbortConditionTrueSince");
                        SetAbortConditionTrueSince(DateTime.Now);
                    }

                    // check if trueSince + maxTimespan is passed
                    if (GetAbortConditionTrueTimespan() > maximumTimespan)
                    {
                        // Example: with a maximum of 30 s and the condition true from 12:00:00, a
                        // poll at 12:00:30.05 sees 30.05 s > 30 s and sets the flag. It stays set
                        // even if the condition later turns false.
                        log.Trace("SetAbortConditionTriggered");
                        SetAbortConditionTriggered();
                    }
                }
                else if (GetAbortConditionTrueTimespan() != TimeSpan.MinValue)
                {
                    // not true -> reset timestamp
                    log.Trace("clearing AbortConditionTrueSince");
                    // Clearing on a false reading means the next true period starts a new timer.
                    // The preceding check skips the clear when the timestamp is already unset.
                    ClearAbortConditionTrueSince();
                }

                // Waits in 10 ms steps until averagingTimespan has passed, checking the stop flag
                // on each step, so StopMonitoring never waits a whole averaging period.
                DateTime averagingFinished = DateTime.Now.Add(averagingTimespan);
                do
                {
                    Thread.Sleep(10);
                } while (!StopMonitoringRequested && DateTime.Compare(DateTime.Now, averagingFinished) <= 0);
            } while (!StopMonitoringRequested);

            SetIsRunning(false);
        }

        private bool StopMonitoringRequested
        {
            get
            {
                // The barrier after the read stops later reads from being moved before it, so the
                // loop sees a stop request made on another thread.
                bool stopMonitoringRequestedLp = stopMonitoringRequested_lp;
                Thread.MemoryBarrier();
                return stopMonitoringRequestedLp;
            }
            set
            {
                // The barrier before the write keeps earlier writes ordered ahead of the stop
                // request.
                Thread.MemoryBarrier();
                stopMonitoringRequested_lp = value;
            }
        }


        public bool IsRunning
        {
            get
            {
                isRunningLock.AcquireReaderLock(10);
                bool isRunningLp = isRunning_lp;
                isRunningLock.ReleaseReaderLock();
                return isRunningLp;
            }
        }

        private void SetIsRunning(bool isRunning)
        {
            log.Trace("SetIsRunning to {0}", isRunning);
            isRunningLock.AcquireWriterLock(10);
            isRunning_lp = isRunning;
            isRunningLock.ReleaseWriterLock();
        }

        /// <summary>
        /// DateTime.MinValue serves as the not-set marker.
        /// </summary>
        private bool AbortConditionTrueSinceIsSet() =>
            DateTime.Compare(GetAbortConditionTrueSince(), DateTime.MinValue) != 0;

        private DateTime GetAbortConditionTrueSince()
        {
            abortConditionTrueSinceLock.AcquireReaderLock(10);
            DateTime abortConditionTrueSinceLp = abortConditionTrueSince_lp;
            abortConditionTrueSinceLock.ReleaseReaderLock();
            return abortConditionTrueSinceLp;
        }

        private void SetAbortConditionTrueSince(DateTime timestamp)
        {
            // A real timestamp is ignored while one is already stored, which keeps the start of
            // the current true period. Passing MinValue always writes, which is how
            // ClearAbortConditionTrueSince resets it.
            if (DateTime.Compare(timestamp, DateTime.MinValue) != 0 &&
                DateTime.Compare(GetAbortConditionTrueSince(), DateTime.MinValue) != 0)
                return;
            abortConditionTrueSinceLock.AcquireWriterLock(10);
            abortConditionTrueSince_lp = timestamp;
            abortConditionTrueSinceLock.ReleaseWriterLock();
        }

        private void ClearAbortConditionTrueSince() => SetAbortConditionTrueSince(DateTime.MinValue);

        /// <summary>
        /// Returns TimeSpan.MinValue when no true period is running. That value is smaller than any
        /// maximumTimespan, so it never triggers.
        /// </summary>
        protected TimeSpan GetAbortConditionTrueTimespan()
        {
            DateTime trueSince = GetAbortConditionTrueSince();
            if (DateTime.Compare(trueSince, DateTime.MinValue) != 0)
                return DateTime.Now.Subtract(trueSince);
            return TimeSpan.MinValue;
        }

        #endregion

        #region IDisposable

        /// <summary>
        /// Disposing an instance that was never started only logs the stop warning.
        /// </summary>
        public virtual void Dispose() => StopMonitoring();

        #endregion
    }
}
