Imports Pribero.Devices
Imports System.Threading
Imports System.Windows.Forms

Namespace Channels
''' <summary>
''' One of the four analog voltage channels. Samples are read from a 1,000,000-entry Int16 ring
''' buffer. This class only moves _tailIndex and _previousWrapCount. It never writes _headIndex or
''' _currentWrapCount, so those Friend fields have to be advanced by other code in the assembly.
''' </summary>
Public Class DI145AnalogVoltageIn
  Implements IAnalogVoltage, IIn

#Region "Data Members"
  Private _Device As IDevice
  Private _Enabled As Boolean
  Friend _Number As Integer
  Private _AcquisitionMethod As OversamplingMethod
  Private _OverSamplingFactor As Double
  Private _UnitsRange As New Range(Of Double)
  Private _InputLevel As New Range(Of Double)
  Private _InputRange As New Range(Of Double)
  Private _DataRange As New Range(Of Double)

  'Driver to unit specifics
  Friend _slope As Double
  Friend _offset As Double

  Friend _channelBuffer() As Int16
  Friend _channelQueue As Queue
  Friend _headIndex As Integer = 0
  Friend _tailIndex As Integer = 0
  Friend _currentWrapCount As Integer = 0
  Friend _previousWrapCount As Integer = 0
  Friend _Available As Integer = 0
  Friend _sampleRate As Double


#End Region

#Region "Constructors"
  Public Sub New(ByVal device As IDevice)
    _channelQueue = New Queue
    ' The VB bound is the upper index, so this gives DEFAULT_DATA_BUFFER_SIZE elements.
    _channelBuffer = New Int16(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
    _headIndex = 0
    _tailIndex = 0

    _Device = device
    _Enabled = False
    _Number = 0
    _AcquisitionMethod = OversamplingMethod.LastPoint
    _OverSamplingFactor = 0

    _UnitsRange.Minimum = -10
    _UnitsRange.Maximum = 10

    _InputLevel.Minimum = -10
    _InputLevel.Maximum = 10

    _InputRange.Minimum = -10
    _InputRange.Maximum = 10

    _DataRange.Minimum = -2048
    _DataRange.Maximum = 2048

    _Available = 0
    _sampleRate = 100
  End Sub
#End Region

#Region "Implementation of IChannel"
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
      Return GetActualSampleRate(_sampleRate)
    End Get
    Set(ByVal value As Double)

      ' If either the first or the fifth channel of the DI-145 is enabed, then all 4 analog input and the digital in channel will be enabled regardless
      ' if the user disabled any of the other channels. So we need to propagate the _sampleRate to the 4 analog channels.

      For i As Integer = 0 To 3
        ' Writes the rate into all four analog channels. Any non-analog object at index 0 to 3
        ' throws InvalidCastException.
        CType(_Device.Channels(i), DI145AnalogVoltageIn)._sampleRate = value
      Next

    End Set

  End Property

  ''' <summary>
  ''' Worked example with a 750000 base: two analog channels at a desired 100 give interval 3750,
  ''' and 750000/(2*3750) returns 100. A desired 10000 rounds to 38, is clamped to 75, and returns
  ''' 5000.
  ''' </summary>
  Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double

    If _desiredSampleRate <= 0 Then
      Throw New ArgumentException
    End If

    ' Only analog channels 0 to 3 are counted here.
    Dim size As Integer = GetScanListSize()
    Dim interval As Integer

    If size > 0 Then

      interval = CInt(Math.Round(750000 / (size * _desiredSampleRate)))

      ' Scan Clock has range 75 thru 65535
      ' Minimum sample time is 500ms
      If interval < 75 Then interval = 75 _
            Else If interval > 65535 Then interval = 65535
      Return (750000 / (size * interval))
    ElseIf _Device.Channels(4).Enabled And size = 0 Then
      interval = CInt(Math.Round(750000 / _desiredSampleRate))


      ' Scan Clock has range 75 thru 65535
      ' Minimum sample time is 500ms
      If interval < 75 Then interval = 75 _
            Else If interval > 65535 Then interval = 65535
      Return (750000 / interval)
    Else
      ' Not enabled so return sample rate of 0
      Return (0)
    End If

  End Function

