' Matches a process when it, or any process up its chain of parents, has the wanted id. The id
' passed to the constructor has two special values: -1 matches every process that is not Nothing,
' and 0 stands for the parent of the current process, looked up afresh on each call. Any other
' value is matched as it is.
Imports System

Imports NLog

Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
''' <summary>the process' parent has to have this ID</summary>
''' <remarks>default is own process's parent id but can be specified</remarks>
Public Class ProcessByParentSpecification
    Implements IProcessSpecification

    Private parentProcessId As Integer

    Const parentProcessIdAnyParent As Integer = -1
    Const parentProcessIdOwnParent As Integer = 0
    Private Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New(parentProcessId As Integer)
        Me.parentProcessId = parentProcessId
    End Sub

    Public Function Matches(process As Process) As Boolean Implements IProcessSpecification.Matches
        If process IsNot Nothing Then
            If parentProcessId = parentProcessIdAnyParent Then
                log.Trace("any process matches the any-parent-location, so Process with ID {0} does too.", process.Id)
                Return True
            End If

            Dim idToMatch As Integer = GetParentProcessIdToMatch()

            ' The first pass compares the process itself, so a process whose own Id is the wanted
            ' id matches too. For a chain 300, then 200, then 100 with wanted id 100, 300 and 200
            ' miss and 100 matches.
            Dim currentExaminedProcess As Process = process
            Do
                If currentExaminedProcess.Id = idToMatch Then
                    log.Trace("process {0} with processId {1} and parentProcessId {2} matches parentProcessId", process.ProcessName, process.Id, currentExaminedProcess.Id)
                    Return True
                Else
                    log.Trace("process {0} with parent ProcessId {1} does not match parentProcessId {2}", process.ProcessName, currentExaminedProcess.Id, idToMatch)
                End If
                ' The walk stops when a parent lookup gives Nothing: a parent has exited, access
                ' is refused, or the process is on the shared skip list.
                currentExaminedProcess = ProcessExtensions.GetParentProcess(currentExaminedProcess)
            Loop Until currentExaminedProcess Is Nothing
            Return False
        Else
            log.Trace("process to match with parentProcessId {0} is nothing", parentProcessId)
            Return False
        End If
    End Function

    Private Function GetParentProcessIdToMatch() As Integer
        If parentProcessId = parentProcessIdOwnParent Then
            Dim currentProcessParentProcess As Process = ProcessExtensions.GetParentProcess(Process.GetCurrentProcess())
            If currentProcessParentProcess IsNot Nothing Then
                Return currentProcessParentProcess.Id
            End If
            ' When the current process's parent can't be read, 0 is returned, so only a process
            ' with Id 0 in the chain could then match.
            Return 0
        Else
            Return parentProcessId
        End If
    End Function

    Public Overrides Function ToString() As String
        Dim s As String
        If parentProcessId = parentProcessIdAnyParent Then
            s = "any"
        ElseIf parentProcessId = parentProcessIdOwnParent Then
            s = "ownParent"
        Else
            s = parentProcessId.ToString
        End If
        Return String.Format("ProcessParentID={0}", s)
    End Function
End Class
End Namespace
