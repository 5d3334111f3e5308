Imports NLog

Namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
''' <summary>
''' Observes one process. A background thread samples memory 10 times a second and keeps the last 60
''' seconds for averaging. CPU usage is measured between calls.
''' </summary>
Public Class ProcessStateProvider : Implements IProcessStateProvider

    Private Shared ReadOnly log As Logger = LogManager.GetCurrentClassLogger()

    Private process As Process
    Private processUsesNCores As Integer

    'memory measuring
    Private memoryAveragingThread As Threading.Thread
    Private Const memoryMeasureSeconds As Integer = 60
    Private Const memoryMeasureCountPerSecond As Integer = 10
    ''' <summary>
    ''' 60 s × 10 per second = 600 samples in the averaging window.
    ''' </summary>
    Private Const memoryMeasureCount As Integer = memoryMeasureSeconds * memoryMeasureCountPerSecond
    Private memoryMeasuresPointer As Integer = 0
    ''' <summary>
    ''' Each sample is stored twice, at the pointer and at pointer + 600, so any window of up to 600
    ''' samples starting at the pointer can be read without wrapping.
    ''' </summary>
    Private totalMemoryMeasures(0 To 2 * memoryMeasureCount) As Double
    Private privateMemoryMeasures(0 To 2 * memoryMeasureCount) As Double

    ''' <summary>
    ''' Initializes the ProcessStateProvider with the process to observe and the number of processor cores used in the monitored process.
    ''' Note if you do not know the real number of cores, specify Integer.MaxValue
    ''' </summary>
    ''' <param name="process"></param>
    ''' <param name="processUsesNCores"></param>
    Public Sub Initialize(process As Process, processUsesNCores As Integer) Implements IProcessStateProvider.Initialize
        Me.process = process
        ' Integer.MaxValue or any count above ProcessorCount is clamped to ProcessorCount. The
        ' value divides processor time in GetCpuUsagePercent, so it must be at least 1.
        If processUsesNCores > Environment.ProcessorCount Then
            'As ProcessorCount can change over the lifetime of the application due to processor hot-add scenarios, for unpredictable affinities the higher value of ProcessorCount should be used
            Me.processUsesNCores = Environment.ProcessorCount
        Else
            Me.processUsesNCores = processUsesNCores
        End If
    End Sub

#Region "background memory averaging"
    Public Sub Run() Implements IProcessStateProvider.Run
        ' Only the first call starts the sampling thread; later calls do nothing until Dispose
        ' clears it.
        If memoryAveragingThread Is Nothing Then
            memoryAveragingThread = New Threading.Thread(AddressOf MemoryAveraging)
            memoryAveragingThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' The whole buffer starts filled with the first reading, so averages taken before 60 s have
    ''' passed are not pulled towards zero.
    ''' </summary>
    Private Sub MemoryAveraging()
        Try
            'initialize measures array with current value
            totalMemoryMeasures(0) = process.WorkingSet64 / (1024 * 1024)
            privateMemoryMeasures(0) = process.PrivateMemorySize64 / (1024 * 1024)
            For i As Integer = 1 To 2 * memoryMeasureCount - 1
                totalMemoryMeasures(i) = totalMemoryMeasures(0)
                privateMemoryMeasures(i) = privateMemoryMeasures(0)
            Next

            Do
                'get new current value and copy it to the extended array
                process.Refresh()
                ' Write the sample and its mirror, e.g. pointer 5 writes indices 5 and 605.
                Me.totalMemoryMeasures(memoryMeasuresPointer) = process.WorkingSet64 / (1024 * 1024)
                totalMemoryMeasures(memoryMeasuresPointer + memoryMeasureCount) = totalMemoryMeasures(memoryMeasuresPointer)
                Me.privateMemoryMeasures(memoryMeasuresPointer) = process.PrivateMemorySize64 / (1024 * 1024)
                privateMemoryMeasures(memoryMeasuresPointer + memoryMeasureCount) = privateMemoryMeasures(memoryMeasuresPointer)

                'wait for next measuring period
                Threading.Thread.Sleep(TimeSpan.FromSeconds(1 / memoryMeasureCountPerSecond))

                'decrement pointer
                ' The pointer moves downwards and wraps from 0 to 599, so the newest sample is at
                ' the pointer and higher indices are older. It is set once, so a reader never sees -1.
                memoryMeasuresPointer = If(memoryMeasuresPointer = 0, memoryMeasureCount - 1, memoryMeasuresPointer - 1)
            Loop While Not process.HasExited
        Catch ex As Threading.ThreadInterruptedException
            'end thread here
        Catch ex As Exception
            ' Any other error ends sampling after this warning; the averages then keep returning
            ' the last buffered values.
            log.WarnException($"Error collection memory statistics: {ex.Message}", ex)
        End Try

    End Sub

    Public Function GetTotalMemoryUsageMb(averageTimespan As TimeSpan) As Double Implements IProcessStateProvider.GetTotalMemoryUsageMb
        ' Number of samples to average, e.g. 5 s gives 50 samples, capped at 600. A zero timespan
        ' gives 0 samples and 0/0, so NaN.
        Dim measureCountInAverageSpan As Integer = CType(averageTimespan.TotalSeconds * memoryMeasureCountPerSecond, Integer)
        If measureCountInAverageSpan > memoryMeasureCount Then
            measureCountInAverageSpan = memoryMeasureCount
        End If
        Dim sumOfInAverageSpanTotalMemoryMeasures As Double = 0
        ' Reads from the newest sample back in time. The highest index is pointer + 599, at most
        ' 1198, which the mirror covers.
        For i As Integer = memoryMeasuresPointer To memoryMeasuresPointer + (measureCountInAverageSpan - 1)
            sumOfInAverageSpanTotalMemoryMeasures = sumOfInAverageSpanTotalMemoryMeasures + totalMemoryMeasures(i)
        Next
        Return sumOfInAverageSpanTotalMemoryMeasures / measureCountInAverageSpan
    End Function

    Public Function GetPrivateMemoryUsageMb(averageTimespan As TimeSpan) As Double Implements IProcessStateProvider.GetPrivateMemoryUsageMb
        ' Same windowing as GetTotalMemoryUsageMb, over private memory.
        Dim measureCountInAverageSpan As Integer = CType(averageTimespan.TotalSeconds * memoryMeasureCountPerSecond, Integer)
        If measureCountInAverageSpan > memoryMeasureCount Then
            measureCountInAverageSpan = memoryMeasureCount
        End If
        Dim sumOfInAverageSpanTotalMemoryMeasures As Double = 0
        For i As Integer = memoryMeasuresPointer To memoryMeasuresPointer + (measureCountInAverageSpan - 1)
            sumOfInAverageSpanTotalMemoryMeasures = sumOfInAverageSpanTotalMemoryMeasures + privateMemoryMeasures(i)
        Next
        Return sumOfInAverageSpanTotalMemoryMeasures / measureCountInAverageSpan
    End Function

#End Region

    Public ReadOnly Property HasExited As Boolean Implements IProcessStateProvider.HasExited
        Get
            Return process.HasExited
        End Get
    End Property

    Public ReadOnly Property GuiIsResponding As Boolean Implements IProcessStateProvider.GuiIsResponding
        Get
            Return process.Responding
        End Get
    End Property

    ''' <summary>
    ''' Returns the process share of its processUsesNCores cores since the previous call, e.g. 2 s
    ''' CPU over 1 s wall on 4 cores gives 0.5 s per core, so 50%. Returns -1 on the first call,
    ''' after exit or on error.
    ''' </summary>
    Public Function GetCpuUsagePercent() As Double Implements IProcessStateProvider.GetCpuUsagePercent
        Static lastLookTimestamp As DateTime = DateTime.MinValue
        Static lastLookProcessorTime As TimeSpan = TimeSpan.MinValue

        Dim cpuUsagePercent_loc As Double = -1.0
        If process.HasExited Then Return cpuUsagePercent_loc
        If lastLookProcessorTime <> TimeSpan.MinValue Then
            Try
                Dim wallTimeInModeSinceLastLook As TimeSpan
                Dim processorTimeInModeSinceLastLook As TimeSpan
                Dim processorTimeInModeSinceLastLookDividedByNumberOfCores As TimeSpan

                'calculate:
                wallTimeInModeSinceLastLook = DateTime.Now.Subtract(lastLookTimestamp)
                processorTimeInModeSinceLastLook = process.TotalProcessorTime.Subtract(lastLookProcessorTime)
                processorTimeInModeSinceLastLookDividedByNumberOfCores = TimeSpan.FromMilliseconds(processorTimeInModeSinceLastLook.TotalMilliseconds / processUsesNCores)

                'return:
                cpuUsagePercent_loc = 100 / wallTimeInModeSinceLastLook.TotalMilliseconds * processorTimeInModeSinceLastLookDividedByNumberOfCores.TotalMilliseconds
            Catch ex As Exception
                log.WarnException($"Error collection CPU statistics: {ex.Message}", ex)
            End Try
        End If
        ' The baseline is updated even when the calculation failed, so the next call measures only
        ' from here.
        Try
            lastLookTimestamp = DateTime.Now
            lastLookProcessorTime = process.TotalProcessorTime
        Catch ex As Exception
            log.WarnException($"Error collection CPU statistics: {ex.Message}", ex)
        End Try
        Return cpuUsagePercent_loc
    End Function

    Public Function GetProcessThreads() As IEnumerable(Of ProcessThread) Implements IProcessStateProvider.GetProcessThreads
        Dim threads = New Generic.List(Of ProcessThread)(process.Threads.Count)
        For Each thread As ProcessThread In process.Threads
            threads.Add(thread)
        Next
        Return threads
    End Function

    ''' <summary>
    ''' Interrupts the sampling thread and clears it, so Run can start a new one; the observed process
    ''' is not disposed.
    ''' </summary>
    Public Sub Dispose() Implements IProcessStateProvider.Dispose
        If memoryAveragingThread IsNot Nothing Then
            'stop memory averaging thread
            memoryAveragingThread.Interrupt()
            memoryAveragingThread = Nothing
        End If
    End Sub

End Class
End Namespace
