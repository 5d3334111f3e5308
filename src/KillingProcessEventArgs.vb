Namespace VALSALOR.Tools.ProcessMonitoring
    ''' <summary>
    ''' Carries the process about to be ended and the two switches for that kill to handlers of
    ''' KillingProcess. All three values are set once in the constructor and are read-only after
    ''' that.
    ''' </summary>
    Public Class KillingProcessEventArgs
        Inherits EventArgs

        Public Sub New(process_p As Process, killChildProcesses_p As Boolean, simulateProcessTermination_p As Boolean)
            Process = process_p
            KillChildProcesses = killChildProcesses_p
            SimulateProcessTermination = simulateProcessTermination_p
        End Sub

        Public ReadOnly Property Process As Process
        Public ReadOnly Property KillChildProcesses As Boolean
        Public ReadOnly Property SimulateProcessTermination As Boolean
    End Class
End Namespace
