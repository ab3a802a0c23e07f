' Represents the frequency input. Raw Short samples are read from a ring buffer in the same way as
' the sibling channels, with CalculateAvailablePoints and the wrap counters deciding how much
' GetData may copy under _channelBuffer.SyncRoot. A frequency range is chosen from a fixed list of
' twelve ranges, from 0..0 up to 0..10000. Setting FrequencyRange snaps the request to the closest
' listed range, records its list position in _gainIndex and derives a per-count slope over 16384
' counts. Rate is a stored value with no other use in this class, and the sample rate is shared
' with all seven device channels.
Imports Pribero.Devices

Namespace Channels
Public Class DI155FrequencyIn : Implements IFrequency, IIn
    Dim _Device As IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    ''' <summary>
    ''' Frequency per data count, set only by the FrequencyRange setter; 0..10000 would give 10000 /
    ''' 16384 ≈ 0.61.
    ''' </summary>
    Friend _slope As Double
    Friend _offset As Double
    Friend _channelBuffer As Short()
    Friend _channelQueue As Queue
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' Backs the Rate property and is not read anywhere else in this class.
    ''' </summary>
    Friend _rate As Double
    Friend _inputRangeList As New List(Of Range(Of Double))
    Friend _gainIndex As Integer
    Friend _sampleRate As Double = 0.0

    Friend Sub New(ByVal device As IDevice)
        _channelBuffer = New Short(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
        _headIndex = 0
        _tailIndex = 0
        _Device = device
        _Enabled = False
        _Number = 0
        _InputRange.Minimum = 0
        ' Set directly rather than through FrequencyRange, so _slope keeps its default until
        ' FrequencyRange is assigned.
        _InputRange.Maximum = 10000
        _DataRange.Minimum = 0
        _DataRange.Maximum = 16384
        _Available = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _rate = 10000
        _sampleRate = 100.0
        ' 1 matches the position of the 0..10000 entry, the range set above.
        _gainIndex = 1
        Dim range10 As New Range(Of Double)
        ' The 0..0 entry at index 0 is chosen for requests whose Maximum is nearest 0, for example
        ' 0..2 (distance 2, versus 3 for 0..5).
        range10.Maximum = 0
        range10.Minimum = 0
        ' List order defines _gainIndex, because GetInputRange stores the position of the chosen
        ' entry. Inserting or reordering entries changes the index reported for every range after
        ' it.
        _inputRangeList.Add(range10)
        Dim range9 As New Range(Of Double)
        range9.Maximum = 10000
        range9.Minimum = 0
        _inputRangeList.Add(range9)
        Dim range8 As New Range(Of Double)
        range8.Maximum = 5000
        range8.Minimum = 0
        _inputRangeList.Add(range8)
        Dim range7 As New Range(Of Double)
        range7.Maximum = 2000
        range7.Minimum = 0
        _inputRangeList.Add(range7)
        Dim range6 As New Range(Of Double)
        range6.Maximum = 1000
        range6.Minimum = 0
        _inputRangeList.Add(range6)
        Dim range5 As New Range(Of Double)
        range5.Maximum = 500
        range5.Minimum = 0
        _inputRangeList.Add(range5)
        Dim range4 As New Range(Of Double)
        range4.Maximum = 200
        range4.Minimum = 0
        _inputRangeList.Add(range4)
        Dim range3 As New Range(Of Double)
        range3.Maximum = 100
        range3.Minimum = 0
        _inputRangeList.Add(range3)
        Dim range2 As New Range(Of Double)
        range2.Maximum = 50
        range2.Minimum = 0
        _inputRangeList.Add(range2)
        Dim range As New Range(Of Double)
        range.Maximum = 20
        range.Minimum = 0
        _inputRangeList.Add(range)
        Dim range1 As New Range(Of Double)
        range1.Maximum = 10
        range1.Minimum = 0
        _inputRangeList.Add(range1)
        Dim range11 As New Range(Of Double)
        range11.Maximum = 5
        range11.Minimum = 0
        _inputRangeList.Add(range11)
    End Sub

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

    Public Property SampleRate() As Double Implements IChannel.SampleRate
        Get
            ' Converts the raw request shared by all seven channels into the rate achievable with
            ' the channels currently enabled.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal value As Double)
            Dim i As Integer = 0
            While i < 4
                ' Each write casts to the class expected at that position, so the channel layout
                ' of the device must stay fixed.
                DirectCast(_Device.Channels(i), DI155AnalogVoltageIn)._sampleRate = value
                i = i + 1
            End While
            DirectCast(_Device.Channels(4), DI155DigitalIn)._sampleRate = value
            DirectCast(_Device.Channels(5), DI155FrequencyIn)._sampleRate = value
            DirectCast(_Device.Channels(6), DI155CounterIn)._sampleRate = value
        End Set
    End Property

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property
    Public Property FrequencyRange() As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            ' Stores the listed entry that GetInputRange chose. For a request of 0..300 the
            ' distances to each Maximum are 300, 9700, 4700, 1700, 700, 200, 100, 200…, so 0..200
            ' is chosen with _gainIndex 6 and a slope of 200 / 16384.
            _InputRange = GetInputRange(value)
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0
        End Set
    End Property
    Public Property Rate() As Double Implements IFrequency.Rate
        Get
            Return _rate
        End Get
        Set(ByVal value As Double)
            _rate = value
        End Set
    End Property

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            ' Re-evaluated on each read and cached in _Available.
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
        ' Copies size points into buffer from offset, looping until all have arrived; returns size
        ' on completion and -1 if any exception occurs, such as Array.Copy being unable to widen
        ' Short into T.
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
                ' Zero or negative availability makes the loop sleep 50 ms and process Windows
                ' Forms messages before rechecking.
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
                    ' The read wraps: the first copy takes N − tail points up to the end, and the
                    ' second takes the remainder from index 0, which becomes the new tail.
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
                        ' After a read that stays inside the buffer, a lag of two or more wraps is
                        ' reduced: to no lag if head is past tail, otherwise to one.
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
            ' Keeps the device's interleaved tail in step: this channel's tail multiplied by
            ' _channelsEnabled.
            DirectCast(_Device, DI155)._interleavedTailIndex = (_tailIndex * DirectCast(_Device, DI155)._channelsEnabled)
            chunkSize = size
            Return chunkSize
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reader and writer on the same wrap give head − tail. One wrap apart gives N, or N − (tail −
    ''' head) when head is behind tail. Two or more apart gives N, and a reader ahead gives −1.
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
    ''' Nearest Maximum wins; a tie on Maximum goes to the nearer Minimum, and a full tie keeps the
    ''' earlier entry. Every entry here has Minimum 0, so for non-negative requests only Maximum
    ''' decides.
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
        ' Counts enabled channels among device positions 0 to 6, the inputs.
        For i As Integer = 0 To 6
            If _Device.Channels(i).Enabled Then
                size = size + 1
            End If
        Next
        Return size
    End Function
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
        ' A request of 0 or less throws ArgumentException; with no enabled channels the result is
        ' 0.
        If _desiredSampleRate > 0.0 Then
            Dim size As Integer = GetScanListSize()
            If size > 0 Then
                Dim pacing As Integer = Nothing
                ' One channel at 20000 gives 37.5, which rounds to 38, is raised to 75, and yields
                ' 10000.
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
End Class
End Namespace
