Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    Public Class FileMonitoringRules

        ''' <summary>
        ''' False: files that exist when monitoring starts are ignored.
        ''' </summary>
        Public Property IncludingExistingFiles As Boolean
        ''' <summary>
        ''' TriggerData: the span within which a file must be written.
        ''' </summary>
        Public Property LastModifiedDateChanges As New FileTriggerRule(Of TimeSpan)
        ''' <summary>
        ''' TriggerData: the strings that no file may contain.
        ''' </summary>
        Public Property ContainingText As New FileTriggerRule(Of String())

    End Class
End Namespace
