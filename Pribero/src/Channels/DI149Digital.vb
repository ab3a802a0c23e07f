' Implements the DI149 device's digital input and digital output channels. The input channel keeps
' a ring buffer of Short samples, tracked by head and tail indices plus wrap counts. GetData
' drains that buffer from the tail and waits until the requested count has been copied. It then
' stores the new tail on the device as a position in the interleaved stream. The input's sample
' rate is shared by all eleven input channels and is reported as the rate the device can actually
' reach for the current scan list, while the output channel sends its value to the connection as a
' short ASCII command.
Imports System.Math
Imports System.Text
Imports System.Windows.Forms

Imports Pribero.Devices
Imports Pribero.Connections
Imports System.Threading

Namespace Channels
    ''' <summary>
    ''' Input side of the digital port; it reads samples from its own ring buffer rather than from
    ''' the connection.
    ''' </summary>
    Public Class DI149DigitalIn
        Implements IDigital, IIn


        Private _Device As IDevice

        Private _Enabled As Boolean
        Friend _Number As Integer

        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double

        Private _UnitsRange As New Range(Of Double)()
        Private _InputLevel As New Range(Of Double)()
        Private _InputRange As New Range(Of Double)()
        Private _DataRange As New Range(Of Double)()

        Friend _slope As Double
        Friend _offset As Double

        ''' <summary>
        ''' Ring buffer sized by DEFAULT_DATA_BUFFER_SIZE; its SyncRoot is the lock that GetData
        ''' takes around every index read and update.
        ''' </summary>
        Friend _channelBuffer() As Short

        Friend _channelQueue As System.Collections.Queue

        ''' <summary>
        ''' The head marks where the next sample goes and the tail where the next read starts; the
        ''' two wrap counts tell how many times each index has passed the end of the buffer, so that
        ''' a full buffer can be told apart from an empty one.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0

        Friend _Available As Integer = 0
        Friend _sampleRate As Double = 0

        ''' <summary>
        ''' Starts with an empty buffer (head = tail, equal wrap counts), the channel disabled,
        ''' last-point oversampling with factor 1, and a requested rate of 100.
        ''' </summary>
        Friend Sub New(ByVal device As IDevice)
            'create a Data buffer for each channel.
            ReDim _channelBuffer(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1)

            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0

            _UnitsRange.Minimum = -10
            _UnitsRange.Maximum = 10.0
            _InputLevel.Minimum = -10.0
            _InputLevel.Maximum = 10.0
            _InputRange.Minimum = 0
            _InputRange.Maximum = 15
            _DataRange.Minimum = 0
            _DataRange.Maximum = 15

            _Available = 0

            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            _sampleRate = 100
        End Sub

        Public Property OversamplingMethod() As OversamplingMethod Implements IChannel.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New System.NotImplementedException()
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

        ''' <summary>
        ''' The getter converts the stored requested rate into the rate the device can reach for the
        ''' current scan list, so the value read back can differ from the value set.
        ''' </summary>
        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                'set a private variable that will be used to set the sampleRate when the scanlist is started
                Dim i As Integer = 0

                ' Channels 0 to 7 are cast to the analog voltage type and channels 8, 9 and 10 to
                ' digital, frequency and counter, so all eleven inputs keep one requested rate; a
                ' channel of another type at these indices makes the cast throw.
                While i <= 7
                    CType(_Device.Channels(i), DI149AnalogVoltageIn)._sampleRate = value
                    i += 1
                End While

                CType(_Device.Channels(8), DI149DigitalIn)._sampleRate = value
                CType(_Device.Channels(9), DI149FrequencyIn)._sampleRate = value
                CType(_Device.Channels(10), DI149CounterIn)._sampleRate = value
            End Set
        End Property


        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property Direction() As IODirection Implements IDigital.Direction
            Get
                Return IODirection.Input
            End Get
            Set(ByVal value As IODirection)
                Throw New System.NotImplementedException
            End Set
        End Property

        ''' <summary>
        ''' Recomputes the count on every read and caches it in _Available.
        ''' </summary>
        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property

        ''' <summary>
        ''' Copies exactly size samples into buffer starting at offset, looping until they have all
        ''' arrived. It returns size on success and -1 if anything throws, for example when
        ''' Array.Copy cannot convert Short to T.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Dim firstSize As Integer
            Dim secondSize As Integer
            Dim remaining As Integer = size
            Dim index As Integer
            Dim availablePoints As Integer = 0
            firstSize = 0
            index = offset
            Try
                While remaining > 0

                    'get the number of available data points
                    SyncLock _channelBuffer.SyncRoot
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    ' When no data is present, it sleeps 50 ms and pumps the Windows message queue
                    ' so a UI caller stays responsive, then tries again.
                    If (availablePoints <= 0) Then
                        Thread.Sleep(50)
                        Application.DoEvents()
                        GetData = 0
                    Else
                        SyncLock _channelBuffer.SyncRoot

                            'calculate the first section size
                            If availablePoints > remaining Then
                                firstSize = remaining
                            Else
                                firstSize = availablePoints
                            End If

                            'copy the first section of data
                            If _tailIndex + firstSize > Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                secondSize = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                                Array.Copy(_channelBuffer, _tailIndex, buffer, index, secondSize)
                                index += secondSize
                                Array.Copy(_channelBuffer, 0, buffer, index, (firstSize - secondSize))
                                index += firstSize - secondSize
                                _tailIndex = firstSize - secondSize
                                _previousWrapCount = _currentWrapCount
                            ElseIf _tailIndex + firstSize = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                Array.Copy(_channelBuffer, _tailIndex, buffer, index, firstSize)
                                index += firstSize
                                _tailIndex = 0
                                _previousWrapCount = _currentWrapCount
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, index, firstSize)
                                index += firstSize
                                _tailIndex = _tailIndex + firstSize
                                ' If the writer is more than one wrap ahead, the reader's wrap
                                ' count is resynchronised. When the head lies past the new tail,
                                ' both are treated as being on the same wrap; otherwise the reader
                                ' is treated as one wrap behind.
                                If (_previousWrapCount + 1) < _currentWrapCount Then
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If

                            remaining -= firstSize
                            firstSize = 0
                        End SyncLock
                    End If
                End While
                ' Converts the per-channel tail into the device's interleaved index by multiplying
                ' by the number of enabled channels, e.g. tail 50 with 3 channels gives 150.
                CType(_Device, Pribero.Devices.DI149)._interleavedTailIndex = _tailIndex * CType(_Device, Pribero.Devices.DI149)._channelsEnabled
                secondSize = size
                GetData = secondSize
            Catch ex As Exception
                GetData = -1
            End Try
        End Function

        ''' <summary>
        ''' Reports readable points from the wrap counts. On the same wrap it is head minus tail.
        ''' With the writer two or more wraps ahead, or one wrap ahead with head at or past tail,
        ''' the buffer counts as full. With the writer one wrap ahead and head behind tail, a
        ''' 1000-point buffer with tail 800 and head 200 gives 1000 - 600 = 400.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Select Case _previousWrapCount
                Case _currentWrapCount
                    Return _headIndex - _tailIndex
                Case Is < (_currentWrapCount - 1)
                    Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                Case Is < _currentWrapCount
                    If _headIndex >= _tailIndex Then
                        Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                    Else
                        Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                    End If
                ' Reached when the reader's wrap count is ahead of the writer's; -1 makes GetData
                ' treat it as "no data".
                Case Else
                    Return -1
            End Select
        End Function

        ''' <summary>
        ''' Counts enabled channels among indices 0 to 10, which is the length of the scan list used
        ''' for rate limits.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim scanListSize As Integer = 0
            Dim i As Integer = 0

            While (i <= 10)
                If _Device.Channels(i).Enabled Then
                    scanListSize += 1
                End If
                i += 1
            End While

            Return scanListSize
        End Function


        ''' <summary>
        ''' Derives the rate as 750000 divided by a whole-number divisor. The divisor is kept no
        ''' smaller than 75 per scanned channel and no larger than 65535.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            If _desiredSampleRate > 0 Then
                Dim scanListSize As Integer = GetScanListSize()
                If scanListSize > 0 Then
                    Dim quotient As Integer = CInt(Round(750000 / _desiredSampleRate))
                    ' Worked cases with 3 enabled channels: asking for 100 gives divisor 7500,
                    ' which is in range, so the rate is 100. Asking for 10000 gives 75, which is
                    ' raised to 225, so the rate is about 3333.3. Asking for 10 gives 75000, which
                    ' is capped at 65535, so the rate is about 11.44.
                    If (quotient < 75 * scanListSize) Then
                        quotient = 75 * scanListSize
                    ElseIf quotient > 65535 Then
                        quotient = 65535
                    End If
                    Return 750000 / quotient
                Else
                    ' With no channel enabled there is nothing to scan, so the rate is reported as
                    ' 0.
                    Return 0.0
                End If
            Else
                ' A requested rate of zero or below is rejected, so reading SampleRate fails until
                ' a positive rate is stored.
                Throw New ArgumentException
            End If
        End Function

        ''' <summary>
        ''' Private parameterless constructor, so an instance can only be made with a device.
        ''' </summary>
        Private Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Output side of the digital port; it writes straight to the device connection and keeps no
    ''' buffer.
    ''' </summary>
    Public Class DI149DigitalOut
        Implements IDigital, IOut

        Private _Device As IDevice

        ''' <summary>
        ''' Fixed channel number 11, which follows the eleven input channels numbered 0 to 10.
        ''' </summary>
        Friend _number As Integer = 11
        Private _enabled As Boolean
        Private _acquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _dataRange As New Range(Of Double)()
        Private _IOdirection As Pribero.Channels.IODirection


        Public Sub New(ByVal device As IDevice)
            _Device = device
            _enabled = False
            _acquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            _dataRange.Maximum = 15
            _dataRange.Minimum = 0
            _IOdirection = IODirection.Output
        End Sub


        Public Property OversamplingMethod() As OversamplingMethod Implements IChannel.OversamplingMethod
            Get
                Return _acquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                Return 0
            End Get
            Set(ByVal value As Double)
            End Set
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        Public Property Direction() As IODirection Implements IDigital.Direction
            Get
                Return _IOdirection
            End Get
            Set(ByVal value As IODirection)
            End Set
        End Property


        ''' <summary>
        ''' Only buffer(0) is sent; offset and size are not used. Returns 0 after the write and -1
        ''' if anything throws, for example on an empty buffer or a value that is not numeric.
        ''' </summary>
        Public Function SetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IOut.SetData
            'convert the first item in the buffer to an ASCIIHex string
            Dim s As String
            Try
                ' The element's text is parsed as an integer and formatted as at least two
                ' uppercase hex digits, e.g. 10 becomes "0A", so the command becomes "D0A"
                ' followed by a carriage return.
                s = CInt(buffer(0).ToString()).ToString("X2")
                Dim cmd As String = "D" & s & vbCr
                ' The command is ASCII, so its character length equals its byte count and can be
                ' passed as the write size.
                CType(_Device.Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function
    End Class

End Namespace
