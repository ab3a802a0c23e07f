Imports Pribero.Devices
Imports System.Threading
Imports System.Windows.Forms

Namespace Channels
''' <summary>
''' The digital input channel. It reads its ring buffer exactly like the analog channel, but its raw
''' data range is 0 to 3 and its rate calculation counts all five channels.
''' </summary>
Public Class DI145DigitalIn
    Implements IDigital, IIn

    '   Declare variables for the channel in the user context.
#Region "Data Members"
    Private _Device As IDevice
  Private _Enabled As Boolean
  Friend _Number As Integer
  Private _AcquisitionMethod As OversamplingMethod
  Private _UnitsRange As New Range(Of Double)
  Private _InputLevel As New Range(Of Double)
  Private _InputRange As New Range(Of Double)
  Private _DataRange As New Range(Of Double)
  Private _OversamplingFactor As Double

  ' Driver to unit specifics
  Friend _slope As Double
  Friend _offset As Double

  Friend _channelBuffer() As Int16
  Friend _channelQueue As Queue
  Friend _headIndex As Integer = 0
  Friend _tailIndex As Integer = 0
  Friend _currentWrapCount As Integer = 0
  Friend _previousWrapCount As Integer = 0
  Friend _Available As Integer = 0
    Friend _sampleRate As Double = 0

#End Region

