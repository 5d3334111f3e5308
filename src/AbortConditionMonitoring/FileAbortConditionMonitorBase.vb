' Base for monitors that watch the files matched by a directory and file mask, polling on a
' background thread. StartMonitoringAsync creates that thread, which about once per second rescans
' the directory, keeps filesToMonitor_lp in step with what exists, and asks the derived class
' through GetCurrentMonitorAbortConditionState whether the files meet its condition. The first
' true answer sets the triggered flag, raises AbortConditionMonitorTriggered on the monitoring
' thread and ends the loop. StopMonitoring and Dispose end the loop and wait for the thread, and
' derived classes read the tracked files through FilesToMonitorCollection.
Imports System.IO
Imports VALSALOR.Tools.ProcessMonitoring
Imports NLog
Imports System.Threading

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Public MustInherit Class FileAbortConditionMonitorBase
  Implements IAbortConditionMonitor

  Public Event ProcessMonitoringStarted(sender As Object,
                                        e As ProcessMonitoringStartedEventArgs) Implements IAbortConditionMonitor.ProcessMonitoringStarted
  Public Event AbortConditionMonitorTriggered(sender As Object,
                                              e As AbortConditionMonitorTriggeredEventArgs) Implements IAbortConditionMonitor.AbortConditionMonitorTriggered

  Private directoryWithFilesToBeMonitored_lp As DirectoryInfo
  Private filemaskForFilesToBeMonitored_lp As String
  Private pathWithFileMask_lp As String
  ''' <summary>
  ''' Filled at construction with the full paths that match when existing files are excluded; later
  ''' matches are compared against it by exact string.
  ''' </summary>
  Private filesToIgnore_lp As New List(Of String)
  Private filesToMonitor_lp As New List(Of String)

  ''' <summary>
  ''' Stays set from StartMonitoringAsync until StopMonitoring, even after the loop exits on a
  ''' trigger, so a triggered monitor must be stopped before it can be started again.
  ''' </summary>
  Private monitoringThread As Thread = Nothing
  Private StopMonitoringRequested As Boolean = False

  Private isRunning_lp As Boolean
  Private abortConditionTriggered_lp As Boolean = False

  Protected MustOverride Function GetFriendlyName() As String
  Protected MustOverride Function GetParamsString() As String
  Protected MustOverride Function GetCurrentMonitorAbortConditionState() As Boolean
  Public MustOverride ReadOnly Property AbortReason As String Implements IAbortConditionMonitor.AbortReason

  Protected Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger()

  Public Sub New(pathWithFileMask_p As String,
                 directoryWithFilesToBeMonitored_p As DirectoryInfo,
                 filemaskForFilesToBeMonitored_p As String,
                 includeExistingFiles As Boolean)
    pathWithFileMask_lp = pathWithFileMask_p
    directoryWithFilesToBeMonitored_lp = directoryWithFilesToBeMonitored_p
    filemaskForFilesToBeMonitored_lp = filemaskForFilesToBeMonitored_p

    ' Files present at construction are excluded for the monitor's whole life, even if they are
    ' later changed, or removed and recreated under the same name.
    If Not includeExistingFiles Then
      filesToIgnore_lp = GetCurrentExistingFiles()
      For Each fileToIgnore In filesToIgnore_lp
        log.Debug("ignoring previously existing file {0}", fileToIgnore)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Returns the live list rather than a copy; code that reads it from a thread other than the
  ''' monitoring thread should hold the lock on it, as GetMonitorConditionsInfo does.
  ''' </summary>
  Protected ReadOnly Property FilesToMonitorCollection As ICollection(Of String)
    Get
      Return filesToMonitor_lp
    End Get
  End Property


  Public Sub StartMonitoringAsync() Implements IAbortConditionMonitor.StartMonitoringAsync
    ' A second start while a thread exists only logs a warning.
    If monitoringThread Is Nothing Then
      log.Debug("starting monitoring thread now")
      StopMonitoringRequested = False
      monitoringThread = New Thread(AddressOf StartMonitoring)
      monitoringThread.Start()
    Else
      log.Warn("cannot start Monitoring, the thread exists")
    End If
  End Sub


  Public Sub StopMonitoring() Implements IAbortConditionMonitor.StopMonitoring
    If monitoringThread IsNot Nothing Then
      log.Debug("stopping monitoring thread...")
      ' The loop notices the flag within one 10 ms slice, but Join also waits for any scan or
      ' condition check already in progress.
      StopMonitoringRequested = True
      monitoringThread.Join()
      monitoringThread = Nothing
      log.Info("monitoring thread stopped!")
    Else
      log.Warn("cannot stop monitoring, no thread exists")
    End If
  End Sub


  Private Sub StartMonitoring()
    Dim previousExistingFiles As List(Of String) = GetCurrentExistingFiles()
    Me.isRunning_lp = True
    ' Started is raised on the monitoring thread, after isRunning is already true.
    RaiseEvent ProcessMonitoringStarted(Me, New ProcessMonitoringStartedEventArgs())
    Do While Not Me.StopMonitoringRequested
      Dim currentExistingFiles = GetCurrentExistingFiles()

      ' Iterating over a copy lets entries be removed from the real list inside the loop.
      Dim existingFilesToMonitorCopy As New List(Of String)(filesToMonitor_lp)
      ' remove existing files that have disappeared
      For Each previousFileToMonitor In existingFilesToMonitorCopy
        If Not currentExistingFiles.Contains(previousFileToMonitor) Then
          log.Info("Removing no longer existing file [{0}] from content check.", previousFileToMonitor)
          SyncLock filesToMonitor_lp
            filesToMonitor_lp.Remove(previousFileToMonitor)
          End SyncLock
        End If
      Next

      ' Add new files to the list of files to test upon successive cycles
      For Each currentExistingFile In currentExistingFiles
        ' In this class only the monitoring thread changes the list, so the checks here run
        ' without the lock and only the changes are locked against readers that copy it.
        If Not filesToMonitor_lp.Contains(currentExistingFile) Then
          log.Info("Including file [{0}] to content check.", currentExistingFile)
          SyncLock filesToMonitor_lp
            filesToMonitor_lp.Add(currentExistingFile)
          End SyncLock
        End If
      Next

      If Me.GetCurrentMonitorAbortConditionState Then
        ' monitor found files matching condition
        Me.abortConditionTriggered_lp = True
        RaiseEvent AbortConditionMonitorTriggered(Me, New AbortConditionMonitorTriggeredEventArgs(True, GetFriendlyName, GetParamsString))
        ' After a trigger nothing is checked again, and AbortConditionTriggered stays true.
        Exit Do
      End If

      ' 100 slices of 10 ms give about one second between polls, while a stop request is still
      ' seen within one slice.
      For i As Integer = 1 To 100 ' simulated sleep
        If StopMonitoringRequested Then Exit Do
        Thread.Sleep(10)
      Next
    Loop
    Me.isRunning_lp = False
  End Sub


  Private Function GetCurrentExistingFiles() As List(Of String)
    Dim currentExistingFiles As New List(Of String)
    ' AllDirectories is used when FilePaths.ContainsSubdirPattern returns true for the path
    ' pattern; otherwise only the top directory is searched.
    Dim searchOption As SearchOption = IIf(FilePaths.ContainsSubdirPattern(pathWithFileMask_lp),
                                           SearchOption.AllDirectories,
                                           SearchOption.TopDirectoryOnly)

    log.Trace($"Searching all files within [{pathWithFileMask_lp}] using Dir search opt:[{searchOption.ToString()}].")
    Dim currentExistingFilesWithFilemask = directoryWithFilesToBeMonitored_lp.GetFiles(filemaskForFilesToBeMonitored_lp, searchOption)
    For Each currentExistingFileWithFilemask In currentExistingFilesWithFilemask
      ' Returns full paths that are not on the ignore list; no matches give an empty list.
      If Not filesToIgnore_lp.Contains(currentExistingFileWithFilemask.FullName) Then
        log.Trace("Adding currently existing file [{0}] to monitoring files for filemask [{1}].", currentExistingFileWithFilemask.FullName, filemaskForFilesToBeMonitored_lp)
        currentExistingFiles.Add(currentExistingFileWithFilemask.FullName)
      Else
        log.Trace("Skipping currently existing file [{0}] for filemask [{1}] because it is contained within the ignore list.", currentExistingFileWithFilemask.FullName, filemaskForFilesToBeMonitored_lp)
      End If
    Next
    Return currentExistingFiles
  End Function

  Public ReadOnly Property IsRunning As Boolean Implements IAbortConditionMonitor.IsRunning
    Get
      Return Me.isRunning_lp
    End Get
  End Property

  Public ReadOnly Property AbortConditionTriggered As Boolean Implements IAbortConditionMonitor.AbortConditionTriggered
    Get
      Return Me.abortConditionTriggered_lp
    End Get
  End Property

  Public Overridable Function GetMonitorConditionsInfo() As List(Of String) Implements IAbortConditionMonitor.GetMonitorConditionsInfo
    Dim monitorConditionsInfo As New List(Of String)
    Dim searchOption As SearchOption = IIf(FilePaths.ContainsSubdirPattern(pathWithFileMask_lp),
                                           SearchOption.AllDirectories,
                                           SearchOption.TopDirectoryOnly)
    monitorConditionsInfo.Add($"     dir and filemask: {pathWithFileMask_lp}")
    monitorConditionsInfo.Add($"using dir search opt.: {searchOption.ToString()}")
    Dim monitoredFilesCurrentlyFound As ICollection(Of String)
    ' The monitoring thread changes the list meanwhile, so a copy is taken under its lock.
    SyncLock filesToMonitor_lp
      monitoredFilesCurrentlyFound = New List(Of String)(FilesToMonitorCollection)
    End SyncLock
    ' Only file names are listed, without their directories; with no tracked files a single "none"
    ' line is added.
    If monitoredFilesCurrentlyFound.Count > 0 Then
      For Each monitoredFileCurrentlyFound In monitoredFilesCurrentlyFound
        monitorConditionsInfo.Add($"      monitoring file: {Path.GetFileName(monitoredFileCurrentlyFound)}")
      Next
    Else
      monitorConditionsInfo.Add($"      monitoring file: none")
    End If

    Return monitorConditionsInfo
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Disposing a monitor that was never started only logs the stop warning.
    Me.StopMonitoring()
  End Sub

End Class
End Namespace
