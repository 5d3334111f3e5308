Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports System.Timers
Imports System.Text

Namespace VALSALOR.Tools.ProcessMonitoring
''' <summary>
''' Class to monitor a text file. Features:
'''  - Only new content is reported
'''  - All characters from the file are reported, including carriage return and newline
'''    characters
''' </summary>
Public Class FileMonitor : Implements IFileMonitor

    Protected Shared ReadOnly log As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Private Property FileSearchMask_DPNE As String
    Private Property FileWaitSearchTime_sec As Integer = -1
    Private Property TailForceTime_ms As Integer = 5000
    Private Property fileFound As Boolean = False

    Private LastReadPosition As Long
    ''' <summary>
    ''' Keeps the bytes of a character that a read split, so the next read completes it.
    ''' </summary>
    Private TailDecoder As Decoder

    Private FileWatcher As FileSystemWatcher
    Private FileWaitWatcher As FileSystemWatcher

    Private ForceTailTimer As System.Timers.Timer

    Public Property StopProcessMonitoring As Boolean = False Implements IFileMonitor.StopProcessMonitoring
    Public Property TCServerID As String = "" Implements IFileMonitor.TCServerID

    ''' <summary>
    ''' Uses logic to process events to decide to the end of the monitoring for CMM jobs.
    ''' If true the monitoring end is decided by the file monitor (Teamcenter log file monitoring for CMM).
    ''' </summary>
    Private Property UseCMMStopMethod As Boolean = False

    ''' <summary>
    ''' Kill Teamcenter server process when we reach the end of execution.
    ''' </summary>
    ''' <remarks>'Teamcenter Integration: The connect string is' logtext must start with the Teamcenter log line.</remarks>
    Private Property KillTCServerProcessOnEnd As Boolean = False


    ''' <summary>
    ''' The mask may hold * or ? in the file name. It is resolved to a concrete file only when
    ''' StartMonitoring runs.
    ''' </summary>
    Public Sub New(ByVal FileSearchMask_DPNE_p As String, ByVal UseCMMStopMethod_p As Boolean, ByVal KillTCServerProcessOnEnd_p As Boolean)
        FileSearchMask_DPNE = FileSearchMask_DPNE_p
        UseCMMStopMethod = UseCMMStopMethod_p
        KillTCServerProcessOnEnd = KillTCServerProcessOnEnd_p
    End Sub

    ''' <summary>
    ''' A fileWaitSearchTime_sec_p of -1 means no time limit. The folder is still watched for the
    ''' file, but FileNotFound is raised at once instead of a timeout being armed.
    ''' </summary>
    Public Sub StartMonitoring(Optional tailFromBeginning As Boolean = False,
                                Optional tailForceMilliseconds As Integer = 5000,
                                Optional fileWaitSearchTime_sec_p As Integer = -1,
                                Optional processToMonitorStartTime_p As DateTime = Nothing) Implements IFileMonitor.StartMonitoring

        FileWaitSearchTime_sec = fileWaitSearchTime_sec_p
        TailForceTime_ms = tailForceMilliseconds

        If String.IsNullOrEmpty(FileSearchMask_DPNE) Then
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, "Cannot monitor file, FilePath property is null or empty."))
            Exit Sub
        End If

        ' When nothing matches, GetFirstMatchingFile returns the mask unchanged. File.Exists below
        ' then fails and the wait path takes over.
        If FileMonitor.ContainsWildcards(FileSearchMask_DPNE) Then
            If FileMonitor.WildcardFileExists(FileSearchMask_DPNE) Then
                FileSearchMask_DPNE = FileMonitor.GetFirstMatchingFile(FileSearchMask_DPNE, processToMonitorStartTime_p)
            End If
        End If

        If Not File.Exists(FileSearchMask_DPNE) Then

            '                                  File 
            '                                 exists 
            '                            No                 Yes
            '          FileWaitSearchTime_sec > -1           Report Yes
            '                Yes           No           Start Monitoring
            '          Start waiting    Report No
            '            for file
            '

            FileWaitWatcherAddHandel()
            ' The watcher and timer are only set up later, by FileCreatedHandler, once the file
            ' appears.
            Exit Sub
        End If

        Dim fi As New FileInfo(FileSearchMask_DPNE)

        ' When reading from the beginning, the whole file is reported before the watcher exists.
        ' Otherwise only bytes written after this point are reported.
        If tailFromBeginning Then
            ' Invoke the event handlers, so that the entire file up to this point is reported
            TailFileChanges()
        Else
            ' Set the last read position to the end of the file
            LastReadPosition = fi.Length
        End If

        ' Watch the file with a FileSystemWatcher for changes, deleting, renaming
        FileWatcher = New FileSystemWatcher(fi.DirectoryName, fi.Name)
        AddHandler FileWatcher.Changed, AddressOf FileChangedHandler
        AddHandler FileWatcher.Deleted, AddressOf FileDeletedHandler
        AddHandler FileWatcher.Renamed, AddressOf FileRenamedHandler
        AddHandler FileWatcher.Error, AddressOf FileErrorHandler
        FileWatcher.EnableRaisingEvents = True

        ' Zero or a negative value disables the fallback timer, so changes are picked up from
        ' watcher events only.
        If tailForceMilliseconds > 0 Then
            ' Set up a timer to force a tail, just in case the file watcher fails
            ForceTailTimer = New System.Timers.Timer(tailForceMilliseconds)
            AddHandler ForceTailTimer.Elapsed, AddressOf ForceTailTimerElapsedHandler
            ForceTailTimer.AutoReset = True
            ForceTailTimer.Start()
        End If

        ' Raise an event, now that monitoring has started
        RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.Started))

    End Sub

    ''' <summary>
    ''' For the case when the file did not exist at the time we started the monitoring process.
    ''' </summary>
    Private Sub FileWaitWatcherAddHandel()
        ' FileSystemWatcher throws if this directory does not exist, so the folder itself must
        ' already be present.
        Dim dpn As String = System.IO.Path.GetDirectoryName(FileSearchMask_DPNE)

        ' Watch the folder with a FileSystemWatcher for the file creation
        FileWaitWatcher = New FileSystemWatcher(dpn)
        FileWaitWatcher.IncludeSubdirectories = FilePaths.ContainsSubdirPattern(FileSearchMask_DPNE)

        AddHandler FileWaitWatcher.Created, AddressOf FileCreatedHandler
        AddHandler FileWaitWatcher.Error, AddressOf FileErrorHandler
        FileWaitWatcher.EnableRaisingEvents = True
        If FileWaitSearchTime_sec <> -1 Then
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, FileWaitSearchTime_sec))

            ' Polls every 100 ms until the file shows up or the deadline passes. For example, 30
            ' seconds gives about 300 checks. On timeout it stops all monitoring and sets
            ' StopProcessMonitoring.
            System.Threading.Tasks.Task.Run(
            Sub()
                Dim stopWaitingTime As DateTime = DateTime.Now.AddSeconds(FileWaitSearchTime_sec)
                Do
                    If fileFound Then
                        Exit Do
                    End If
                    If DateTime.Now > stopWaitingTime Then
                        RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, String.Format("File was not found within {0} seconds!", FileWaitSearchTime_sec.ToString)))
                        StopMonitoring()
                        StopProcessMonitoring = True
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(100)
                Loop
            End Sub)

        Else
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.FileNotFound))
        End If
    End Sub

    ''' <summary>
    ''' With wildcards the name is matched using VB Like, which also treats #, [ and ] as pattern
    ''' characters. Only the file name is matched, also for a file created in a subfolder.
    ''' </summary>
    Private Sub FileCreatedHandler(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        Dim strFN As String = System.IO.Path.GetFileName(FileSearchMask_DPNE)
        If FileMonitor.ContainsWildcards(strFN) Then
            fileFound = System.IO.Path.GetFileName(e.Name) Like strFN
        Else
            fileFound = (System.IO.Path.GetFileName(e.Name) = strFN)
        End If

        If fileFound Then
            ' The mask is replaced by the real path, so later reads and events use the created
            ' file.
            FileSearchMask_DPNE = e.FullPath
            ' The wait watcher is torn down before monitoring restarts, so no further creation
            ' events re-enter StartMonitoring. fileFound stays true, which ends the timeout loop.
            FileWaitWatcher.EnableRaisingEvents = False

            RemoveHandler FileWaitWatcher.Error, AddressOf FileErrorHandler
            RemoveHandler FileWaitWatcher.Created, AddressOf FileCreatedHandler
            FileWaitWatcher.Dispose()
            FileWaitWatcher = Nothing
            ' Reads from the start so that content written before the watcher attached is not
            ' lost, with the caller's force tail interval.
            StartMonitoring(True, TailForceTime_ms, -1)
        End If
    End Sub
    ''' <summary>
    ''' Stop monitoring the file
    ''' </summary>
    Public Sub StopMonitoring() Implements IFileMonitor.StopMonitoring

        If Not FileWaitWatcher Is Nothing Then
            FileWaitWatcher.EnableRaisingEvents = False
            RemoveHandler FileWaitWatcher.Created, AddressOf FileCreatedHandler
            FileWaitWatcher.Dispose()
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.StoppedWaitMonitoring))
        End If

        If Not FileWatcher Is Nothing Then
            FileWatcher.EnableRaisingEvents = False
            RemoveHandler FileWatcher.Changed, AddressOf FileChangedHandler
            RemoveHandler FileWatcher.Deleted, AddressOf FileDeletedHandler
            RemoveHandler FileWatcher.Renamed, AddressOf FileRenamedHandler
            RemoveHandler FileWatcher.Error, AddressOf FileErrorHandler
            FileWatcher.Dispose()
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.StoppedMonitoring))
        End If

        If Not ForceTailTimer Is Nothing Then
            ForceTailTimer.Enabled = False
            RemoveHandler ForceTailTimer.Elapsed, AddressOf ForceTailTimerElapsedHandler
            ForceTailTimer.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Test if the path passed contains wildcards
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns>Boolean,true if the path contains '*' or '?'</returns>
    ''' <remarks></remarks>
    Public Shared Function ContainsWildcards(path As String) As Boolean
        Return path.Contains("*") Or path.Contains("?")
    End Function

    ''' <summary>
    ''' Get the first file that matches the search pattern.
    ''' </summary>
    ''' <param name="File_DPNE_p">DPNE with search pattern for file name.</param>
    ''' <param name="processToMonitorStartTime_p">Optional. When we iterate through more processes, the start time of the process to monitor, used to filter the files.</param>
    Public Shared Function GetFirstMatchingFile(ByVal File_DPNE_p As String, Optional processToMonitorStartTime_p As DateTime = Nothing) As String
        Dim dpn As String = System.IO.Path.GetDirectoryName(File_DPNE_p)
        Dim fn As String = System.IO.Path.GetFileName(File_DPNE_p)

        Try
            If Directory.Exists(dpn) Then
                Dim di As New DirectoryInfo(dpn)
                Dim fisub As IOrderedEnumerable(Of FileInfo) = di.GetFiles(fn, If(FilePaths.ContainsSubdirPattern(File_DPNE_p), SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).OrderByDescending(Function(x) x.LastWriteTime)
                If fisub IsNot Nothing AndAlso fisub.Count > 0 Then

                    ' An unset DateTime parameter equals DateTime.MinValue, so this branch needs a
                    ' caller-supplied start time.
                    If processToMonitorStartTime_p <> Nothing AndAlso Tools_cls.ProcessMonitorStartTime < processToMonitorStartTime_p Then     'We are inside failure folder monitoring loop.
                        If processToMonitorStartTime_p < fisub(0).LastWriteTime Then
                            Return fisub(0).FullName
                        End If
                    Else
                        Return fisub(0).FullName
                    End If
                End If
            End If
        Catch ex As Exception
            log.Warn(ex, "Cannot search for files matching {0}: {1}", File_DPNE_p, ex.Message)
        End Try

        Return File_DPNE_p
    End Function

    ''' <summary>
    ''' Test if the path (file DPNE) passed exists or contains a matcihg file name.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns>Boolean,true if a matching path is found.</returns>
    ''' <remarks></remarks>
    Public Shared Function WildcardFileExists(path As String) As Boolean
        Return File.Exists(GetFirstMatchingFile(path))
    End Function

    Private Sub TailFileChanges()
        ' A Static local in an instance method is per instance. This lock therefore serializes the
        ' timer and watcher callbacks of one monitor, which run on thread-pool threads.
        Static tailLock As Object = New Object()
        SyncLock tailLock
            TailFileChangesImplementation()
        End SyncLock
    End Sub

    Private Sub TailFileChangesImplementation()

        Dim sb As New StringBuilder()

        Try
            ' FileShare.ReadWrite lets the writing process keep the file open while it is being
            ' read.
            Using fs As FileStream = File.Open(FileSearchMask_DPNE, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                ' If the file size hasn't changed, there is nothing to do. If the file
                ' size is smaller than the last read position, it has been "rolled over"
                ' to an empty file. Since FileSystemWatcher events can be slightly delayed,
                ' it appears that sometimes the file size can be reported to be smaller than
                ' it is when we read it, leading to a partial line being read. Therefore, if
                ' the file size is less than the last read position, read whole file.
                If fs.Length < LastReadPosition Then
                    ' A file shorter than what was already read is treated as rolled over and is
                    ' re-read from offset 0.
                    LastReadPosition = 0
                    TailDecoder = Nothing
                End If

                If (fs.Length > LastReadPosition) Then

                    ' Get the encoding of the file
                    Dim enc As System.Text.Encoding = DetectFileEncoding(fs)
                    If TailDecoder Is Nothing Then TailDecoder = enc.GetDecoder()

                    Dim bytesRead As Integer
                    ' Read a maximum of 10K of bytes
                    Dim bytes(10240 - 1) As Byte
                    ' Room also for the up to 4 bytes the decoder may keep from the read before.
                    Dim chars(enc.GetMaxCharCount(bytes.Length + 4) - 1) As Char
                    ' Read from last read position
                    fs.Seek(LastReadPosition, SeekOrigin.Begin)
                    ' Reads 10 KB chunks until a short read. For example, 25,000 new bytes are
                    ' read as 10240, 10240 and 4520, and the loop stops after 4520. An exact
                    ' multiple ends with one extra read of 0 bytes.
                    Do
                        ' Read data from the file
                        bytesRead = fs.Read(bytes, 0, bytes.Length)
                        ' Update last read position
                        LastReadPosition += bytesRead
                        ' Convert., then append the data
                        sb.Append(chars, 0, TailDecoder.GetChars(bytes, 0, bytesRead, chars, 0))
                    Loop While (bytesRead = bytes.Length)
                End If

            End Using

            ' Convert all CR-LF and CR to LF
            sb.Replace(vbCrLf, vbLf)
            ' Order matters. CR-LF must be converted before lone CR, otherwise each CR-LF would
            ' become two LFs and produce empty lines.
            sb.Replace(ControlChars.Cr, ControlChars.Lf)

            If (sb.Length > 0) Then

                ' Remove final LF
                If (sb(sb.Length - 1) = ControlChars.Lf) Then
                    ' Without this, Split would return a trailing empty string. For example,
                    ' "a\nb\n" gives "a","b" instead of "a","b","".
                    sb.Length -= 1
                End If

                ' Split the text read on newline. This could be done with a regex, but
                ' why incur the performance hit?
                Dim astrStrings As String() = sb.ToString().Split(New Char() {ControlChars.Lf})

                ' The id is only captured while none is stored yet. If several connect lines
                ' arrive in one batch, the last one wins.
                If KillTCServerProcessOnEnd And String.IsNullOrEmpty(TCServerID) Then
                    For Each linetext As String In astrStrings
                        If linetext.ToUpper.StartsWith("Teamcenter Integration: The connect string is".ToUpper) Then
                            If linetext.ToUpper.Contains(" tctp://".ToUpper) Then
                                ' 8 is the length of the searched marker including its leading
                                ' space, so the id is the trimmed text after it. The match ignores
                                ' case.
                                TCServerID = linetext.Substring(linetext.ToUpper.IndexOf(" tctp://".ToUpper) + 8).Trim
                            End If
                        End If
                    Next
                End If

                ' Raise event with the file change details.
                RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, astrStrings))
            End If

        Catch ioex As System.IO.IOException
            ' Errors are reported to listeners instead of being thrown, because this runs on
            ' watcher and timer threads where nobody catches them.
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, "An IO Exception occoured: " & ioex.Message))
        Catch ex As System.Exception
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, "An error occoured: " & ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Reads the byte order mark at offset 0. Without a BOM, including files shorter than 4 bytes,
    ''' UTF-8 is used.
    ''' </summary>
    Private Function DetectFileEncoding(ByVal fs As FileStream) As Encoding

        Dim bom(3) As Byte
        fs.Read(bom, 0, 4)

        If bom(0) = &H2B AndAlso bom(1) = &H2F AndAlso bom(2) = &H76 Then Return Encoding.UTF7
        If bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then Return Encoding.UTF8
        If bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = 0 AndAlso bom(3) = 0 Then Return Encoding.UTF32 ' UTF-32 LE
        If bom(0) = &HFF AndAlso bom(1) = &HFE Then Return Encoding.Unicode                     ' UTF-16LE
        If bom(0) = &HFE AndAlso bom(1) = &HFF Then Return Encoding.BigEndianUnicode            ' UTF-16 BE
        If bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then Return New UTF32Encoding(True, True) ' UTF-32 BE

        Return Encoding.UTF8
    End Function

    ''' <summary>
    ''' Event with changes to file are raised
    ''' </summary>
    Public Event FileMonitoringEvent(sender As Object, e As FileMonitoringEventArgs) Implements IFileMonitor.FileMonitoringEvent

    ' The ForceTailTimer is used just in case the FileChanged event isn't
    ' telling us everything that's happening with the file.
    Private Sub ForceTailTimerElapsedHandler(sender As Object, e As ElapsedEventArgs)
        TailFileChanges()
    End Sub

    ''' <summary>
    ''' Stopping and starting the timer restarts its interval. The forced tail therefore only fires
    ''' after a quiet period with no change events.
    ''' </summary>
    Private Sub FileChangedHandler(sender As Object, e As FileSystemEventArgs)
        ' Pause the force tail timer
        If Not ForceTailTimer Is Nothing Then ForceTailTimer.Stop()

        TailFileChanges()

        ' Restart the force Tail timer
        If Not ForceTailTimer Is Nothing Then ForceTailTimer.Start()
    End Sub

    Private Sub FileDeletedHandler(sender As Object, e As FileSystemEventArgs)
        RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.Deleted))

        StopMonitoring()

        ' Only when UseCMMStopMethod is set does deletion also end process monitoring. A rename
        ' never does.
        If UseCMMStopMethod = True Then
            StopProcessMonitoring = True
        End If
    End Sub

    Private Sub FileRenamedHandler(sender As Object, e As RenamedEventArgs)
        RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, "The file was renamed."))
        StopMonitoring()
    End Sub

    Private Sub FileErrorHandler(sender As Object, e As ErrorEventArgs)
        Dim strEx As String
        Dim ex As Exception

        ex = e.GetException
        ' A buffer overflow only drops change notifications. The next tail still reads everything
        ' from LastReadPosition, so monitoring continues.
        If ex IsNot Nothing AndAlso ex.GetType Is GetType(System.IO.InternalBufferOverflowException) Then
            log.Warn("Skipping InternalBufferOverflowException ({0}) because this is irrelevant for the file monitoring functionality.", ex.Message)
        Else
            'IMPORTANT: InternalBufferOverflowException
            'https://www.codeproject.com/Articles/18269/Tracking-File-System-Changes
            'http://stackoverflow.com/questions/10311493/filesystemwatcher-vs-internalbufferoverflowexception-a-permanent-solution

            If ex IsNot Nothing Then
                strEx = ex.Message
            Else
                strEx = "No exception object available."
            End If
            RaiseEvent FileMonitoringEvent(Me, New FileMonitoringEventArgs(FileSearchMask_DPNE, "An error occoured: " & strEx))
            ' Any other watcher error ends file monitoring.
            StopMonitoring()
        End If

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' StopMonitoring is only called when disposing is true, and only on the first call.
        If Not Me.disposedValue Then
            If disposing Then
                StopMonitoring()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IFileMonitor.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
