Namespace VALSALOR.Tools.ProcessMonitoring.Results
    ''' <summary>
    ''' The result of one monitoring run.
    ''' </summary>
    Public Class ProcessMonitoringResults

        Public Property StartTime As DateTime
        Public Property EndTime As DateTime
        Public Property EndType As ProcessEndType
        Public Property ExitCode As Integer
        Public Property ProcessInfo As String
        Public Property KillProcessResult As String
        Public Property CMMProcessResult As String
        Public Property TerminateReason As String

        ''' <summary>
        ''' Writes the whole result as XML to the file, replacing what was there.
        ''' </summary>
        Public Sub ToFile(path_p As String)
            Using writer As New IO.StreamWriter(path_p, False)
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(ProcessMonitoringResults))
                serializer.Serialize(writer, Me)
            End Using
        End Sub

    End Class
End Namespace
