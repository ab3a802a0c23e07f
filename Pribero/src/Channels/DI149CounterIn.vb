' Serves the counter input of a DI149 device, using the same ring-buffer draining and shared
' sample-rate handling as the device's other input channels. GetData copies raw Int16 counts out
' of the ring and advances the tail. CalculateAvailablePoints turns the head and tail positions
' and laps into a readable count. Reset talks directly to the device connection rather than to the
' buffer.
Option Strict Off
Imports Pribero.Devices
Imports System.Threading
Imports System.Windows.Forms
Namespace Channels
    Public Class DI149CounterIn
        Implements ICounter, IIn
#Region "Properties"
        Public Property OversamplingMethod() As OversamplingMethod Implements IChannel.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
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
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Reports the achievable rate for the current set of enabled channels; a stored
                ' request of zero or less makes this throw ArgumentException.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' The setter on any channel updates all eleven, and the casts require analog
                ' inputs at 0 to 7, digital at 8, frequency at 9 and this counter type at 10.
                For i As Integer = 0 To 7
                    DirectCast(_Device.Channels(i), DI149AnalogVoltageIn)._sampleRate = value
                Next
                DirectCast(_Device.Channels(8), DI149DigitalIn)._sampleRate = value
                DirectCast(_Device.Channels(9), DI149FrequencyIn)._sampleRate = value
                DirectCast(_Device.Channels(10), DI149CounterIn)._sampleRate = value
            End Set
        End Property
        Private _UnitsRange As New Range(Of Double)
        Private _InputLevel As New Range(Of Double)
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
        ''' This is the ring of raw counts. Its SyncRoot guards the tail and lap updates in GetData,
        ''' and the two wrap counts record the head's lap and the tail's lap.
        ''' </summary>
        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        ''' <summary>
        ''' Sends the three ASCII bytes of R1 followed by a carriage return over the DI149
        ''' connection. It does not touch the ring buffer, and the cast throws InvalidCastException
        ''' if the owning device is not a DI149.
        ''' </summary>
        Public Sub Reset() Implements ICounter.Reset
            Dim sTxBuff As String
            sTxBuff = "R1" & Chr(13)
            DirectCast(_Device, DI149)._Connection.Write(System.Text.Encoding.ASCII.GetBytes(sTxBuff), 0, Len(sTxBuff))
        End Sub
        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property
        ''' <summary>
        ''' Copies exactly size raw values into buffer from offset, widening Int16 to T through
        ''' Array.Copy, and waits for data as needed. The result is size on success or -1 after any
        ''' exception, such as a destination too short for offset plus size.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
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

                    ' With nothing to read, it sleeps 50 ms and lets pending window messages run
                    ' before polling again, with no limit on how long this can go on.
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

                        ' Split copy across the end of the ring. With buffer 500, tail 480 and
                        ' count 30, it copies 20 values from 480 to 499 and 10 from 0 to 9; the
                        ' tail is then 10 and on the head's lap.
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
                            ' If the tail was more than one lap behind, its lap is resynced so the
                            ' next count is head minus tail or a one-lap wrap instead of a full
                            ' buffer.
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
                ' By now the device's _interleavedTailIndex equals this tail times the enabled
                ' channel count, e.g. 10 times 4 is 40.
                Return size
            Catch ex As Exception
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Derives the readable count from laps. Equal laps give head minus tail. A one-lap lead
        ''' gives the buffer size minus (tail minus head), e.g. size 500, tail 400 and head 100 give
        ''' 200. A head at or past the tail after one lap, or a lead of two laps or more, gives the
        ''' full size. A tail lap ahead gives -1.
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
        ''' Defaults include a raw data range of 0 to 16384, input ranges of -10 to 10, last-point
        ''' acquisition and a stored rate request of 100. Head and tail start at index 0 with both
        ''' lap counts at 0.
        ''' </summary>
        Friend Sub New(ByVal device As IDevice)
            _channelBuffer = New Int16(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _OverSamplingFactor = 1.0
            _UnitsRange.Minimum = -10
            _UnitsRange.Maximum = 10
            _InputLevel.Minimum = -10
            _InputLevel.Maximum = 10
            _InputRange.Minimum = -10
            _InputRange.Maximum = 10
            _DataRange.Minimum = 0
            _DataRange.Maximum = 16384
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _sampleRate = 100

        End Sub


        ''' <summary>
        ''' Counts enabled channels at positions 0 to 10; this is the scan list size that sets the
        ''' divider floor.
        ''' </summary>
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
        ''' Rounds 750000 divided by the request to an integer divider, keeps it between 75 per
        ''' enabled channel and 65535, and returns 750000 over that divider. For 1000 Hz with 11
        ''' channels enabled, 750 is below 825, so the result is about 909.09. Zero enabled channels
        ''' returns 0.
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

#End Region

    End Class
End Namespace
