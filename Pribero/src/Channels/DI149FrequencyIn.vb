' Serves the frequency input of a DI149 device by draining a ring buffer of raw Int16 readings
' into caller arrays, reporting how many are readable, and keeping the shared sample rate in step
' with the device's other channels. It also holds a fixed list of selectable frequency ranges.
' Setting FrequencyRange snaps the request to the nearest entry and records its position in
' _gainIndex. Within this class only GetData advances the tail and tail lap, and it then updates
' the device's interleaved tail position.
Option Strict Off
Imports Pribero.Devices
Imports System.Threading
Imports System.Windows.Forms
Namespace Channels
    '''<summary>
    '''DI149 frequency channel. This class provides the hander for retrieving data from the frequency channel.
    '''</summary>
    Public Class DI149FrequencyIn
        Implements IFrequency, IIn

#Region "Properties"
        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property
        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        '''<summary>
        '''The number or index of this class.
        '''</summary>
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property
        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Gives the rate reachable through the divider logic in GetActualSampleRate, which
                ' throws ArgumentException for a stored request of zero or less.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Writes the same request into all eleven channels so every channel reports the
                ' same rate; each DirectCast fails with InvalidCastException if a position holds a
                ' different channel type.
                For i As Integer = 0 To 7
                    DirectCast(_Device.Channels(i), DI149AnalogVoltageIn)._sampleRate = value
                Next
                DirectCast(_Device.Channels(8), DI149DigitalIn)._sampleRate = value
                DirectCast(_Device.Channels(9), DI149FrequencyIn)._sampleRate = value
                DirectCast(_Device.Channels(10), DI149CounterIn)._sampleRate = value

            End Set
        End Property
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property
        Public Property OversamplingMethod() As OversamplingMethod Implements IChannel.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Friend _slope As Double
        Friend _offset As Double
        ''' <summary>
        ''' This is the ring buffer of raw readings. GetData keeps the tail index within 0 to size
        ''' minus one, and the two lap counts show whether the head has wrapped past the tail once,
        ''' several times or not at all.
        ''' </summary>
        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0

        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        ''' <summary>
        ''' _rate is only stored and returned by the Rate property, and _gainIndex holds the list
        ''' position chosen by GetInputRange.
        ''' </summary>
        Friend _rate As Double
        Friend _gain As Double = 1.0
        Friend _inputRangeList As List(Of Range(Of Double))
        Friend _gainIndex As Integer

        ''' <summary>
        ''' Gets the number of data samples available for reading in this channel.
        ''' </summary>
        ''' <returns>An integer indicating the number of samples avaiable in the channel buffer for retrieval.</returns>
        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property
        ''' <summary>
        ''' Copies the specified number of samples from the channel buffer to the destination buffer.
        ''' </summary>
        ''' <typeparam name="T">The type of data to copy into the destination buffer. This value must be either Single or Double.</typeparam>
        ''' <param name="buffer">The destination array for the data samples.</param>
        ''' <param name="offset">The start index within the destination array to place the data.</param>
        ''' <param name="size">The number of samples to retrieve for each channel.</param>
        ''' <returns>An integer value indicating the number of values that were copied into the buffer.</returns>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            ' The loop repeats until the requested count has been copied, so one call may combine
            ' several partial reads as samples arrive. The destination must hold offset plus size
            ' elements and accept Int16 values widened by Array.Copy.
            Dim remaining As Integer = size
            Dim count As Integer = 0
            Dim availablePoints As Integer = 0
            Dim dataOffset As Integer = offset
            Dim toBufferEnd As Integer
            Try

                Do While remaining > 0
                    SyncLock _channelBuffer.SyncRoot

                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    ' With no data yet, it sleeps 50 ms and runs pending window messages before
                    ' polling again. A call on the UI thread therefore keeps the form responsive
                    ' but can wait indefinitely.
                    If availablePoints <= 0 Then
                        Thread.Sleep(50)
                        Application.DoEvents()
                        Continue Do
                    End If

                    SyncLock _channelBuffer.SyncRoot
                        If availablePoints > remaining Then
                            count = remaining
                        Else
                            count = availablePoints
                        End If

                        ' Wrapping read: with buffer 2000, tail 1995 and count 12, it copies 5
                        ' samples from 1995 to 1999 and 7 from 0 to 6. The tail ends at 7 and
                        ' takes the head's lap.
                        If _tailIndex + count > Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                            toBufferEnd = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                            Array.Copy(Me._channelBuffer, _tailIndex, buffer, dataOffset, toBufferEnd)
                            dataOffset = dataOffset + toBufferEnd
                            Array.Copy(Me._channelBuffer, 0, buffer, dataOffset, count - toBufferEnd)
                            dataOffset = dataOffset + (count - toBufferEnd)
                            _tailIndex = count - toBufferEnd
                            _previousWrapCount = _currentWrapCount
                        ElseIf _tailIndex + count = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                            Array.Copy(Me._channelBuffer, _tailIndex, buffer, dataOffset, count)
                            dataOffset = dataOffset + count
                            _tailIndex = 0
                            _previousWrapCount = _currentWrapCount
                        Else
                            Array.Copy(_channelBuffer, _tailIndex, buffer, dataOffset, count)
                            dataOffset = dataOffset + count
                            _tailIndex = _tailIndex + count
                            ' After a plain read by a tail more than one lap behind, the tail lap
                            ' is resynced. It moves to the head's lap if the head is ahead of the
                            ' new tail, otherwise to one lap behind.
                            If _previousWrapCount + 1 < _currentWrapCount Then
                                If _headIndex > _tailIndex Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If

                        remaining = remaining - count
                        count = 0
                    End SyncLock
                Loop
                'Increment channel tail indexes
                DirectCast(_Device, DI149)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI149)._channelsEnabled
                ' Success returns the requested size. The preceding line set the device's
                ' interleaved tail to this tail times _channelsEnabled, e.g. 7 times 2 is 14. Any
                ' exception above returns -1.
                Return size
            Catch ex As Exception
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Equal laps give head minus tail, e.g. head 50 and tail 20 give 30. Head one lap ahead
        ''' and behind the tail gives size minus the gap, e.g. size 2000, tail 1500 and head 200
        ''' give 700. Head one lap ahead and at or past the tail, or two or more laps ahead, gives
        ''' the whole size. Tail lap ahead of head lap gives -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Dim tailWrapCount As Integer = _previousWrapCount
            If tailWrapCount = _currentWrapCount Then
                Return _headIndex - _tailIndex
            ElseIf tailWrapCount < _currentWrapCount - 1 Then
                Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
            ElseIf tailWrapCount < _currentWrapCount Then
                If _headIndex >= _tailIndex Then
                    Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                Else
                    Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                End If
            Else
                Return -1
            End If
        End Function
