' Exposes one analog voltage input as a reader over a ring buffer of raw Short samples, together
' with its gain range and sample-rate settings. GetData drains the buffer from _tailIndex toward
' _headIndex, uses CalculateAvailablePoints and the two wrap counters to work out how much unread
' data lies between them, and holds _channelBuffer.SyncRoot while it touches the indices.
' Assigning InputRange snaps the request to the nearest entry of _inputRangeList through
' GetInputRange and recalculates the count-to-volt slope. The sample rate is stored on all seven
' device channels at once, and reading it back turns the stored request into the achievable rate
' for the number of enabled channels.
Imports Pribero.Devices

Namespace Channels
'''<summary>
''' Implements a communication analog input DeviceChannel
'''</summary>
Public Class DI155AnalogVoltageIn : Implements IAnalogVoltage, IIn
    ''' <summary>
    ''' Used by SampleRate and GetScanListSize to reach sibling channels by position, and cast to
    ''' DI155 in GetData to update the interleaved tail.
    ''' </summary>
    Dim _Device As IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    ''' <summary>
    ''' Volts per data count, recomputed on every InputRange assignment; ±50 gives 100 / 16384 ≈
    ''' 0.0061.
    ''' </summary>
    Friend _slope As Double
    Friend _offset As Double
    ''' <summary>
    ''' Ring buffer of raw samples; its SyncRoot is the lock GetData takes around every index read
    ''' or update.
    ''' </summary>
    Friend _channelBuffer As Short()
    Friend _channelQueue As Queue
    ''' <summary>
    ''' This class only reads _headIndex and _currentWrapCount, which are Friend so other code in
    ''' the assembly can set them, and it moves _tailIndex and _previousWrapCount in GetData.
    ''' CalculateAvailablePoints uses the gap between the two wrap counts to tell whether the writer
    ''' has lapped the reader.
    ''' </summary>
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' Supported input ranges, ordered by descending span.
    ''' </summary>
    Friend _inputRangeList As New List(Of Range(Of Double))
    ''' <summary>
    ''' Position in _inputRangeList of the range last chosen by GetInputRange.
    ''' </summary>
    Friend _gainIndex As Integer
    Friend _sampleRate As Double = 0.0

    Friend Sub New(ByVal device As IDevice)
        ' The length must match DEFAULT_DATA_BUFFER_SIZE, because GetData and
        ' CalculateAvailablePoints use that constant as the wrap point.
        _channelBuffer = New Short(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
        _headIndex = 0
        _tailIndex = 0
        _Available = 0
        _Device = device
        _Enabled = False
        _Number = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _InputRange.Minimum = -50.0
        _InputRange.Maximum = 50.0
        ' ±8192 spans 16384 counts, the same divisor InputRange uses for _slope.
        _DataRange.Minimum = -8192.0
        _DataRange.Maximum = 8192.0
        _gainIndex = 0
        _sampleRate = 100.0
        Dim range5 As New Range(Of Double)
        range5.Maximum = 50.0
        range5.Minimum = -50.0
        ' Entries run from ±50 down to ±2.5. GetInputRange stores the list position as _gainIndex,
        ' so the order fixes each range's index.
        _inputRangeList.Add(range5)
        Dim range6 As New Range(Of Double)
        range6.Maximum = 25.0
        range6.Minimum = -25.0
        _inputRangeList.Add(range6)
        Dim range7 As New Range(Of Double)
        range7.Maximum = 12.5
        range7.Minimum = -12.5
        _inputRangeList.Add(range7)
        Dim range8 As New Range(Of Double)
        range8.Maximum = 10
        range8.Minimum = -10
        _inputRangeList.Add(range8)
        Dim range4 As New Range(Of Double)
        range4.Maximum = 6.25
        range4.Minimum = -6.25
        _inputRangeList.Add(range4)
        Dim range3 As New Range(Of Double)
        range3.Maximum = 5
        range3.Minimum = -5
        _inputRangeList.Add(range3)
        Dim range2 As New Range(Of Double)
        range2.Maximum = 3.125
        range2.Minimum = -3.125
        _inputRangeList.Add(range2)
        Dim range1 As New Range(Of Double)
        range1.Maximum = 2.5
        range1.Minimum = -2.5
        _inputRangeList.Add(range1)
        ' Assigning through the property rather than the field runs GetInputRange, so _gainIndex
        ' becomes 0 and _slope is computed.
        InputRange = range5
    End Sub

    Public Property Enabled() As Boolean Implements IChannel.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements IChannel.Number
        Get
            Return _Number
        End Get
    End Property

    ''' <summary>
    ''' Every channel stores the same raw request. The getter converts it into the achievable rate
    ''' for the enabled channels, so the value read back can differ from the one written and changes
    ''' when channels are enabled or disabled.
    ''' </summary>
    Public Property SampleRate() As Double Implements IChannel.SampleRate
        Get
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal value As Double)
            Dim i As Integer = 0
            While i < 4
                ' Positions 0 to 3 must hold analog channels and 4 to 6 the digital, frequency and
                ' counter channels, or DirectCast throws InvalidCastException.
                DirectCast(_Device.Channels(i), DI155AnalogVoltageIn)._sampleRate = value
                i = i + 1
            End While
            DirectCast(_Device.Channels(4), DI155DigitalIn)._sampleRate = value
            DirectCast(_Device.Channels(5), DI155FrequencyIn)._sampleRate = value
            DirectCast(_Device.Channels(6), DI155CounterIn)._sampleRate = value
        End Set
    End Property

    Public Property OversamplingMethod() As OversamplingMethod Implements IChannel.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property OversamplingFactor() As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException()
        End Set
    End Property
    Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            ' Stores the snapped entry rather than value, so InputRange reads back as a listed
            ' range. For example, a request of ±20 snaps to ±25 and gives a slope of 50 / 16384 ≈
            ' 0.00305.
            _InputRange = GetInputRange(value)
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0
        End Set
    End Property

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            ' Recomputed on each read and cached in _Available.
            _Available = CalculateAvailablePoints()
            Return _Available
        End Get
    End Property

    '''<summary>
    ''' Gets requested data from a comm DeviceChannel
    ''' <param name="buffer">The array to read data into</param>
    ''' <param name="offset">The position into the array to start reading into</param>
    ''' <param name="size">The amount of data to read</param>
    ''' <returns>The number of samples read from the DeviceChannel</returns>
    '''</summary>
    Public Function GetData(Of T)(ByVal buffer As T(), ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        ' Copies size points into buffer starting at offset, taking whatever is available on each
        ' pass. T must be a type Array.Copy can widen Short into, such as Short, Integer or
        ' Double; otherwise the copy throws and the method returns -1.
        Dim remaining As Integer = size
        Dim count As Integer = 0
        Dim availablePoints As Integer = 0
        Dim startBufferIndex As Integer = offset
        Dim chunkSize As Integer
        Try
            While remaining > 0
                SyncLock (_channelBuffer.SyncRoot)
                    availablePoints = CalculateAvailablePoints()
                End SyncLock
                ' With nothing unread, sleeps 50 ms and processes pending Windows Forms messages,
                ' then checks again.
                If availablePoints <= 0 Then
                    System.Threading.Thread.Sleep(50)
                    System.Windows.Forms.Application.DoEvents()
                    Continue While
                End If
                SyncLock (_channelBuffer.SyncRoot)
                    If availablePoints > remaining Then
                        count = remaining
                    Else
                        count = availablePoints
                    End If
                    ' The read crosses the buffer end, so it copies from _tailIndex to the end and
                    ' the rest from 0. With size N, tail N-10 and count 25, 10 points come from
                    ' the end and 15 from the start, and _tailIndex becomes 15. Passing the end
                    ' means the reader has caught up one wrap.
                    If ((_tailIndex + count) > Connections.Constants.DEFAULT_DATA_BUFFER_SIZE) Then
                        chunkSize = (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - _tailIndex)
                        Array.Copy(_channelBuffer, _tailIndex, buffer, startBufferIndex, chunkSize)
                        startBufferIndex = startBufferIndex + chunkSize
                        Array.Copy(_channelBuffer, 0, buffer, startBufferIndex, (count - chunkSize))
                        startBufferIndex = startBufferIndex + (count - chunkSize)
                        _tailIndex = (count - chunkSize)
                        _previousWrapCount = _currentWrapCount
                    ElseIf ((_tailIndex + count) = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE) Then
                        Array.Copy(_channelBuffer, _tailIndex, buffer, startBufferIndex, count)
                        startBufferIndex = startBufferIndex + count
                        _tailIndex = 0
                        _previousWrapCount = _currentWrapCount
                    Else
                        Array.Copy(_channelBuffer, _tailIndex, buffer, startBufferIndex, count)
                        startBufferIndex = startBufferIndex + count
                        _tailIndex = _tailIndex + count
                        ' If the writer is still two or more wraps ahead after this read, the
                        ' counter is pulled up: to the same wrap when head is past tail, otherwise
                        ' to one wrap behind.
                        If _previousWrapCount + 1 < _currentWrapCount Then
                            If (_headIndex > _tailIndex) Then
                                _previousWrapCount = _currentWrapCount
                            Else
                                _previousWrapCount = _currentWrapCount - 1
                            End If
                        End If
                    End If
                    remaining = remaining - count
                    count = 0
                End SyncLock
            End While
            ' Converts the per-channel tail into a position in the interleaved stream; tail 40
            ' with 3 enabled channels gives 120.
            DirectCast(_Device, DI155)._interleavedTailIndex = (_tailIndex * DirectCast(_Device, DI155)._channelsEnabled)
            ' The requested size is returned because the loop exits only after all of it has been
            ' copied.
            chunkSize = size
            Return chunkSize
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Unread count from the wrap gap. On the same wrap it is head minus tail. One wrap behind,
    ''' data runs from tail to the end and from 0 to head, giving N - (tail - head); tail 900 and
    ''' head 100 give N - 800. If head has reached tail, or the reader is two or more wraps behind,
    ''' the result is N. If the reader is ahead, the result is -1, which GetData treats as empty.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        Select Case _previousWrapCount
            Case _currentWrapCount
                Return _headIndex - _tailIndex
            Case Is < _currentWrapCount - 1
                Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
            Case Is < _currentWrapCount
                If _headIndex >= _tailIndex Then
                    Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                Else
                    Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                End If
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' Chooses the entry whose Maximum is nearest the requested Maximum and breaks ties by the
    ''' nearest Minimum; because the comparisons are strict, the earliest entry wins a full tie. For
    ''' ±20 the Maximum distances are 30, 5, 7.5, 10…, so ±25 is chosen and _gainIndex is 1.
    ''' </summary>
    Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
        Dim index As Integer = 0
        _gainIndex = 0
        Dim closestRange As Range(Of Double) = _inputRangeList.Item(0)
        Dim cmax As Double = Math.Abs(closestRange.Maximum - _DesiredInputRange.Maximum)
        Dim cmin As Double = Math.Abs(closestRange.Minimum - _DesiredInputRange.Minimum)
        For Each m As Range(Of Double) In _inputRangeList
            If cmax > Math.Abs(m.Maximum - _DesiredInputRange.Maximum) Then
                closestRange = m
                _gainIndex = index
                cmax = Math.Abs(closestRange.Maximum - _DesiredInputRange.Maximum)
                cmin = Math.Abs(closestRange.Minimum - _DesiredInputRange.Minimum)
            ElseIf cmax = Math.Abs(m.Maximum - _DesiredInputRange.Maximum) Then
                If cmin > Math.Abs(m.Minimum - _DesiredInputRange.Minimum) Then
                    closestRange = m
                    _gainIndex = index
                    cmax = Math.Abs(closestRange.Maximum - _DesiredInputRange.Maximum)
                    cmin = Math.Abs(closestRange.Minimum - _DesiredInputRange.Minimum)
                End If
            End If
            index = index + 1
        Next
        Return closestRange
    End Function
    Private Function GetScanListSize() As Integer
        Dim size As Integer = 0
        ' Counts enabled channels at device positions 0 to 6; GetActualSampleRate divides the
        ' pacing among this many channels.
        For i As Integer = 0 To 6
            If _Device.Channels(i).Enabled Then
                size = size + 1
            End If
        Next
        Return size
    End Function
    ''' <summary>
    ''' pacing = round(750000 / (channels × rate)), clamped to 75..65535, and the result is 750000 /
    ''' (channels × pacing). Four channels at 100 give pacing 1875 and exactly 100. At 3000, 62.5
    ''' rounds to even (62), is clamped to 75, and yields 2500. With no enabled channels the result
    ''' is 0, and a request of 0 or less throws ArgumentException.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
        If _desiredSampleRate > 0.0 Then
            Dim size As Integer = GetScanListSize()
            If size > 0 Then
                Dim pacing As Integer = Nothing
                pacing = CInt(Math.Round(750000.0 / (size * _desiredSampleRate)))
                If pacing < 75 Then
                    pacing = 75
                ElseIf pacing > 65535 Then
                    pacing = 65535
                End If
                Return 750000.0 / (size * pacing)
            End If
            Return 0.0
        Else
            Throw New ArgumentException()
        End If
    End Function
    ''' <summary>
    ''' Keeps code outside the class from creating an instance without a device.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
