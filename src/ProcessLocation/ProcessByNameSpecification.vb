' Matches a live process whose ProcessName equals the configured name. A Nothing process, a
' different name, an exited process or any exception while reading them all give False. Matches
' are logged at debug level, misses at trace level.
Imports System

Imports NLog

Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
''' <summary>the process' name must equal the process name</summary>
''' <remarks>May only be used for startup processing because a fresh process will be started</remarks>
Public Class ProcessByNameSpecification
    Implements IProcessSpecification

    Private processName As String
    Private Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger

    Public Sub New(processName As String)
        Me.processName = processName
    End Sub

    Public Function Matches(process As Process) As Boolean Implements IProcessSpecification.Matches
        ' Reading ProcessName or HasExited from a process that has gone away throws, and the catch
        ' reports that as no match.
        Try
            If process IsNot Nothing Then
                ' ProcessName carries no file extension, so a configured name ending in .exe never
                ' matches.
                If process.ProcessName = processName Then
                    If Not process.HasExited Then
                        log.Debug("process with ID {0} matched the name [{1}]", process.Id, processName)
                        Return True
                    Else
                        log.Trace("the process with ID {0} which matched the name [{1}] has exited previously", process.Id, processName)
                    End If
                Else
                    log.Trace("process named [{0}] does not match [{1}]", process.ProcessName, processName)
                End If
            Else
                log.Trace("process to match with name [{0}] is nothing", processName)
            End If
            Return False
        Catch ex As Exception
            'maybe the process went away
            Return False
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("ProcessName=[{0}]", processName)
    End Function

End Class
End Namespace