#End Region

#Region "Oversampling"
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
      Throw New System.NotImplementedException
    End Set
  End Property

#End Region

#Region "Ranges"

  Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
    Get
      Return _DataRange
    End Get
  End Property

  Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
    Get
      Return _InputRange
    End Get
    Set(ByVal value As Range(Of Double))

    End Set
  End Property

#End Region

  ''' <summary>
  ''' Volts = raw * _slope + _offset. With slope 0.005 and offset 0, a raw 1000 gives 5.0. yVal is
  ''' never assigned before GetType, so Y must be a value type such as Double. Any failure returns
  ''' Nothing rather than throwing.
  ''' </summary>
  Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y()

    Try
      Dim result(UBound(rawData)) As Y
      Dim outputValue As Double

      Dim yVal As Y

      For i As Integer = 0 To UBound(rawData)

        outputValue = (Val(rawData(i).ToString) * _slope) + _offset ' Y = MX + B

        yVal = Convert.ChangeType(outputValue, yVal.GetType)
        result(i) = yVal
      Next

      ConvertToVolts = result

    Catch ex As Exception
      ConvertToVolts = Nothing
    End Try

  End Function

#Region "Implementation of IIn"

  Public ReadOnly Property Available() As Integer Implements IIn.Available
    Get
      'Calculate available points

      ' Some Housekeeping
      _Available = CalculateAvailablePoints()
      Return _Available

    End Get
  End Property

  ''' <summary>
  ''' Blocks until size points are copied into buffer starting at offset. While empty it sleeps 50
  ''' ms and pumps UI messages, so UI events can run during the call. Returns size, or -1 on any
  ''' exception, such as a short buffer or an incompatible T.
  ''' </summary>
  Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData


    Dim leftOver As Integer
    Dim readIndex As Integer
    Dim currentWrapSize As Integer
    Dim transferSize As Integer
    Dim pointsAvailable As Integer = 0

    'Determine the number of points available in the ring buffer
    readIndex = offset
    leftOver = size
    currentWrapSize = 0  ' Used to catch wrap conditions at end of buffer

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

            'Determine the number of points to transfer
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

              'Copy from beginning of ring buffer to user buffer
              Array.Copy(_channelBuffer, 0, buffer, readIndex, currentWrapSize - transferSize)

              'Adjust user buffer pointers
              readIndex += currentWrapSize - transferSize

              _tailIndex = currentWrapSize - transferSize
              ' The read has wrapped, so the reader is now in the same lap as the writer.
              _previousWrapCount = _currentWrapCount

            ElseIf _tailIndex + currentWrapSize = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then

              'Copy from buffer to end of user buffer
              Array.Copy(_channelBuffer, _tailIndex, buffer, readIndex, currentWrapSize)

              'Adjust user buffer pointers
              readIndex += currentWrapSize

              'Realign the tailIndex to the head of the buffer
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

      ' Publishes the read position in interleaved units. Tail 500 with 5 channels enabled gives
      ' 2500. _Device must be a DI145.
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
  ''' Same lap: head minus tail. Writer one lap ahead with head below tail: 1,000,000 - (tail -
  ''' head), so tail 900,000 and head 100,000 give 200,000. Writer one lap ahead and caught up, or
  ''' two or more laps ahead: reported full at 1,000,000. Reader ahead of writer: -1.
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

  Private Function GetScanListSize() As Integer
    ' See how many channels are currently enabled
    Dim size As Integer = 0
    For i As Integer = 0 To 3
      If _Device.Channels(i).Enabled Then
        size += 1
      End If
    Next
    Return size
  End Function

#End Region


End Class
End Namespace
