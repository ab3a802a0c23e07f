' Represents the counter input as a reader over its own ring buffer of Short samples, with a data
' range of 0 to 16384 and the same sample-rate handling as the sibling channels. GetData copies
' unread samples out, CalculateAvailablePoints sizes each copy from the head, tail and wrap
' counters, and both rely on _channelBuffer.SyncRoot as the shared lock. Reset sends a text
' command over the device connection when it is connected. The sample rate is one raw value kept
' on all seven device channels and converted into an achievable rate only when read.
Imports Pribero.Devices

Namespace Channels
Public Class DI155CounterIn : Implements ICounter, IIn
    Dim _Device As IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _DataRange As New Range(Of Double)
    ''' <summary>
    ''' Ring buffer of length DEFAULT_DATA_BUFFER_SIZE. Its SyncRoot guards _tailIndex and
    ''' _previousWrapCount in GetData, while _headIndex and _currentWrapCount are only read here.
    ''' </summary>
    Friend _channelBuffer As Short()
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Friend _sampleRate As Double = 0.0
    Friend Sub New(ByVal device As IDevice)
        _channelBuffer = New Short(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
        _headIndex = 0
        _tailIndex = 0
        _Device = device
        _Enabled = False
        _Number = 0
        _DataRange.Minimum = 0.0
        ' Unlike the analog channel, there is no range list or slope, only this fixed 0 to 16384
        ' span.
        _DataRange.Maximum = 16384.0
        _Available = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _sampleRate = 100.0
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
            ' Reads the shared raw request and converts it for the current number of enabled
            ' channels.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal value As Double)
            ' Writes the raw request to every channel at device positions 0 to 6 and casts each
            ' one to its expected type.
            Dim i As Integer = 0
            While i < 4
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
    Public Sub Reset() Implements ICounter.Reset
        If _Device.Connection.IsConnected Then
            ' ChrW(&HD) appends a carriage return. ASCII encodes one byte per character, so
            ' Len(command), which is 3, equals the byte count written.
            Dim command As String = "R1" + ChrW(&HD)
            DirectCast(_Device, DI155)._Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        Else
            Throw New NotImplementedException()
        End If
    End Sub

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            ' Recomputed and cached on each read.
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
        ' Returns only after all size points have been copied from the ring buffer into buffer at
        ' offset; any exception, including an Array.Copy type mismatch for T, yields -1.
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
                ' A count of 0 or -1 means nothing to read; the loop sleeps 50 ms, processes
                ' Windows Forms messages and tries again.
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
                    ' The copy is split at the buffer end. With tail N-5 and count 12, 5 points
                    ' come from the end and 7 from index 0, and the new tail is 7.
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
                        ' Narrows a lag of two or more wraps to at most one so the next
                        ' availability check uses head and tail again.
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
            ' The device-wide tail is this channel's tail times the number of enabled channels.
            DirectCast(_Device, DI155)._interleavedTailIndex = (_tailIndex * DirectCast(_Device, DI155)._channelsEnabled)
            chunkSize = size
            Return chunkSize
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' On the same wrap the result is head − tail. One wrap behind, it is N when head has reached
    ''' tail, else N − (tail − head). Further behind it is N, and if the reader is ahead it is −1.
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

    Private Function GetScanListSize() As Integer
        Dim size As Integer = 0
        ' Counts enabled channels at positions 0 to 6.
        For i As Integer = 0 To 6
            If _Device.Channels(i).Enabled Then
                size = size + 1
            End If
        Next
        Return size
    End Function
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
        ' A request of 0 or less throws ArgumentException, and with no channel enabled the result
        ' is 0.
        If _desiredSampleRate > 0.0 Then
            Dim size As Integer = GetScanListSize()
            If size > 0 Then
                Dim pacing As Integer = Nothing
                ' Two channels at 500 give round(750000 / 1000) = 750 and exactly 500; the
                ' quotient is clamped into 75..65535 before the actual rate is recomputed.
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
