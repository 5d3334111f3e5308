' Matches a process only when its Id equals the configured one and it has not exited. Every other
' case gives False, including a Nothing process and an exception while reading it. A match is
' logged at debug level, a miss at trace level.
Imports System

Imports NLog

Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
''' <summary>the matching process must have this process's Id</summary>
''' <remarks>Can be used for startup processing otherwise an existing process is attached to</remarks>
Public Class ProcessByIdSpecification
    Implements IProcessSpecification
    ''' <summary>
    ''' Set once at construction, with no special values: -1 or 0 are compared like any other id.
    ''' </summary>
    Private processId As Integer

    Private Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New(processId As Integer)
        Me.processId = processId
    End Sub

    Public Function Matches(process As Process) As Boolean Implements IProcessSpecification.Matches
        Try
            If process IsNot Nothing Then
                If process.Id = processId Then
                    ' HasExited can throw, for instance when access to the process is refused, and
                    ' the catch turns that into no match.
                    If Not process.HasExited Then
                        log.Debug("process with ID {0} found", processId)
                        Return True
                    Else
                        log.Trace("the process with ID {0} which matched has exited previously", processId)
                    End If
                Else
                    log.Trace("process with ID {0} does not match ID {1}", process.Id, processId)
                End If
            Else
                log.Trace("process to match with ID [{0}] is nothing", processId)
            End If
            Return False
        Catch ex As Exception
            'maybe the process went away
            Return False
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("ProcessID={0}", processId)
    End Function

End Class
End Namespace
