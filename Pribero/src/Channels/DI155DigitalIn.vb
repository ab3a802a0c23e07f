' Exposes one digital input channel that reads Short samples from its own ring buffer and shares
' one sample-rate setting with the other inputs. This class only reads _headIndex and
' _currentWrapCount, the write position and its lap count. GetData advances _tailIndex and
' _previousWrapCount as it copies, and CalculateAvailablePoints compares the two pairs to count
' unread points. The SampleRate setter stores the requested rate in channels 0 to 6. The getter
' turns it into the rate the hardware can reach for the number of inputs enabled at that moment.
Imports System.Threading
Imports System.Windows.Forms

Namespace Channels
Public Class DI155DigitalIn
	Implements IDigital, IIn
	
	Private _Device As Devices.IDevice
	Private _Enabled As Boolean
	Friend _Number As Integer
	Private _AcquisitionMethod As OversamplingMethod
	Private _OverSamplingFactor As Double
	Private _UnitsRange As New Range(Of Double)
	Private _InputLevel As New Range(Of Double)
	Private _InputRange As New Range(Of Double)
	Private _DataRange As New Range(of Double)
	Friend _slope As Double
	Friend _offset As Double
	Friend _channelBuffer As Short()
	Friend _channelQueue As Queue
	Friend _headIndex As Integer = 0
	Friend _tailIndex As Integer = 0
	''' <summary>
	''' Equal wrap counts mean the reader is on the writer's lap. One apart means the writer is a
	''' lap ahead, which tells a full buffer from an empty one when the indices match. Two or more
	''' apart means unread data was overwritten.
	''' </summary>
	Friend _currentWrapCount As Integer = 0
	Friend _previousWrapCount As Integer = 0
	Friend _Available As Integer = 0
	Friend _sampleRate As Double = 0
	
	Friend Sub New(ByVal device As Devices.IDevice)
		' GetData and CalculateAvailablePoints wrap at this same size.
		_channelBuffer = New Short(Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - 1) {}
		_headIndex = 0
		_tailIndex = 0
		Me._Device = device
		Me._Enabled = False
		Me._Number = 0
		Me._UnitsRange.Minimum = -10
		Me._UnitsRange.Maximum = 10
		Me._InputLevel.Minimum = -10
		Me._InputLevel.Maximum = 10
		Me._InputRange.Minimum = 0
		Me._InputRange.Maximum = 15
		Me._DataRange.Minimum = 0
		Me._DataRange.Maximum = 15
		Me._Available = 0
		Me._AcquisitionMethod = OversamplingMethod.LastPoint
		Me._OverSamplingFactor = 1
		' With 100 Hz requested and one enabled input, the getter reports exactly 100, since
		' 750000 / 100 = 7500 lies within the divisor limits.
		Me._sampleRate = 100
	End Sub
	
	Public Property OversamplingMethod() As OversamplingMethod Implements IChannel.OversamplingMethod
		Get
			Return Me._AcquisitionMethod
		End Get
		Set (value As OversamplingMethod)
			Throw New NotImplementedException
		End Set
	End Property
	
	Public Property OversamplingFactor() As Double
		Get
			Return Me._OverSamplingFactor
		End Get
		Set
			Throw New NotImplementedException
		End Set
	End Property
	
	Public Property Enabled() As Boolean Implements IChannel.Enabled
		Get
			Return Me._Enabled
		End Get
		Set (value As Boolean)
			Me._Enabled = value
		End Set
	End Property
	
	Public ReadOnly Property Number() As Integer Implements IChannel.Number
		Get
			Return Me._Number
		End Get
	End Property

	Public Property SampleRate() As Double Implements IChannel.SampleRate
		get
			' Recomputed on every read, so enabling or disabling any of channels 0 to 6 changes
			' the reported rate without a new set.
			return GetActualSampleRate(_sampleRate)
		end get
		set (Value As Double)
			' Writes the same requested rate to channels 0 to 6. The casts require exactly this
			' layout and throw InvalidCastException otherwise.
			For i as Integer = 0 to 3
				DirectCast(_Device.Channels(i), DI155AnalogVoltageIn)._sampleRate = Value
			Next
			DirectCast(_Device.Channels(4), DI155DigitalIn)._sampleRate = Value
			DirectCast(_Device.Channels(5), DI155FrequencyIn)._sampleRate = Value
			DirectCast(_Device.Channels(6), DI155CounterIn)._sampleRate = Value
		End Set
	End Property
	
	Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
		Get
			Return Me._DataRange
		End Get
	End Property
	
	Public Property Direction() As IODirection Implements IDigital.Direction
		Get
			Return IODirection.Input
		End Get
		Set (value As IODirection)
			Throw New NotImplementedException
		End Set
	End Property
	
	Public ReadOnly Property Available() As Integer Implements IIn.Available
		Get
			
			Me._Available = CalculateAvailablePoints()
			Return Me._Available
		End Get
	End Property
	
	''' <summary>
	''' Returns only after size points have been copied into buffer from offset on, and then returns
	''' size; any exception returns -1. T must be Short or a type Array.Copy widens Short into, such
	''' as Integer or Double, or the copy throws.
	''' </summary>
	Public Function GetData(Of T)(ByVal buffer() As T,ByVal offset As Integer,ByVal size As Integer) As Integer Implements IIn.GetData
		Dim [partial] As Integer
		Dim remaining As Integer = size
		Dim blockSize As Integer = 0
		Dim pointsAvailable As Integer = 0
		Dim pos As Integer = offset
		
		Try
			While remaining > 0
				SyncLock _channelBuffer.SyncRoot
					pointsAvailable = Me.CalculateAvailablePoints()
				End SyncLock
				If (pointsAvailable <= 0) Then
				 	' Waiting 50 ms and pumping the message queue keeps a UI-thread caller
				 	' processing messages until data arrives.
				 	Thread.Sleep(50)
				 	Application.DoEvents
				Else
					SyncLock Me._channelBuffer.SyncRoot
						If (pointsAvailable > remaining) Then
							blockSize = remaining
						Else
							blockSize = pointsAvailable
						End If
							
						' Example with the 1,000,000 buffer: _tailIndex 999,900 and blockSize 300
						' copy 100 points to the end and 200 from the start, leaving _tailIndex at
						' 200. The reader has now wrapped as well, so the wrap counts are made
						' equal.
						If (_tailIndex + blockSize > Connections.Constants.DEFAULT_DATA_BUFFER_SIZE) Then
							'Copy up to the end of the buffer
                            [partial] = (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - _tailIndex)
                            Array.Copy(_channelBuffer, _tailIndex, buffer, pos, [partial])
                            pos += [partial]
		
							'Continue copy from the start of the buffer
                            Array.Copy(_channelBuffer, 0, buffer, pos, blockSize - [partial])
                            pos += blockSize - [partial]
		
							_tailIndex = blockSize - [partial]
							_previousWrapCount = _currentWrapCount
						ElseIf (_tailIndex + blockSize = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE) Then
                            Array.Copy(_channelBuffer, _tailIndex, buffer, pos, blockSize)
                            pos += blockSize
		
							'The _tailIndex is now 0, because we have to circle around the end of the buffer...
							_tailIndex = 0
							_previousWrapCount = _currentWrapCount
						Else
							'Everything can be copied in a single step...
                            Array.Copy(_channelBuffer, _tailIndex, buffer, pos, blockSize)
                            pos += blockSize
		
							_tailIndex += blockSize
		
							' Only when the reader is two or more laps behind, where
							' CalculateAvailablePoints reported a full buffer, are the counts
							' reset so the next call measures the real distance. Example: counts 0
							' and 3, head 500 and tail 1,000 set previous to 2, giving 1,000,000 -
							' 500 = 999,500 available.
							If (_previousWrapCount + 1 < _currentWrapCount) Then
								If (_headIndex > _tailIndex) Then
									_previousWrapCount = _currentWrapCount
								Else
									_previousWrapCount = _currentWrapCount - 1
								End If
							End If
						End If
						remaining -= blockSize
						blockSize = 0
					End SyncLock
				End If
			
			End While
			' Keeps the device's interleaved read position in step, scaled by the enabled channel
			' count: _tailIndex 200 with 3 channels gives 600. A device that is not Devices.DI155
			' makes the cast throw, and the call returns -1.
			DirectCast(Me._Device, Devices.DI155)._interleavedTailIndex = _tailIndex * DirectCast(Me._Device, Devices.DI155)._channelsEnabled
			[partial] = size
			Return [partial]
		Catch ex As Exception
			Return -1
		End Try
	End Function

	Private Function CalculateAvailablePoints() As Integer
		Dim prevWrapCnt As Integer = _previousWrapCount
		If (prevWrapCnt = _currentWrapCount) Then
			'current and previous counts are the same
			Return (_headIndex - _tailIndex)
		End If

		If (prevWrapCnt < _currentWrapCount - 1) Then
			'We're at least 2+ wraps behind
			Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
		End If

		If (prevWrapCnt < _currentWrapCount) Then
			' One lap ahead: a head at or past the tail means every slot is unread; otherwise the
			' count is the buffer size less the gap. Example: tail 900,000 and head 100,000 give
			' 1,000,000 - 800,000 = 200,000.
			If (_headIndex >= _tailIndex) Then
				Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
			End If
			Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
		End If

		'This cannot happen...
		Return -1	
		
	End Function
	
	Private Function GetScanListSize() As Integer
		Dim size As Integer = 0
		' Counts channels 0 to 6, the inputs.
		For i as integer = 0 to 6
			If (Me._Device.Channels(i).Enabled) Then
				size += 1
			End If
		Next i
		
		return size
	End Function
	    
	''' <summary>
	''' The pacer divisor is round(750000 / (channels x rate)), clamped to 75..65535. The result is
	''' 750000 / (channels x divisor). Example: 7 channels at 2000 Hz give 54, clamped to 75,
	''' giving 1428.57 Hz. No enabled channels returns 0. A rate of 0 or less throws.
	''' </summary>
	Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
		If (_desiredSampleRate > 0) Then
			Dim slCount As Integer = GetScanListSize()
			If (slCount > 0) Then
				' Math.Round uses banker's rounding here. Upper clamp example: 7 channels at 1 Hz
				' give 107143, clamped to 65535, for about 1.63 Hz. A quotient above
				' Integer.MaxValue, such as one channel below about 0.00035 Hz, throws
				' OverflowException.
				Dim pacerDivisor As Integer = CType(Math.Round(750000 / (slCount * _desiredSampleRate)), Integer)

				'Limit according to Hardware spec
				If (pacerDivisor < 75) Then
					pacerDivisor = 75
				ElseIf (pacerDivisor > 65535) Then
					pacerDivisor = 65535
				End If

				Return 750000 / (slCount * pacerDivisor)
			End If

			'We had an empty list.
			Return 0
		End If

		Throw New ArgumentException()
	End Function

	Private Sub New()
	End Sub
End Class
End Namespace
