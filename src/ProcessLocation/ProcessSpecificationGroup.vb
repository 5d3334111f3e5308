Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
Public Class ProcessSpecificationGroup
    Implements IProcessSpecification

    ''' <summary>
    ''' Holds the specifications in the order added. Matches reads it in that order and ToString
    ''' joins it, and every constructor creates it before anything is added.
    ''' </summary>
    Private processSpeficications As List(Of IProcessSpecification)

    Public Sub New()
        processSpeficications = New List(Of IProcessSpecification)()
    End Sub

    Public Sub New(processSpecification As IProcessSpecification)
        ' Each constructor runs the one with one fewer argument before adding its own, so the list
        ' exists first and the specifications are stored in argument order.
        Me.New
        Add(processSpecification)
    End Sub

    Public Sub New(processSpecification As IProcessSpecification, processSpecification2 As IProcessSpecification)
        Me.New(processSpecification)
        Add(processSpecification2)
    End Sub

    Public Sub New(processSpecification As IProcessSpecification, processSpecification2 As IProcessSpecification, processSpecification3 As IProcessSpecification)
        Me.New(processSpecification, processSpecification2)
        Add(processSpecification3)
    End Sub

    ''' <summary>
    ''' Specifications are checked in the order they are added.
    ''' </summary>
    Public Sub Add(processSpecification As IProcessSpecification)
        ' Duplicates are not filtered out, so adding the same specification twice means it is
        ' checked twice.
        processSpeficications.Add(processSpecification)
    End Sub

    ''' <summary>
    ''' All specifications must match, and checking stops at the first that fails.
    ''' </summary>
    Public Function Matches(process As Process) As Boolean Implements IProcessSpecification.Matches
        For Each specification In processSpeficications
            ' A group is itself an IProcessSpecification, so an entry here can be a nested group,
            ' and its own all-must-match rule applies inside it.
            If Not specification.Matches(process) Then
                Return False
            End If
        Next
        ' An empty group never matches.
        Return processSpeficications.Count > 0
    End Function

    Public Overrides Function ToString() As String
        ' Example result: "ProcessName=[app]/ProcessParentID=ownParent".
        Dim s As New Text.StringBuilder
        For Each specification In processSpeficications
            ' The separator goes before every entry except the first, so "A" and "B" give "A/B",
            ' and an empty group gives "".
            If s.Length > 0 Then
                s.Append("/")
            End If
            s.Append(specification.ToString)
        Next
        Return s.ToString
    End Function
End Class
End Namespace
