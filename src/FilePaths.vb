' Detects a "\.\" path segment, which the file monitor treats as a request to also search
' subfolders.
Option Explicit On
Option Infer Off
Option Strict On

Namespace VALSALOR.Tools.ProcessMonitoring
Public Module FilePaths

    Public Function ContainsSubdirPattern(ByVal path_p As String) As Boolean
        Return path_p.Contains("\.\")
    End Function

End Module
End Namespace
