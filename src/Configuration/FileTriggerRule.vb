Namespace VALSALOR.Tools.ProcessMonitoring.Configuration
    ''' <summary>
    ''' A rule over the files of a folder, off while Directory is Nothing.
    ''' </summary>
    Public Class FileTriggerRule(Of T)

        ''' <summary>
        ''' The folder and file mask, e.g. C:\jobs\*.log.
        ''' </summary>
        Public Property pathWithFileMask As String

        ''' <summary>
        ''' The folder of pathWithFileMask, Nothing while it is not set.
        ''' </summary>
        Public ReadOnly Property Directory As IO.DirectoryInfo
            Get
                If pathWithFileMask Is Nothing Then Return Nothing
                Return New IO.DirectoryInfo(IO.Path.GetDirectoryName(pathWithFileMask))
            End Get
        End Property

        Public ReadOnly Property FileMask As String
            Get
                Return IO.Path.GetFileName(pathWithFileMask)
            End Get
        End Property

        Public Property TriggerData As T

    End Class
End Namespace
