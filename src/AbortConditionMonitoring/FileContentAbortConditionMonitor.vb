' Reports an abort when any monitored file contains one of the configured search strings. The
' constructor records the longest search string, which sizes the buffer trimming. On each check,
' GetCurrentMonitorAbortConditionState walks the base class's file list and calls FileContains per
' file. FileContains keeps a per-path FileContent record holding a growing text buffer, the read
' offset and the last seen write time and length, so only newly appended bytes are read on later
' checks. The first match sets the text returned by AbortReason.
Imports System.Text
Imports System.IO

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
    Public Class FileContentAbortConditionMonitor
        Inherits FileAbortConditionMonitorBase

        Private abortReason_lp As String = "no abort triggered"

        Private ReadOnly contentToSearchFor As IEnumerable(Of String)

        ''' <summary>
        ''' Starts at 0 and ends up as the length of the longest search string; it widens the part
        ''' of the buffer that survives trimming.
        ''' </summary>
        Private MaxSearchStringLength As Integer

        Public Sub New(pathWithFileMask_p As String,
                       directoryWithFilesToBeMonitored_p As DirectoryInfo,
                       filemaskForFilesToBeMonitored_p As String,
                       includeExistingFiles_p As Boolean,
                       contentToSearchFor_p As IEnumerable(Of String))
            MyBase.New(pathWithFileMask_p, directoryWithFilesToBeMonitored_p, filemaskForFilesToBeMonitored_p, includeExistingFiles_p)
            Me.contentToSearchFor = contentToSearchFor_p
            ' A Nothing element in contentToSearchFor_p would throw here, so every search string
            ' must be non-null.
            For Each s As String In contentToSearchFor_p
                If s.Length > MaxSearchStringLength Then
                    MaxSearchStringLength = s.Length
                End If
            Next
        End Sub

        ''' <summary>
        ''' Per-file read state kept between checks, so each call appends only what was written
        ''' since the previous one.
        ''' </summary>
        Private Class FileContent

            Public Sub New()
            End Sub

            Public Overrides Function ToString() As String
                Return content.ToString()
            End Function

            Public ReadOnly content As New System.Text.StringBuilder
            Public nextReadPosition As Long = 0
            Public lastFileWriteTime As Date = Date.MinValue
            Public lastFileLength As Long

        End Class

        ''' <summary>
        ''' Keyed by the path string exactly as passed in; entries are added on first sight and
        ''' never removed.
        ''' </summary>
        Private ReadOnly fileContentDictionary As New Dictionary(Of String, FileContent)

        ''' <summary>
        ''' searches the file for a given string
        ''' </summary>
        Private Function FileContains(file_DPNE_p As String,
                                      contentToSearchFor_p As IEnumerable(Of String)) As String

            Try

                If Not fileContentDictionary.ContainsKey(file_DPNE_p) Then
                    fileContentDictionary.Add(file_DPNE_p, New FileContent)
                End If

                Dim fileContent As FileContent = fileContentDictionary.Item(file_DPNE_p)

                Dim fileInfo As New FileInfo(file_DPNE_p)

                ' Matching write time and length mean nothing new was written, so the file reports
                ' no match, even if its buffer holds a search string from earlier.
                If fileInfo.LastWriteTimeUtc = fileContent.lastFileWriteTime And
                    fileInfo.Length = fileContent.lastFileLength Then
                    Return String.Empty
                End If

                ' A shorter file means it was truncated or replaced, so reading restarts at offset
                ' 0; the old buffer is kept and the new text is appended after it.
                If fileInfo.Length < fileContent.lastFileLength Then
                    fileContent.nextReadPosition = 0
                End If
                fileContent.lastFileLength = fileInfo.Length

                fileContent.lastFileWriteTime = fileInfo.LastWriteTimeUtc

                'remove content older than 1MB plus 10 * maxSearchStringLength
                Dim halfSize As Integer = 1024 * 1024 + MaxSearchStringLength * 10

                ' Example: with a longest search string of 20, halfSize is 1048576 + 200 =
                ' 1048776; once the buffer exceeds 2097552 chars, it is cut back to its last
                ' 1048776 chars.
                If fileContent.content.Length > halfSize * 2 Then
                    'remove older characters from beginning
                    Dim charactersToRemove As Integer = fileContent.content.Length - halfSize
                    log.Trace("Removing first {0} characters from fileContent {1} which has a length of {2}.", charactersToRemove, file_DPNE_p, fileContent.content.Length)
                    fileContent.content.Remove(0, charactersToRemove)
                End If

                Using fs As FileStream = File.Open(file_DPNE_p, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)


                    If fs.CanSeek Then
                        log.Trace("Seeking to position {0} of file [{1}] to read new content.", fileContent.nextReadPosition, file_DPNE_p)
                        fs.Seek(fileContent.nextReadPosition, SeekOrigin.Begin)
                    Else
                        log.Warn("Cannot use Seek to read new content of file [{0}], this could impact performance because the file will be read completely for each check.", file_DPNE_p)
                        ' Without seeking, the stream is read from its start, so the buffer is
                        ' cleared to avoid holding the text twice.
                        fileContent.content.Length = 0
                    End If

                    'read only new content
                    Using sr As TextReader = New StreamReader(fs)
                        fileContent.content.Append(sr.ReadToEnd)
                        ' After ReadToEnd the stream sits at end of file, and that byte offset is
                        ' where the next check seeks to.
                        fileContent.nextReadPosition = fs.Position
                    End Using

                End Using

                Dim wholeFileContentAsString As String = fileContent.ToString()

                log.Info("File Content of {0}:", file_DPNE_p)
                ' CR and LF are shown as letters so the whole buffer prints as one log line.
                log.Info(wholeFileContentAsString.Replace(vbCr, "CR").Replace(vbLf, "LF"))

                ' Strings are tried in enumeration order, and the first one found is returned; a
                ' success of either kind clears the shared failure counter.
                For Each s As String In contentToSearchFor_p

                    If wholeFileContentAsString.Contains(s) Then
                        errorCounter = 0
                        Return s
                    End If

                Next

                errorCounter = 0

            Catch ex As Exception
                ' Counts consecutive failures. Any failure is treated as no match, and the next
                ' check reads the file again.
                errorCounter += 1
                If fileContentDictionary.ContainsKey(file_DPNE_p) Then fileContentDictionary(file_DPNE_p).lastFileWriteTime = Date.MinValue
                ' The counter is one field shared by all files, so more than 10 failures in a row
                ' across any files raise the log level from Debug to Warn.
                If errorCounter > 10 Then
                    log.WarnException(String.Format("{0}.FileContains: {1} (this is the {2}. occurence in row)", Me.GetType.Name, ex.Message, errorCounter), ex)
                Else
                    log.DebugException(String.Format("{0}.FileContains: {1}", Me.GetType.Name, ex.Message), ex)
                End If

            End Try

            Return String.Empty

        End Function

        Private errorCounter As Integer

        Protected Overrides Function GetFriendlyName() As String

            Return "FileContent"

        End Function

        Protected Overrides Function GetParamsString() As String

            Return "matching file contains abort rule string"

        End Function

        ''' <summary>
        ''' Returns True at the first file whose FileContains result is non-empty; later files are
        ''' not read in that check.
        ''' </summary>
        Protected Overrides Function GetCurrentMonitorAbortConditionState() As Boolean

            If FilesToMonitorCollection.Count = 0 Then
                log.Trace("No file to monitor found, ignoring trigger")
                Return False
            End If

            For Each filePath As String In FilesToMonitorCollection

                Dim fileContainsResult As String = FileContains(filePath, contentToSearchFor)
                If fileContainsResult <> String.Empty Then
                    ' abortReason_lp is not reset on a False result, so AbortReason keeps the last
                    ' match text.
                    abortReason_lp = String.Format("file {0} contains the string ""{1}""", filePath, fileContainsResult)
                    log.Debug(abortReason_lp)
                    Return True
                End If

            Next

            log.Debug("no monitored file contains any of the abort rule strings")

            Return False

        End Function

        ''' <summary>
        ''' Lists the search strings first, then appends the base class's lines.
        ''' </summary>
        Public Overrides Function GetMonitorConditionsInfo() As List(Of String)

            Dim l As New List(Of String)
            l.Add(" - File Content      : no file has to contain any of the given strings")
            For Each s As String In contentToSearchFor
                l.Add(String.Format("               string: {0}", s))
            Next
            l.AddRange(MyBase.GetMonitorConditionsInfo())
            Return l
        End Function

        Public Overrides ReadOnly Property AbortReason As String
            Get
                Return abortReason_lp
            End Get
        End Property


    End Class
End Namespace
