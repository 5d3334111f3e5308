' Reads a process's parent through the native process-information query, and builds on that to
' find a process's children and its whole descendant tree. It can also end such a tree by killing
' the root and then any descendants still alive. Parent lookup is the core: the child search calls
' it for every running process, and the tree walk recurses through the child search. A shared list
' keyed by name and id remembers processes whose parent lookup threw, so later lookups skip them.
' The kill path records the descendants' ids and start times before the root dies, because once
' the root is gone its children can no longer be traced back to it.
Imports System
Imports System.Runtime.InteropServices

Namespace VALSALOR.Tools.ProcessMonitoring
Public Class ProcessExtensions
    'https://github.com/dotnet/corefxlab/issues/2362
    'https://stackoverflow.com/questions/44678561/is-it-safe-to-access-process-mainmodule-of-another-process-in-net#44678644

#Region "parent and chils porcess & tree"

    ''' <returns>Returns null if the parent process could not be determined</returns>
    Public Shared Function GetParentProcess(ByVal process As Process) As Process
        ' Stays Nothing when the process is already on the skip list, so a listed process returns
        ' Nothing without any native call.
        Dim parentProcess As Process = Nothing
        Try
            Dim pbi As PROCESS_BASIC_INFORMATION
            Dim returnLength As Integer
            If Not invalidProcessHandles.Contains(ProcessExtensions.GetProcessNameAndId(process)) Then
                ' Class 0 asks for the basic-information record, whose
                ' InheritedFromUniqueProcessId field holds the parent's id. Reading Handle needs
                ' access to the process and throws when that access is refused.
                Dim status As Integer = NtQueryInformationProcess(process.Handle, 0, pbi, Marshal.SizeOf(GetType(PROCESS_BASIC_INFORMATION)), returnLength)
                ' Throws when no process with that id is running, such as when the parent has
                ' exited; the catch then puts this process on the skip list.
                parentProcess = Process.GetProcessById(pbi.InheritedFromUniqueProcessId.ToInt32())
            End If
        Catch ex As Exception
            ' Any failure adds the name-and-id pair, and nothing in this class removes entries, so
            ' this process gets Nothing on every later call even if a lookup would now succeed.
            invalidProcessHandles.Add(ProcessExtensions.GetProcessNameAndId(process))
            parentProcess = Nothing
        End Try

        Return parentProcess
    End Function

    ''' <summary>
    ''' Six pointer-sized fields in sequence match the native record, so the marshaller can fill it
    ''' by reference; only the parent id is read from it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure PROCESS_BASIC_INFORMATION
        Public ExitStatus As IntPtr
        Public PebBaseAddress As IntPtr
        Public AffinityMask As IntPtr
        Public BasePriority As IntPtr
        Public UniqueProcessId As IntPtr
        Public InheritedFromUniqueProcessId As IntPtr
    End Structure

    <System.Runtime.InteropServices.DllImport("ntdll.dll", SetLastError:=True)>
    Private Shared Function NtQueryInformationProcess(
            processHandle As IntPtr,
            processInformationClass As Integer,
            ByRef processInformation As PROCESS_BASIC_INFORMATION,
            processInformationLength As Integer,
            returnLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' Shared by all callers. It is keyed by name and id together, so a new process that reuses a
    ''' listed id under another name is still queried.
    ''' </summary>
    Private Shared ReadOnly invalidProcessHandles As New List(Of ProcessNameAndId)
    Public Shared Function GetProcessNamesAndIds(processes As IEnumerable(Of Process)) As IList(Of ProcessNameAndId)
        Dim l As New List(Of ProcessNameAndId)
        For Each p In processes
            l.Add(GetProcessNameAndId(p))
        Next
        Return l
    End Function
    ''' <summary>
    ''' A Nothing process gives the default value with Id 0 and Name Nothing, which does not equal
    ''' Empty, because Empty's Name is an empty string.
    ''' </summary>
    Public Shared Function GetProcessNameAndId(process As Process) As ProcessNameAndId
        If process IsNot Nothing Then
            Return New ProcessNameAndId With {
                .Id = process.Id,
                .Name = process.ProcessName}
        Else
            Return New ProcessNameAndId
        End If
    End Function
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ProcessNameAndId
        Public ReadOnly Property DisplayText As String
            Get
                ' Name first, then the id in parentheses: Id 4312 with Name notepad gives notepad
                ' (4312).
                Return String.Format("{1} ({0})", Id, Name)
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return DisplayText
        End Function

        Public Id As Integer
        Public Name As String
        Public Shared ReadOnly Property Empty As ProcessNameAndId
            Get
                Return New ProcessNameAndId With {.Id = 0, .Name = ""}
            End Get
        End Property

        Public Overloads Function Equals(ByVal other As ProcessNameAndId) As Boolean
            ' Object.Equals compares the names, so two Nothing names count as equal without
            ' throwing.
            Return other.Id = Id AndAlso Object.Equals(other.Name, Name)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If ReferenceEquals(Nothing, obj) Then
                Return False
            End If
            ' An exact type check: since the structure is a value type, only a boxed
            ' ProcessNameAndId gets past it.
            If Not Object.Equals(obj.GetType(), GetType(ProcessNameAndId)) Then
                Return False
            End If
            Return Equals(CType(obj, ProcessNameAndId))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' With Id 3 and a name, the result is 1191 Xor the name's hash. A Nothing name leaves
            ' just the id, which agrees with Equals treating two Nothing names as equal.
            Dim hashCode As Integer = Id
            If Name IsNot Nothing Then
                hashCode = (hashCode * 397) Xor Name.GetHashCode()
            End If
            Return hashCode
        End Function

        Public Shared Operator =(ByVal left As ProcessNameAndId, ByVal right As ProcessNameAndId) As Boolean
            Return left.Equals(right)
        End Operator

        Public Shared Operator <>(ByVal left As ProcessNameAndId, ByVal right As ProcessNameAndId) As Boolean
            Return Not left.Equals(right)
        End Operator
    End Structure

    ''' <summary>
    ''' Scans every running process and reads each one's parent. A process whose parent can't be
    ''' read is never counted as a child, nor is one that started before the parent: its own
    ''' parent has ended and the parent's id was reused.
    ''' </summary>
    Public Shared Function GetChildProcesses(parentProcess As Process) As IList(Of Process)
        Dim childProcesses As New List(Of Process)
        For Each otherProcess In Process.GetProcesses()
            Dim parent As Process = GetParentProcess(otherProcess)
            ' StartTime is read only after the parent id matches, and it throws when access is
            ' refused; that exception is not caught, so it ends the whole scan.
            If parent IsNot Nothing AndAlso parent.Id = parentProcess.Id AndAlso otherProcess.StartTime >= parentProcess.StartTime Then
                childProcesses.Add(otherProcess)
            Else
                ' Processes that are not returned are disposed here; the returned children stay
                ' open and the caller owns them.
                otherProcess.Dispose()
            End If
            If parent IsNot Nothing Then parent.Dispose()
        Next
        Return childProcesses
    End Function

    ''' <summary>
    ''' Depth first with the root in front: root A with child B, where B has child D, and child C
    ''' gives A, B, D, C when B is listed before C. Every level rescans all running processes, so
    ''' the cost grows with the depth of the tree times the number of processes.
    ''' </summary>
    Public Shared Function GetProcessTree(rootProcess As Process) As IList(Of Process)
        Dim processTree As New List(Of Process) From {
            rootProcess
            }
        For Each childprocess In GetChildProcesses(rootProcess)
            processTree.AddRange(GetProcessTree(childprocess))
        Next
        Return processTree
    End Function
#End Region

#Region "KillProcessTree"
    ''' <summary>
    ''' Try to kill the o.s. process via 3 methods and return the information of the last attempt
    ''' </summary>
    ''' <param name="process_p">The o.s. process to kill (passed by ref! legacy prozess parameter.)</param>
    ''' <remarks>
    ''' 1. process.Kill()
    ''' 2. create process based via cmd /c tskill id
    ''' 3. create process based via cmd /c taskkill /pid id
    ''' 
    ''' https://stackoverflow.com/questions/4764259/process-kill-not-killing-child-processes
    ''' </remarks>
    Public Shared Function KillProcess(ByRef process_p As Process) As String
        'last error information
        Dim sInfo As String = ""

        ' A Nothing process skips every attempt and gets back an empty string.
        If process_p IsNot Nothing Then
            Dim isKilled As Boolean = False
            ' Read while the process runs: a process object that has not read its name before the
            ' process exits can no longer give it, and the line then goes without it.
            Dim processName As String = String.Empty
            Try
                processName = process_p.ProcessName
            Catch ex As InvalidOperationException
            End Try

            'try 1) with o.s. process.kill()
            Try
                ' Kill does not wait for the exit, so HasExited can still be False right after it;
                ' that case falls through to the command-line attempts even when the kill is under
                ' way.
                process_p.Kill()
                If process_p.HasExited Then
                    sInfo = String.Format("{0} Process [{1}][{2}] killed [via Process.Kill()]: OK", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"), process_p.Id, processName)
                    isKilled = True
                End If
            Catch ex As Exception
                sInfo = String.Format("{0} Process [{1}][{2}] killed [via Process.Kill()]: EX: {3}", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"), process_p.Id, processName, ex.Message)
            End Try

            'try 2)
            If Not isKilled Then
                ' Each command runs through cmd /c and is given 3600 ms to finish. Success is
                ' judged from the target's HasExited, not from the command's own result.
                Try
                    Dim info As ProcessStartInfo = New ProcessStartInfo
                    info.FileName = "cmd.exe"
                    info.Arguments = String.Format("/c tskill {0}", process_p.Id.ToString)
                    Dim p As Process = New Process
                    p.StartInfo = info
                    p.Start()
                    p.WaitForExit(3600)
                    p.Dispose()
                    If process_p Is Nothing OrElse process_p.HasExited Then
                        sInfo = String.Format("{0} Process [{1}][{2}] killed [via tskill]: OK", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"), process_p.Id, processName)
                        isKilled = True
                    End If
                Catch ex As Exception
                    sInfo = String.Format("{0} Process [{1}][{2}] killed [via tskill]: EX: {3}", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"), process_p.Id, processName, ex.Message)
                End Try
            End If

            'try 3)
            If Not isKilled Then
                Try
                    Dim info As ProcessStartInfo = New ProcessStartInfo
                    info.FileName = "cmd.exe"
                    info.Arguments = String.Format("/c taskkill /pid {0}", process_p.Id.ToString)
                    Dim p As Process = New Process
                    p.StartInfo = info
                    p.Start()
                    p.WaitForExit(3600)
                    p.Dispose()
                    If process_p Is Nothing OrElse process_p.HasExited Then
                        sInfo = String.Format("{0} Process [{1}][{2}] killed [via taskkill]: OK", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"), process_p.Id, processName)
                        isKilled = True
                    End If
                Catch ex As Exception
                    sInfo = String.Format("{0} Process [{1}][{2}] killed [via taskkill]: EX: {3}", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"), process_p.Id, processName, ex.Message)
                End Try
            End If


            ' Only the last attempt's line is kept. When all three fail, the earlier EX lines are
            ' replaced by this ERR line: a timestamp, then Process [4312][notepad] killed: ERR.
            If Not isKilled Then
                sInfo = String.Format("{0} Process [{1}][{2}] killed: ERR", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"), process_p.Id, processName)
            End If


        End If


        Return sInfo
    End Function

    Public Shared Function KillProcessTree(ByVal rootProcess As Process, ByVal childProcessesWaitForEndTimeSec_p As Integer) As String
        'get list of all childs
        Dim sb As New System.Text.StringBuilder
        If rootProcess IsNot Nothing Then

            ' Maps the id of each descendant to its start time. These are gathered before the root
            ' is killed, because after that the descendants' parent lookups fail and the tree can
            ' no longer be walked.
            Dim childProcessIDs As Dictionary(Of Integer, Date) = New Dictionary(Of Integer, Date)
            ' If the walk throws, the ids gathered so far are kept and the root is still killed.
            Try
                Dim childs As IList(Of Process) = GetProcessTree(rootProcess)
                For Each p In childs
                    If p IsNot rootProcess Then
                        ' The walk can list the same id more than once; only the first entry is
                        ' kept.
                        If Not childProcessIDs.ContainsKey(p.Id) Then
                            ' A child whose start time cannot be read is skipped, not the rest.
                            Try
                                childProcessIDs.Add(p.Id, p.StartTime)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try

            ' The root goes first; the wait inside KillChildProcessesIfStillRunning then gives
            ' descendants a chance to exit on their own before they are killed.
            sb.AppendLine(KillProcess(rootProcess))


            sb.AppendLine(KillChildProcessesIfStillRunning(childProcessIDs, childProcessesWaitForEndTimeSec_p))
        End If

        Return sb.ToString()
    End Function
    Public Shared Function KillChildProcessesIfStillRunning(ByVal childProcessIDs As Dictionary(Of Integer, Date), ByVal childProcessesWaitForEndTimeSec_p As Integer) As String
        Dim sb As New System.Text.StringBuilder
        ' Latest start time first, so processes started later are killed before those started
        ' earlier.
        Dim processList As Dictionary(Of Integer, Date) = childProcessIDs.OrderByDescending(Function(x) x.Value).ToDictionary(Function(x) x.Key, Function(x) x.Value)

        ' The wait is in whole seconds: 5 gives a five-second pause and 0 gives none.
        Threading.Thread.Sleep(New TimeSpan(0, 0, childProcessesWaitForEndTimeSec_p))
        For Each processID In processList.Keys
            Try
                ' Throws for an id with no running process, such as a descendant that has already
                ' exited; the empty catch skips that id and moves on to the next one.
                Dim p As Process = Process.GetProcessById(processID)

                If p IsNot Nothing Then
                    sb.AppendLine(KillProcess(p))
                    p.Dispose()
                End If
            Catch
            End Try
        Next
        Return sb.ToString()
    End Function
#End Region

End Class
End Namespace