#End Region

#Region "Construction / Destruction"
        ''' <summary>
        ''' Defaults are disabled, number 0, frequency range 0 to 10000, raw data range 0 to 16384,
        ''' Rate 10000 and a stored sample rate request of 100, followed by the twelve-entry range
        ''' list.
        ''' </summary>
        Friend Sub New(ByVal device As IDevice)
            _inputRangeList = New List(Of Range(Of Double))
            _channelBuffer = New Int16(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _InputRange.Minimum = 0
            _InputRange.Maximum = (10000)
            _DataRange.Minimum = 0
            _DataRange.Maximum = (16384)
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            _rate = 10000.0
            _sampleRate = 100
            ' Position 1 is the 0 to 10000 entry, which matches the initial _InputRange bounds.
            _gainIndex = 1


            Dim r10000 As New Range(Of Double)
            Dim r5000 As New Range(Of Double)
            Dim r2000 As New Range(Of Double)
            Dim r1000 As New Range(Of Double)
            Dim r500 As New Range(Of Double)
            Dim r200 As New Range(Of Double)
            Dim r100 As New Range(Of Double)
            Dim r50 As New Range(Of Double)
            Dim r20 As New Range(Of Double)
            Dim r10 As New Range(Of Double)
            Dim r5 As New Range(Of Double)
            ' Entry 0 is added first so it stays at index 0, which GetInputRange uses as its
            ' starting choice.
            Dim r0 As New Range(Of Double)
            r0.Maximum = 0
            r0.Minimum = 0
            Me._inputRangeList.Add(r0)
            r10000.Maximum = 10000
            r10000.Minimum = 0
            Me._inputRangeList.Add(r10000)
            r5000.Maximum = 5000
            r5000.Minimum = 0
            Me._inputRangeList.Add(r5000)
            r2000.Maximum = 2000
            r2000.Minimum = 0
            Me._inputRangeList.Add(r2000)
            r1000.Maximum = 1000
            r1000.Minimum = 0
            Me._inputRangeList.Add(r1000)
            r500.Maximum = 500
            r500.Minimum = 0
            Me._inputRangeList.Add(r500)
            r200.Maximum = 200
            r200.Minimum = 0
            Me._inputRangeList.Add(r200)
            r100.Maximum = 100
            r100.Minimum = 0
            Me._inputRangeList.Add(r100)
            r50.Maximum = 50
            r50.Minimum = 0
            Me._inputRangeList.Add(r50)
            r20.Maximum = 20
            r20.Minimum = 0
            Me._inputRangeList.Add(r20)
            r10.Maximum = 10
            r10.Minimum = 0
            Me._inputRangeList.Add(r10)
            r5.Maximum = 5
            r5.Minimum = 0
            Me._inputRangeList.Add(r5)


        End Sub

#End Region


        ''' <summary>
        ''' Picks the list entry whose Maximum is closest to the requested Maximum, breaking ties on
        ''' Maximum by the closer Minimum, and stores its position in _gainIndex. For a request of 0
        ''' to 300, entry 0 starts at distance 300, entry 5 (500) lowers it to 200 and entry 6 (200)
        ''' to 100. Nothing later is closer, so 0 to 200 is returned with _gainIndex 6.
        ''' </summary>
        Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim index As Integer = 0
            Me._gainIndex = 0
            Dim cmax As Double
            Dim cmin As Double
            Dim closestRange As Range(Of Double)
            closestRange = Me._inputRangeList.Item(0)
            cmax = Math.Abs(closestRange.Maximum - _DesiredInputRange.Maximum)
            cmin = Math.Abs(closestRange.Minimum - _DesiredInputRange.Minimum)
            ' Comparisons are strict, so on a full tie the earlier entry wins. For a request of 0
            ' to 7500, 10000 and 5000 are both 2500 away with equal minima, so 10000 at position 1
            ' is kept. A requested Maximum of 0 or below keeps entry 0.
            For Each range As Range(Of Double) In _inputRangeList
                If cmax > Math.Abs(range.Maximum - _DesiredInputRange.Maximum) Then
                    closestRange = range
                    Me._gainIndex = index
                    cmax = Math.Abs(closestRange.Maximum - _DesiredInputRange.Maximum)
                    cmin = Math.Abs(closestRange.Minimum - _DesiredInputRange.Minimum)
                ElseIf cmax = Math.Abs(range.Maximum - _DesiredInputRange.Maximum) Then
                    If cmin > Math.Abs(range.Minimum - _DesiredInputRange.Minimum) Then
                        closestRange = range
                        Me._gainIndex = index
                        cmax = Math.Abs(closestRange.Maximum - _DesiredInputRange.Maximum)
                        cmin = Math.Abs(closestRange.Minimum - _DesiredInputRange.Minimum)
                    End If
                End If
                index = index + 1
            Next
            Return closestRange
        End Function

        ''' <summary>
        ''' Reading returns the range last chosen. Writing stores the nearest list entry rather than
        ''' the requested value, so reading back after setting 0 to 300 yields 0 to 200.
        ''' </summary>
        Public Property FrequencyRange() As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _InputRange = GetInputRange(value)
            End Set
        End Property

        ''' <summary>
        ''' The value is stored and returned as given, with no range check and no effect on the
        ''' buffer in this class.
        ''' </summary>
        Public Property Rate() As Double Implements IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(ByVal value As Double)
                _rate = value
            End Set
        End Property


        Private Function GetScanListSize() As Int32
            Dim size As Int32 = 0
            For i As Int32 = 0 To 10 Step 1
                If Me._Device.Channels(i).Enabled Then
                    size = size + 1
                End If
            Next
            Return size
        End Function

        ''' <summary>
        ''' The divider, 750000 over the request, is rounded and clamped between 75 per enabled
        ''' channel and 65535, and 750000 over the clamped divider is returned. With 2 channels the
        ''' floor is 150. A request of 7000 gives 107, which is raised to 150, so 5000 is returned.
        ''' A request of 7 gives about 107143, which is capped at 65535 for about 11.44. No enabled
        ''' channel returns 0.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _DesiredSampleRate As Double) As Double
            If _DesiredSampleRate > 0.0 Then
                Dim scanListSize As Int32 = GetScanListSize()
                If scanListSize > 0 Then
                    Dim rateCounter As Int32 = Math.Round(CDbl(750000) / _DesiredSampleRate)
                    If rateCounter < 75 * scanListSize Then
                        rateCounter = 75 * scanListSize
                    ElseIf rateCounter > 65535 Then
                        rateCounter = 65535
                    End If
                    Return CDbl(750000) / CDbl(rateCounter)
                Else
                    Return 0.0
                End If
            Else
                Throw New ArgumentException
            End If

        End Function
        Friend _sampleRate As Double = 0

    End Class
End Namespace
