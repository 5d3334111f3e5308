' Reports an abort when none of the monitored files has been written to within a configured
' timespan. The constructor sets a grace period of the same length, during which every check
' returns False. After that, GetCurrentMonitorAbortConditionState compares each file's last write
' time with now minus the timespan.
Imports System.IO

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    Public Class FileLastWriteTimeAbortConditionMonitor
        Inherits FileAbortConditionMonitorBase

        Private ReadOnly maximumTimespan_lp As TimeSpan

        ''' <summary>
        ''' The end of the grace period: construction time plus the timespan.
        ''' </summary>
        Private monitorSuspendUntilTimestamp As Date

        Public Sub New(pathWithFileMask_p As String,
                       directoryWithFilesToBeMonitored_p As DirectoryInfo,
                       filemaskForFilesToBeMonitored_p As String,
                       includeExistingFiles_p As Boolean,
                       maximumTimespan_p As TimeSpan)

            MyBase.New(pathWithFileMask_p, directoryWithFilesToBeMonitored_p, filemaskForFilesToBeMonitored_p, includeExistingFiles_p)
            maximumTimespan_lp = maximumTimespan_p
            monitorSuspendUntilTimestamp = Date.Now.Add(maximumTimespan_p)

        End Sub

        Protected Overrides Function GetFriendlyName() As String

            Return "FileLastWriteTime"

        End Function

        Protected Overrides Function GetParamsString() As String

            Return "no matching file modified"

        End Function

        Protected Overrides Function GetCurrentMonitorAbortConditionState() As Boolean

            Dim fileLastWriteTime As Date

            If FilesToMonitorCollection.Count = 0 Then
                log.Trace("No file to monitor found, ignoring trigger")
                Return False
            End If

            ' Example: with a 60 s timespan and construction at 10:00:00, checks return False
            ' until 10:01:00.
            If Date.Now < monitorSuspendUntilTimestamp Then
                log.Trace("the monitor will not start until {0}", monitorSuspendUntilTimestamp)
                Return False
            End If

            For Each filePath As String In FilesToMonitorCollection

                ' Local time, so it is compared against Date.Now; a file that no longer exists
                ' yields a very old time and counts as stale.
                fileLastWriteTime = File.GetLastWriteTime(filePath)

                ' One recent file is enough to report no abort. Example: with a 30 s timespan at
                ' 12:00:40, a write at 12:00:15 is later than 12:00:10, so the result is False.
                If (fileLastWriteTime > Date.Now.Subtract(maximumTimespan_lp)) Then
                    log.Trace("file {0} has a lastWriteTime of {1} which is within the maxumumTimespan of {2} sec.", filePath, fileLastWriteTime, maximumTimespan_lp)
                    Return False
                End If

            Next

            log.Debug("not one of the following monitored files was modified within the last {0} seconds!", maximumTimespan_lp)

            Return True

        End Function

        Public Overrides Function GetMonitorConditionsInfo() As List(Of String)

            Dim l As New List(Of String)
            l.Add(String.Format(" - File LastWriteTime: minimum one write within {0} sec.", maximumTimespan_lp.TotalSeconds))
            l.AddRange(MyBase.GetMonitorConditionsInfo())
            Return l

        End Function

        ''' <summary>
        ''' Built only from the timespan, so it names no particular file.
        ''' </summary>
        Public Overrides ReadOnly Property AbortReason As String
            Get
                Return String.Format("none of the monitored files was written to within {0} sec.", maximumTimespan_lp.TotalSeconds)
            End Get
        End Property

    End Class
End Namespace
