' GetData drains a ring buffer of raw Int16 samples for one DI149 analog voltage input by
' advancing _tailIndex and _previousWrapCount, while the head index and head lap count are Friend
' fields that are read but not written here. CalculateAvailablePoints compares those index and lap
' pairs, and both Available and GetData depend on it. The sample rate is shared by the whole
' device. Setting it on any channel updates all eleven, and reading it converts the stored request
' into a rate the scan list can reach.
Option Strict Off
Imports Pribero.Devices
Imports System.Threading
Imports System.Windows.Forms
Namespace Channels
    Public Class DI149AnalogVoltageIn
        Implements IAnalogVoltage, IIn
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
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property
        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Returns the rate the current scan list can reach, not the stored request. It
                ' throws ArgumentException if the stored request is zero or negative.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Stores the raw request in every channel, assuming positions 0 to 7 are analog
                ' inputs, 8 is digital, 9 is frequency and 10 is counter; DirectCast throws
                ' InvalidCastException for any other layout.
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
        Private _UnitsRange As New Range(Of Double)
        Private _InputLevel As New Range(Of Double)
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)
        Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _InputRange = value
            End Set
        End Property
        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property
        Friend _slope As Double
        Friend _offset As Double

        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' These are the lap counts of head and tail. Equal laps mean the unread data lies between
        ''' tail and head, a head one lap ahead means the data wraps past the buffer end, and a
        ''' larger gap is read as a full buffer.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property
        ''' <summary>
        ''' Blocks until size samples have been copied from the ring into buffer at offset.
        ''' Array.Copy widens each Int16 to T, so T must accept that widening, and values come out
        ''' raw, with no use of _slope or _offset. Returns size, or -1 if any exception occurs
        ''' during the copy or the bookkeeping.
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

                    ' With an empty buffer it sleeps 50 ms and pumps the message queue, then
                    ' checks again; there is no timeout, so a call waits as long as the data takes
                    ' to arrive.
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

                        ' The read crosses the end of the ring, so it is split into two copies.
                        ' With a buffer of 1000, tail 990 and count 25, it copies 10 samples from
                        ' 990 to 999, then 15 from 0 to 14, leaving the tail at 15 on the head's
                        ' lap.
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
                            ' A tail left more than one lap behind is brought forward: onto the
                            ' head's lap when the head is now ahead, otherwise to one lap behind,
                            ' so later counts fall into the normal cases.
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
                ' The device's _interleavedTailIndex has just been set to this tail times
                ' _channelsEnabled; for example, tail 40 with 3 channels enabled gives 120.
                Return size
            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Same lap gives head minus tail, e.g. head 300 and tail 120 give 180. Head one lap ahead
        ''' gives the buffer size minus the gap from head up to tail, e.g. size 1000, tail 900 and
        ''' head 50 give 150, or the whole size if the head has reached the tail. Head two or more
        ''' laps ahead also gives the whole size. A tail lap ahead of the head lap gives -1, which
        ''' GetData treats as empty.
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
        ''' Defaults are disabled, number 0, input and unit ranges of -10 to 10, a raw data range of
        ''' -2048 to 2048 and a stored rate request of 100.
        ''' </summary>
        Friend Sub New(ByVal device As IDevice)
            _channelQueue = New Queue
            _channelBuffer = New Int16(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
            _headIndex = 0
            _tailIndex = 0
            _Available = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            _UnitsRange.Minimum = -10
            _UnitsRange.Maximum = 10
            _InputLevel.Minimum = -10
            _InputLevel.Maximum = 10
            _InputRange.Minimum = -10
            _InputRange.Maximum = 10
            _DataRange.Minimum = -2048
            _DataRange.Maximum = 2048
            _sampleRate = 100

        End Sub

        Private Sub New()
        End Sub
#End Region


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
        ''' Derives an integer divider of 750000 from the request and clamps it between 75 per
        ''' enabled channel and 65535. A request of 100 gives 7500 and returns 100. A request of
        ''' 20000 with 3 channels gives 37.5, rounded to even as 38, then raised to 225, returning
        ''' about 3333.33. A request of 10 gives 75000, which is capped, returning about 11.44. No
        ''' enabled channels returns 0.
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

        Friend _sampleRate As Double

    End Class
End Namespace
