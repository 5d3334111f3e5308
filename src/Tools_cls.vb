Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' Helpers shared by the monitors.
    ''' </summary>
    Public Class Tools_cls

        ''' <summary>
        ''' When the monitoring program started.
        ''' </summary>
        Public Shared ReadOnly Property ProcessMonitorStartTime As DateTime = Process.GetCurrentProcess().StartTime

        ''' <summary>
        ''' Pads text_p with fillChar_p to length_p characters, or cuts it to that length.
        ''' </summary>
        Public Shared Function StringFixLen(text_p As String, length_p As Integer, fillChar_p As Char) As String
            If text_p.Length > length_p Then Return text_p.Substring(0, length_p)
            Return text_p.PadRight(length_p, fillChar_p)
        End Function

    End Class
End Namespace