#Region "Constructors"
  Public Sub New(ByVal device As IDevice)

        '   Create a context to save the user context
        _channelBuffer = New Int16(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
        _headIndex = 0
        _tailIndex = 0

        _Device = device
        _Enabled = False
        _Number = 0
        _OversamplingFactor = 1

        _UnitsRange.Minimum = -10
        _UnitsRange.Maximum = 10

        _InputLevel.Minimum = -10
        _InputLevel.Maximum = 10

        _InputRange.Minimum = -10
        _InputRange.Maximum = 10

        ' Raw digital values fall between 0 and 3, unlike the analog -2048 to 2048 count range.
        _DataRange.Minimum = 0
        _DataRange.Maximum = 3

        _Available = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _sampleRate = 100

        '   Return the channel context

    End Sub

#End Region

    Public Property OversamplingMethod As OversamplingMethod Implements IChannel.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(value As OversamplingMethod)
            Throw New System.NotImplementedException
        End Set
    End Property

    Public Property OversamplingFactor As Double
        Get
            Return _OversamplingFactor
        End Get
        Set(value As Double)
            Throw New System.NotImplementedException
        End Set
    End Property

#Region "Implementation of IChannel"

    Public Property Enabled() As Boolean Implements IChannel.Enabled
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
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
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(value As Double)

            ' If either the first or the fifth channel of the DI-145 is enabed, then all 4 analog input and the digital in channel will be enabled regardless
            ' if the user disabled any of the other channels. So we need to propagate the _sampleRate to the 4 analog channels.

            For i As Integer = 0 To 3
                ' The four analog channels receive the value, and each must be a
                ' DI145AnalogVoltageIn or the cast throws. This channel keeps it too.
                CType(_Device.Channels(i), DI145AnalogVoltageIn)._sampleRate = value
            Next
            _sampleRate = value
        End Set

    End Property

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    ''' <summary>
    ''' Always reports input; setting a direction throws.
    ''' </summary>
    Public Property Direction() As IODirection Implements IDigital.Direction
        Get
            Return IODirection.Input
        End Get
        Set(value As IODirection)
            Throw New NotImplementedException
        End Set
    End Property

#End Region

    '	Implement the IIn interface functions

#Region "Implementation of IIn"

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            '	Calculate available points

            ' Some Housekeeping
            _Available = CalculateAvailablePoints()
            Return _Available
        End Get
    End Property

    ''' <summary>
    ''' Same contract as the analog GetData. It blocks, polling every 50 ms with DoEvents, until
    ''' size points are copied to buffer from offset. It returns size, or -1 on any exception.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData

        Dim leftOver As Integer
        Dim readIndex As Integer
        Dim currentWrapSize As Integer
        Dim transferSize As Integer
        Dim pointsAvailable As Integer = 0

        ' Determine the number of points available in the ring buffer
        readIndex = offset
        leftOver = size
        currentWrapSize = 0	'	Used to catch wrap conditions at end of buffer
 
    Try
            While (leftOver > 0)
                SyncLock (_channelBuffer.SyncRoot)
                    pointsAvailable = CalculateAvailablePoints()
                End SyncLock

                If pointsAvailable <= 0 Then
                    Thread.Sleep(50)
                    Application.DoEvents()
                Else
                    'Get data from the ring buffer
                    SyncLock (_channelBuffer.SyncRoot)
                        ' Determine the number of points to transfer
                        If (pointsAvailable > leftOver) Then
                            currentWrapSize = leftOver
                        Else
                            currentWrapSize = pointsAvailable
                        End If

                        'Check for wrap condition at end of buffer
                        If _tailIndex + currentWrapSize > Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                            'Buffer will wrap, adjust transfer accordingly
                            transferSize = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                            'Copy from buffer to end of user buffer
                            Array.Copy(_channelBuffer, _tailIndex, buffer, readIndex, transferSize)
                            'Adjust user buffer pointers
                            readIndex += transferSize
                            'Copy from  beginning of ring buffer to user buffer
                            Array.Copy(_channelBuffer, 0, buffer, readIndex, currentWrapSize - transferSize)
                            'Adjust user buffer pointers
                            readIndex += currentWrapSize - transferSize
                            _tailIndex = currentWrapSize - transferSize
                            ' After wrapping, the reader is in the writer's lap again.
                            _previousWrapCount = _currentWrapCount

                        ElseIf _tailIndex + currentWrapSize = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                            'Copy from buffer to end of user buffer
                            Array.Copy(_channelBuffer, _tailIndex, buffer, readIndex, currentWrapSize)
                            'Adjust user buffer pointers
                            readIndex += currentWrapSize
                            ' Realign the tailIndex to the head of the buffer
                            _tailIndex = 0
                            _previousWrapCount = _currentWrapCount

                        Else
                            'No wrap condition, transfer straight through
                            Array.Copy(_channelBuffer, _tailIndex, buffer, readIndex, currentWrapSize)
                            'Adjust user buffer pointers
                            readIndex += currentWrapSize
                            'Increment next read index
                            _tailIndex = _tailIndex + currentWrapSize
                            'Check for previous read index passed next write index and adjust
                            If _previousWrapCount + 1 < _currentWrapCount Then
                                If _headIndex > _tailIndex Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If
                        'Calculate remaining number of points to transfer
                        leftOver = leftOver - currentWrapSize
                        currentWrapSize = 0
                    End SyncLock
                End If
            End While

            ' Stores the read position scaled to interleaved samples, e.g. tail 500 times 5
            ' enabled channels is 2500. _Device must be a DI145.
            CType(_Device, DI145)._interleavedTailIndex = _tailIndex * CType(_Device, DI145)._channelsEnabled
            Return size
        Catch ex As Exception
            Return -1
        End Try
    End Function

#End Region


#Region "Private Methods"
    Private Sub New()
  End Sub


  ''' <summary>
  ''' Same lap: head minus tail. One lap behind: 1,000,000 if head has reached tail, else 1,000,000
  ''' - (tail - head). Two or more laps behind: 1,000,000. Reader ahead: -1, which GetData treats as
  ''' nothing available and keeps waiting.
  ''' </summary>
  Private Function CalculateAvailablePoints() As Integer
    Dim points As Integer

    '		Calculate available points
    Select Case _previousWrapCount
      Case _currentWrapCount
        points = _headIndex - _tailIndex
      Case Is < _currentWrapCount - 1
        points = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
      Case Is < _currentWrapCount
        If _headIndex >= _tailIndex Then
          points = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
        Else
          points = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
        End If
      Case Else
        ' Could have been disconnected or some other device error here.
        ' See if the driver can give us better information.
        points = -1

    End Select

    Return points
  End Function


  ''' <summary>
  ''' Counts all five channels, including the digital one at index 4. The analog version counts only
  ''' 0 to 3.
  ''' </summary>
  Private Function GetScanListSize() As Integer

    '   See how many channels are currently enabled
    Dim size As Integer = 0
    For i As Integer = 0 To 4
      If _Device.Channels(i).Enabled Then
        size += 1
      End If
    Next
    Return size
  End Function

    ''' <summary>
    ''' The interval is not divided by channel count here. Instead the minimum grows by 75 per
    ''' enabled channel. With 5 enabled the floor is 375, capping the result at 2000. A desired 100
    ''' gives interval 7500 and returns 100. No channels enabled returns 0.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double

        If _desiredSampleRate <= 0 Then
            Throw New ArgumentException
        End If

        Dim size As Integer = GetScanListSize()
        Dim interval As Integer

        If size > 0 Then
            ' Math.Round rounds halves to even, so 750000/desired lands on the nearest whole clock
            ' count before clamping.
            interval = CInt(Math.Round(750000 / _desiredSampleRate))

            '	Scan Clock has range 75 thru 65535
            If interval < (75 * size) Then interval = (75 * size) _
                Else If interval > 65535 Then interval = 65535

            Return (750000 / interval)
        Else
            '		Not enabled so return sample rate of 0
            Return (0)
        End If

    End Function

#End Region

End Class
End Namespace
