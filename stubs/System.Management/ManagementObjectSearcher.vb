' Stands in for Windows Management Instrumentation (WMI) on machines without it: answers the one
' query shape the library sends, SELECT * FROM Win32_Process WHERE Name='x', from the live process table.
Namespace System.Management
    Public Class ManagementObjectSearcher

        Private ReadOnly queryString As String

        Public Sub New(queryString_p As String)
            queryString = queryString_p
        End Sub

        ''' <summary>
        ''' One object per running process of that name, with Name, CommandLine and Handle.
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(queryString,
                "^SELECT \* FROM Win32_Process WHERE Name='([^']*)'$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException("query not supported here: " & queryString)
            Dim result As New List(Of ManagementObject)
            For Each p As Process In Process.GetProcesses()
                If String.Equals(p.ProcessName, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then
                    result.Add(New ManagementObject(p.ProcessName, ReadCommandLine(p.Id), p.Id.ToString()))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' The arguments of /proc/PID/cmdline joined by spaces; Nothing when it cannot be read.
        ''' </summary>
        Private Shared Function ReadCommandLine(processId As Integer) As String
            Try
                Return IO.File.ReadAllText($"/proc/{processId}/cmdline").TrimEnd(ChrW(0)).Replace(ChrW(0), " "c)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

    Public Class ManagementObject

        Private ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(name As String, commandLine As String, handle As String)
            properties("Name") = name
            properties("CommandLine") = commandLine
            properties("Handle") = handle
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property

    End Class
End Namespace
