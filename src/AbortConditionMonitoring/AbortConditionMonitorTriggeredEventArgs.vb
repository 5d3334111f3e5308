Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    Public Class AbortConditionMonitorTriggeredEventArgs
        Inherits EventArgs

        Public Sub New(inAbortCondition_p As Boolean, friendlyName_p As String, paramsString_p As String)
            InAbortCondition = inAbortCondition_p
            FriendlyName = friendlyName_p
            ParamsString = paramsString_p
        End Sub

        ''' <summary>
        ''' True when the condition turned true, False when it turned false again.
        ''' </summary>
        Public ReadOnly Property InAbortCondition As Boolean
        Public ReadOnly Property FriendlyName As String
        Public ReadOnly Property ParamsString As String
    End Class
End Namespace
