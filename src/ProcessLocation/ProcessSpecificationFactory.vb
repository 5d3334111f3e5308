' Turns one configured process specification into a group. A ProcessId other than -1 gives only
' the id rule. Otherwise, a non-empty ProcessName gives the name rule plus a parent rule built
' from parentProcessId. With neither set, the group is returned empty.
Namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
Public Class ProcessSpecificationFactory
    Implements IProcessSpecificationFactory

    Public Function GetProcessSpecification(cfg As Configuration.ProcessSpecification) As IProcessSpecification Implements IProcessSpecificationFactory.GetProcessSpecification
        Dim spec = New ProcessSpecificationGroup()
        If cfg.ProcessId <> -1 Then
            spec.Add(New ProcessByIdSpecification(cfg.ProcessId))
        ElseIf cfg.ProcessName <> "" Then
            spec.Add(New ProcessByNameSpecification(cfg.ProcessName))
            spec.Add(New ProcessByParentSpecification(cfg.parentProcessId))
        End If
        Return spec
    End Function
End Class
End Namespace
