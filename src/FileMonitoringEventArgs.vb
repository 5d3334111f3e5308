Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' What happened to the monitored file: a message, a kind of event, a wait time or the new lines.
    ''' Each constructor fills one of them.
    ''' </summary>
    Public Class FileMonitoringEventArgs
        Inherits EventArgs

        Public Sub New(filePath_p As String, message_p As String)
            FilePath = filePath_p
            Message = message_p
        End Sub

        Public Sub New(filePath_p As String, kind_p As FileMonitoringEventKind)
            FilePath = filePath_p
            Kind = kind_p
        End Sub

        Public Sub New(filePath_p As String, waitSeconds_p As Integer)
            FilePath = filePath_p
            WaitSeconds = waitSeconds_p
        End Sub

        Public Sub New(filePath_p As String, lines_p As String())
            FilePath = filePath_p
            Lines = lines_p
        End Sub

        Public ReadOnly Property FilePath As String
        Public ReadOnly Property Message As String
        ''' <summary>
        ''' Nothing unless the event is one of the kinds.
        ''' </summary>
        Public ReadOnly Property Kind As FileMonitoringEventKind?
        ''' <summary>
        ''' The seconds the monitor waits for the file to appear.
        ''' </summary>
        Public ReadOnly Property WaitSeconds As Integer
        Public ReadOnly Property Lines As String()
    End Class
End Namespace
