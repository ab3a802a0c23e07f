Imports Pribero.Channels
Imports Pribero.Connections
Imports System.Threading
Imports System.Windows.Forms

Namespace Devices
    Public Class DI155
        Implements IDevice


        ' Declare the new data and gap events
        Public WithEvents _Connection As UsbConnection
        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        Public Event Gap As GapEventHandler Implements IDevice.Gap

        ''' <summary>
        ''' Eight fixed slots: analog 0 to 3 in slots 0 to 3, then digital in, frequency, counter
        ''' and digital out in slots 4 to 7 with numbers 8 to 11. ProcessBinaryData finds a
        ''' channel's slot from its number, so this order must not change.
        ''' </summary>
        Private _Channels As IChannel() = New IChannel(7) {}
        Private _SampleRate As Double
        Private _Description As String
        Private _Running As Boolean
        Friend _commandBuffer As Byte()
        Private _acquiring As Boolean = False
        Private _DataBuffer As Short()
        Friend _channelsEnabled As Integer = 0
        Private _channelCounter As Integer = 0
        Private _headIndex As Integer = 0
        Friend _interleavedTailIndex As Integer = 0
        Private _currentWrapCount As Integer = 0
        Private _previousWrapCount As Integer = 0
        Private _availableScans As Integer = 0
        Private _newDataMinimum As Integer = 0
        Private _scanList As List(Of IChannel)
        Private _gainList As Double()
        Private _offsetList As Double()
        Private _asciData As String = ""
        Private _gainIndex As Integer = 0

        Friend Const ModelName = "DI-155"

        Public Sub New()
            ' Initialize the connection
            Connection = New UsbConnection(GetType(DI155))

            _scanList = New List(Of IChannel)

            ' Initialize the channel array with a new array of channels
            Array.Clear(Me._Channels, 0, Me._Channels.Count)

            ' Define the eight input and output channels
            Dim adc0 As New DI155AnalogVoltageIn(Me)
            adc0._Number = 0
            _Channels.SetValue(adc0, 0)
            Dim adc1 As New DI155AnalogVoltageIn(Me)
            adc1._Number = 1
            _Channels.SetValue(adc1, 1)
            Dim frequency As DI155CounterIn
            Dim digOut As DI155DigitalOut
            Dim adc2 As New DI155AnalogVoltageIn(Me)
            adc2._Number = 2
            _Channels.SetValue(adc2, 2)
            Dim adc3 As New DI155AnalogVoltageIn(Me)
            adc3._Number = 3
            _Channels.SetValue(adc3, 3)

            Dim digin As New DI155DigitalIn(Me)
            digin._Number = 8
            _Channels.SetValue(digin, 4)
            Dim freq As New DI155FrequencyIn(Me)
            freq._Number = 9
            _Channels.SetValue(freq, 5)
            frequency = New DI155CounterIn(Me)
            frequency._Number = 10
            _Channels.SetValue(frequency, 6)
            digOut = New DI155DigitalOut(Me)
            digOut._number = 11
            _Channels.SetValue(digOut, 7)

            'Default instrument options
            ' Default scan rate is 100 scans per second
            Me._SampleRate = 100
            ' Default product description
            Me._Description = ""
            ' Instrument is not running at power up
            Me._Running = False
            ' In initial condition, we are not acquiring data
            _acquiring = False
            ' And no scans are available
            _availableScans = 0
            ' By default call new data only when new data is available
            _newDataMinimum = 0
        End Sub

        Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
            Get
                ' A new list is built on each call. Adding or removing entries does not change the
                ' device, but the channel objects are the device's own.
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property


        Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
            Get
                Return _Running
            End Get
        End Property

        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return Me._Connection
            End Get
            Set(value As IConnection)
                Me._Connection = value
                ' Assigning a connection attaches OnNewData to it, and that handler is what drives
                ' decoding. Each assignment adds one handler to the assigned connection.
                AddHandler Me._Connection.NewData, AddressOf Me.OnNewData
            End Set
        End Property

        ''' <summary>
        ''' At 0, NewData is raised for every decoded batch; otherwise only once at least this many
        ''' scans are waiting.
        ''' </summary>
        Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
            Get
                Return Me._newDataMinimum
            End Get
            Set(value As Integer)
                Me._newDataMinimum = value
            End Set
        End Property

        Public ReadOnly Property NumberOfScansAvailable As Integer
            Get
                Return CalculateAvailableScans()
            End Get
        End Property

        ''' <summary>
        ''' Channel types are fixed on this device, so every request is refused.
        ''' </summary>
        Public Function ChangeChannelType(number As Integer, newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
            Return False
        End Function

        Public Function Connect() As StartResultCode
            Try
                ' Attempt to connect
                _Connection.Connect()
                ' The serial number query uses the port before IsConnected is checked. An
                ' exception from either step gives GeneralFailure.
                _Connection._SerialNumber = GetSerialNumber()
                If _Connection.IsConnected Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function

        Public Function DisConnect() As StartResultCode
            Try
                ' Attempt to disconnect
                _Connection.Disconnect()

                If Not _Connection.IsConnected Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function

        ''' <summary>
        ''' Setup commands go out in a fixed order: channel count, scan list, rate, binary mode,
        ''' then start. Success is returned only after the start echo has been read, GeneralFailure
        ''' when it has not come within 1,000 ms; exceptions are not caught here.
        ''' </summary>
        Public Function Start() As StartResultCode Implements IDevice.Start
            Dim flag As Boolean = False
            ' Reset all channels
            ' and set all buffers and counters to 0
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0
            _asciData = ""
            ResetChannels()

            ' Derive the sample rate and other constants from scan list
            Dim derivedScanRate As Double
            Dim buffer As Byte()
            Dim sw As System.Diagnostics.Stopwatch
            Dim sr As String
            ' DeriveSampleRate sets _channelsEnabled and _channelCounter as side effects. Both are
            ' replaced below, from the scan list and from Channels(0).SampleRate.
            derivedScanRate = DeriveSampleRate(_SampleRate)

            ' Be sure we're still connected
            If Not _Connection.IsConnected Then
                _Connection.Connect()
            End If
            ' Added this statement to clean out any buffer data
            If _Connection.Available > 0 Then
                ' Replies left from earlier commands are read and dropped, so they cannot be
                ' decoded as samples once binary mode starts.
                Dim count As Integer = _Connection.Available
                Dim junk(count - 1) As Byte
                _Connection.Read(junk, 0, count)
            End If

            ' Change number of channels
            Dim nPhysical As Integer
            Dim str As String = "N0" + vbCr
            Dim data As Byte()
            data = System.Text.Encoding.ASCII.GetBytes(str)
            _Connection.Write(data, 0, Len(str))
            ' Each command is given 100 ms to answer before its reply is drained.
            System.Threading.Thread.Sleep(100)
            ' Added this statement to clean out any buffer data
            If _Connection.Available > 0 Then
                Dim count As Integer = _Connection.Available
                Dim junk(count - 1) As Byte
                _Connection.Read(junk, 0, count)
            End If
            ' The scan list is written before the rate because the rate uses its entry count. That
            ' count replaces the enabled count from DeriveSampleRate, so an enabled digital output
            ' is not counted.
            nPhysical = SetUpScanList()
            If nPhysical >= 0 Then
                _channelsEnabled = nPhysical
            End If

            ' Write scan rate
            _channelCounter = 750000 / (Channels(0).SampleRate * (_channelsEnabled))
            str = "srate " & CStr(_channelCounter) & vbCr
            data = System.Text.Encoding.ASCII.GetBytes(str)
            _Connection.Write(data, 0, Len(str))
            System.Threading.Thread.Sleep(100)
            ' Added this statement to clean out any buffer data
            If _Connection.Available > 0 Then
                Dim count As Integer = _Connection.Available
                Dim junk(count - 1) As Byte
                _Connection.Read(junk, 0, count)
            End If

            ' Set up the data buffer; it depends on the channel enables
            ReDim _DataBuffer(0 To (_channelsEnabled * Connections.Constants.DEFAULT_DATA_BUFFER_SIZE) - 1)

            ' Calculate the constants of the analog and frequency channels
            System.Threading.Thread.Sleep(100)
            Dim nActualSlistEntries As Integer
            nActualSlistEntries = CalculateCalConstants(_scanList)

            ' Added this statement to clean out any buffer data
            If _Connection.Available > 0 Then
                Dim count As Integer = _Connection.Available
                Dim junk(count - 1) As Byte
                _Connection.Read(junk, 0, count)
            End If

            ' Go to binary mode
            str = "bin" & vbCr
            ' Binary mode is set before start so that samples arrive as the two-byte pairs
            ' ProcessBinaryData decodes.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(str), 0, Len(str))

            ' Added this statement to clean out any buffer data
            System.Threading.Thread.Sleep(100)
            If _Connection.Available > 0 Then
                Dim count As Integer = _Connection.Available
                Dim junk(count - 1) As Byte
                _Connection.Read(junk, 0, count)
            End If

            ' Empty the data buffer
            _headIndex = 0
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0

            ' Put device in 'start' mode
            Dim startCommand As String
            startCommand = "start" & vbCr
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(startCommand), 0, Len(startCommand))

            ' Wait for the 'start' echo
            ReDim buffer(0 To 0)
            sr = ""
            sw = New Stopwatch()
            sw.Start()

            ' Wait for the echo
            While (flag = False)
                ' Be sure to give the system time to process other events
                ' while we wait for the starting statement
                Thread.Sleep(5)
                If sw.ElapsedMilliseconds >= 1000 Then Return StartResultCode.GeneralFailure

                If _Connection.Available > 0 Then
                    ' The echo is read one byte at a time so that no byte following it is consumed
                    ' here. _acquiring is set only after the match, so while it is False OnNewData
                    ' leaves these bytes alone.
                    _Connection.Read(buffer, 0, 1)
                    sr += System.Text.Encoding.ASCII.GetString(buffer)
                    If sr = startCommand Then flag = True

                    For i As Integer = 0 To Len(sr) - 1
                        ' sr is kept only while it is a prefix of "start" & vbCr, and any other
                        ' byte clears it. So sr never grows past the command length and Substring
                        ' stays in range.
                        If sr.Substring(0) <> startCommand.Substring(0, Len(sr)) Then
                            sr = ""
                        End If
                    Next
                End If
            End While ' Continue if we have not found the start command return

            ' Flag that the device is clear for asynchronous acquistion
            _acquiring = True
            ' Flag the running status
            _Running = True

            ' Indicate successful start
            Return StartResultCode.Success
        End Function

        ''' <summary>
        ''' _acquiring is cleared before S0 is sent, so OnNewData stops decoding. Bytes that arrive
        ''' within the next 100 ms are read and dropped.
        ''' </summary>
        Public Sub [Stop]() Implements IDevice.Stop
            _acquiring = False
            _Running = False
            ' Special stop command
            Dim str As String = "S0" + vbCr
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(str), 0, Len(str))
            System.Threading.Thread.Sleep(100)
            If _Connection.Available > 0 Then
                Dim count As Integer = _Connection.Available
                Dim junk As Byte() = New Byte(0 To count) {}
                _Connection.Read(junk, 0, count)
            End If
        End Sub

        ''' <summary>
        ''' Copies whole scans from the interleaved ring buffer into buffer, starting at offset.
        ''' buffer must hold offset + scans * _channelsEnabled elements. Array.Copy from the Short
        ''' buffer throws for a T it cannot widen to, and that returns -1.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(buffer As T(), offset As Integer, scans As Integer) As Integer Implements IDevice.GetInterleavedData
            Try
                ' How many scans do we have left to copy
                ' The reason available is interesting.  If the number of scans available is
                ' less than the number requested copy what we have and return the number copied.
                ' If lots of samples are available, only copy what is asked for, leaving
                ' the rest for later
                Dim scansRemaining As Integer = scans
                Dim available As Integer = 0

                Dim copyGroup As Integer = 0
                Dim copyLength As Integer = 0
                Dim blocksCopied As Integer = 0
                Dim blocksWaited As Integer = 0
                Dim bufferOffset As Integer = offset
                ' The loop ends only when all requested scans are copied or an exception is
                ' caught. While nothing is available it polls every 50 ms.
                While scansRemaining > 0
                    ' Lock the buffer while we update pointers and copy data
                    SyncLock _DataBuffer.SyncRoot
                        available = CalculateAvailableScans()
                    End SyncLock

                    ' No samples are available, wait 50 ms and try again
                    If available <= 0 Then
                        Thread.Sleep(50)
                        ' DoEvents keeps the calling thread's message loop running during the
                        ' wait, so UI events, including ones that call back into this class, can
                        ' run here.
                        Application.DoEvents()
                        copyLength = 0
                        blocksWaited = blocksWaited + 1
                    Else    ' Samples are available so let's copy them.
                        SyncLock _DataBuffer.SyncRoot
                            If available > scansRemaining Then
                                copyGroup = scansRemaining
                            Else
                                copyGroup = available
                            End If
                            blocksCopied = blocksCopied + 1

                            ' Wrap condition!!
                            ' Note we copy scan groups not channels,
                            ' Therefore copy entire scans or wrap around
                            ' one entire scan
                            If _interleavedTailIndex + copyGroup * (_channelsEnabled) > (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) Then
                                ' 1000000 * _channelsEnabled is the buffer length set in Start,
                                ' one million scans; CalculateAvailableScans uses the same scan
                                ' count. For example, 2 channels, tail 1,999,990 and 10 scans
                                ' requested copy 10 values from the end, then 10 from the start,
                                ' and the tail becomes 10.
                                Dim toBufferEnd As Integer = (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) - _interleavedTailIndex

                                System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, bufferOffset, toBufferEnd)

                                bufferOffset = bufferOffset + toBufferEnd

                                System.Array.Copy(_DataBuffer, 0, buffer, bufferOffset, copyGroup * _channelsEnabled - toBufferEnd)

                                _interleavedTailIndex = copyGroup * _channelsEnabled - toBufferEnd
                                _previousWrapCount = _currentWrapCount
                                bufferOffset = bufferOffset + (copyGroup * _channelsEnabled - toBufferEnd)
                            ElseIf _interleavedTailIndex + copyGroup * _channelsEnabled = (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) Then
                                'This condition occurs only when all scans are available
                                'Essentially copy all of the data from the end of the buffer
                                'To the beginning of the buffer.
                                System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, bufferOffset, copyGroup * _channelsEnabled)

                                _interleavedTailIndex = 0
                                _previousWrapCount = _currentWrapCount
                                bufferOffset = bufferOffset + copyGroup * _channelsEnabled
                            Else ' No wrap condition present
                                ' Copy from the tail to the end of buffer
                                System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, bufferOffset, copyGroup * _channelsEnabled)
                                _interleavedTailIndex = _interleavedTailIndex + copyGroup * _channelsEnabled
                                bufferOffset = bufferOffset + copyGroup * _channelsEnabled
                                If _previousWrapCount + 1 < _currentWrapCount Then
                                    If _headIndex > _interleavedTailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If

                            scansRemaining = scansRemaining - copyGroup
                            copyGroup = 0
                        End SyncLock
                    End If
                End While
                ' Return how many values we placed in the buffer
                Dim interleavedCopied As Integer = scans * (_channelsEnabled)
                Return interleavedCopied
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Decodes only while _acquiring is True, between a completed Start and Stop. An override
        ''' that does not call this one stops decoding.
        ''' </summary>
        Protected Overridable Sub OnNewData(sender As Object, e As EventArgs)
            If _acquiring Then
                Dim i As Integer
                i = ProcessBinaryData()
            End If
        End Sub

        ' Define a method to call when the gap event occurs
        Protected Overridable Sub OnGap(sender As [Object], e As EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub

        '
        ' Calculate the sample rate given the channel selections
        ' and the requested sample rate
        '
        Private Function DeriveSampleRate(_SampleRate As Double) As Double
            ' Derive the channel counter based upon the instance
            ' variable _SampleRate.  The number of active channels
            ' is calculated here as well.
            _channelCounter = DeriveChannelCounter(_SampleRate)
            ' The parameter hides the field, so the value passed in is used. With the example
            ' above, 750000 * 3 / 22500 = 100, the requested rate. With no channels enabled this
            ' is 0 / 0 in Double, which gives NaN rather than an exception.
            Return 750000 * (CType(_channelsEnabled, Double) / CType(_channelCounter, Double))
        End Function

        ''' <summary>
        ''' Counts every enabled slot, including digital output, and returns round(750000 * channels
        ''' / rate). For example, 3 channels at 100 gives 22500. Returns 0 when none is enabled.
        ''' </summary>
        Private Function DeriveChannelCounter(_SampleRate As Double) As Integer
            _channelsEnabled = 0
            Dim scanstoberead As Integer = 0
            ' Count all the channels flagged to be enabled.
            ' The variable channelsEnabled will contain the number
            ' of active channels when the for loop exits
            For Each chan As IChannel In Me._Channels
                If chan.Enabled Then
                    _channelsEnabled += 1
                End If
            Next
            ' Calculate the scan rate for this device
            If _channelsEnabled > 0 Then
                _channelCounter = CInt(Math.Round(750000 * _channelsEnabled / _SampleRate))
            Else
                _channelCounter = 0
            End If
            Return _channelCounter
        End Function

        ''' <summary>
        ''' Clears the scan list and rewinds each input channel's ring pointers and wrap counts;
        ''' digital output has none. Returns 0, or -1 on an exception.
        ''' </summary>
        Private Function ResetChannels() As Integer
            Try
                Dim chan As IChannel
                _scanList.Clear()
                Dim nPositions As Integer = 0
                For Each chan In Me._Channels
                    If TypeOf (chan) Is DI155AnalogVoltageIn Then
                        CType(chan, DI155AnalogVoltageIn)._headIndex = 0
                        CType(chan, DI155AnalogVoltageIn)._tailIndex = 0
                        CType(chan, DI155AnalogVoltageIn)._currentWrapCount = 0
                        CType(chan, DI155AnalogVoltageIn)._previousWrapCount = 0
                        CType(chan, DI155AnalogVoltageIn)._Available = 0
                    ElseIf TypeOf (chan) Is DI155DigitalIn Then
                        CType(chan, DI155DigitalIn)._headIndex = 0
                        CType(chan, DI155DigitalIn)._tailIndex = 0
                        CType(chan, DI155DigitalIn)._currentWrapCount = 0
                        CType(chan, DI155DigitalIn)._previousWrapCount = 0
                        CType(chan, DI155DigitalIn)._Available = 0
                    ElseIf TypeOf (chan) Is DI155FrequencyIn Then
                        CType(chan, DI155FrequencyIn)._headIndex = 0
                        CType(chan, DI155FrequencyIn)._tailIndex = 0
                        CType(chan, DI155FrequencyIn)._currentWrapCount = 0
                        CType(chan, DI155FrequencyIn)._previousWrapCount = 0
                        CType(chan, DI155FrequencyIn)._Available = 0
                    ElseIf TypeOf (chan) Is DI155CounterIn Then
                        CType(chan, DI155CounterIn)._headIndex = 0
                        CType(chan, DI155CounterIn)._tailIndex = 0
                        CType(chan, DI155CounterIn)._currentWrapCount = 0
                        CType(chan, DI155CounterIn)._previousWrapCount = 0
                        CType(chan, DI155CounterIn)._Available = 0
                    End If
                Next
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Returns the number of entries written, which is the number of enabled input channels.
        ''' </summary>
        Private Function SetUpScanList() As Integer
            ' Start from scratch
            ' Set up the scan list.  See the DI-155 for an explanation
            ' of the scan list. It is simply a faster way of servicing
            ' the multiplexer on this 155.  The code here goes through
            ' all the channels.  Those enabled have the scan list set up.
            Dim chan As IChannel
            _scanList.Clear()
            Dim slistval As Integer
            Dim listentry As Integer = 0

            Dim nphysical As Integer = 0
            ' Setup the scan list so that it contains enabled channels
            For Each chan In Me._Channels
                If TypeOf (chan) Is DI155AnalogVoltageIn Then
                    If chan.Enabled Then
                        ' Set up the _scanList for analog channels
                        _scanList.Add(chan)
                        ' Set the entry to the gain and front panel id for analog input channels
                        slistval = CType(chan, DI155AnalogVoltageIn)._gainIndex
                        ' The gain index is packed above the front panel number. For example, gain
                        ' index 2 on channel 1 gives 2 * 256 + 1 = 513, sent as "slist 0 513" when
                        ' it is the first entry.
                        slistval = (slistval << 8) + chan.Number
                        Dim str As String = "slist " & CStr(listentry) & " " & CStr(slistval) & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(str), 0, Len(str))
                        listentry = listentry + 1
                        System.Threading.Thread.Sleep(100)
                        ' Added this statement to clean out any buffer data
                        If _Connection.Available > 0 Then
                            Dim junk(0 To _Connection.Available) As Byte
                            _Connection.Read(junk, 0, _Connection.Available)
                        End If
                        nphysical += 1
                    End If
                ElseIf TypeOf (chan) Is DI155DigitalIn Then
                    If chan.Enabled Then
                        ' Add the digital channel since it was enabled
                        _scanList.Add(chan)
                        ' Set the entry to the front panel id for the digital input channel
                        Dim str As String = "slist " & CStr(listentry) & " " & CStr(chan.Number) & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(str), 0, Len(str))
                        listentry = listentry + 1
                        System.Threading.Thread.Sleep(100)
                        ' Added this statement to clean out any buffer data
                        If _Connection.Available > 0 Then
                            Dim junk(0 To _Connection.Available) As Byte
                            _Connection.Read(junk, 0, _Connection.Available)
                        End If
                        nphysical += 1
                    End If
                ElseIf TypeOf (chan) Is DI155FrequencyIn Then
                    If chan.Enabled Then
                        ' Set up the _scanList for frequency channels
                        _scanList.Add(chan)
                        ' Set the entry to the gain and front panel id for the frequency input channel
                        slistval = CType(chan, DI155FrequencyIn)._gainIndex
                        ' Frequency entries pack the gain index above the front panel number, the
                        ' same way as analog ones.
                        slistval = (slistval << 8) + chan.Number
                        ' Frequency In channel number is 9, Analog Voltage channels are numbered 0 to 3
                        Dim str As String = "slist " & CStr(listentry) & " " & CStr(slistval) & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(str), 0, Len(str))
                        listentry = listentry + 1
                        System.Threading.Thread.Sleep(100)
                        ' Added this statement to clean out any buffer data
                        If _Connection.Available > 0 Then
                            Dim junk(0 To _Connection.Available) As Byte
                            _Connection.Read(junk, 0, _Connection.Available)
                        End If
                        nphysical += 1
                    End If
                ElseIf TypeOf (chan) Is DI155CounterIn Then
                    If chan.Enabled Then
                        ' Add the counter channel since it was enabled
                        _scanList.Add(chan)
                        ' Set the entry to the front panel id for the counter input channel
                        Dim str As String = "slist " & CStr(listentry) & " " & CStr(chan.Number) & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(str), 0, Len(str))
                        listentry = listentry + 1
                        System.Threading.Thread.Sleep(100)
                        ' Added this statement to clean out any buffer data
                        If _Connection.Available > 0 Then
                            Dim junk(0 To _Connection.Available) As Byte
                            _Connection.Read(junk, 0, _Connection.Available)
                        End If
                        nphysical += 1
                    End If
                End If
            Next
            Return _scanList.Count
        End Function

        Private Function ProcessAscData() As Integer
            Return _availableScans
        End Function

        ' This function processes binary data.
        ' Errors are caught and reported as -1.
        Private Function ProcessBinaryData() As Integer
            ' Define a common event argument to raise events
            Dim eNewdata As New NewDataEventArgs()
            Dim eGap As New GapEventArgs()
            If (_channelsEnabled <= 0) Then Return 0
            ' Before we can do anything we have to wait for new bytes to arrive
            ' Determine how many bytes can be read from the instrument port
            Dim i As Integer
            Dim newBytes As Integer ' the number of samples to read
            Dim newscans As Integer ' the number of scans to read
            Dim sample As Integer
            ' Each sample is two bytes, and only whole scans are read. For example, 2 channels
            ' with 37 bytes waiting gives 9 scans, 18 samples and a 36-byte read, leaving 1 byte
            ' for the next call.
            newscans = _Connection.Available \ (2 * _channelsEnabled)

            ' newBytes counts samples, not bytes. The read below is twice this, and the same count
            ' is returned.
            newBytes = newscans * _channelsEnabled

            Dim writeIndex As Integer
            writeIndex = _headIndex
            sample = 0

            Try
                ' If we have one or more new bytes available
                ' then process the bytes.
                If newscans >= 1 Then
                    ' Begin locking the data buffer for this operation
                    SyncLock _DataBuffer.SyncRoot()
                        ' Read bytes into the byte array
                        ' The serial port is configured so that it will block if
                        ' more input data is not yet available from the com port.
                        Dim nextbytes(0 To (2 * newBytes) - 1) As Byte
                        _Connection.Read(nextbytes, 0, 2 * newBytes)
                        ' Process each byte of the index
                        For i = 0 To (newBytes - 1) * 2 Step 2
                            ' A scan starts where writeIndex is a multiple of _channelsEnabled. If bit 0
                            ' of the first byte of a scan is set, Gap is raised with the
                            ' interleaved buffer position. Gap handlers run inside the SyncLock,
                            ' so they must not wait on a thread that needs this lock.
                            If ((writeIndex Mod _channelsEnabled = 0) AndAlso ((nextbytes(i) Mod 2) = 1)) Then
                                eGap.Position = writeIndex
                                RaiseEvent Gap(Me, eGap)
                            End If
                            ' _scanList(writeIndex Mod _channelsEnabled) names the right channel only if
                            ' the stream starts at scan-list entry 0 and the write position stays
                            ' a multiple of _channelsEnabled. The buffer length is a multiple of
                            ' _channelsEnabled, so wrapping keeps that alignment.
                            sample = _scanList(writeIndex Mod _channelsEnabled).Number()
                            ' If we are pointing to an analog channel
                            ' the channel points are translated from actual
                            ' physical channels
                            If sample > 7 Then
                                sample = sample - 4
                            End If
                            If TypeOf _Channels(sample) Is DI155AnalogVoltageIn Then
                                ' Bit 0 of both bytes is masked off before the bytes are combined,
                                ' so it never reaches the stored value.
                                _DataBuffer(writeIndex) = CType(((((nextbytes(i + 1) And 254) << 6) Or ((nextbytes(i) And 254) >> 1)) - 8192), Short)
                                ' Per-channel buffers are indexed by scan number, writeIndex \
                                ' _channelsEnabled, and the channel head is left one past the scan
                                ' just written.
                                CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._headIndex = ((writeIndex \ _channelsEnabled) + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                ' When the channel head reaches its tail, the tail is pushed one
                                ' place ahead, dropping the oldest sample.
                                If CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._tailIndex = CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._headIndex Then
                                    CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._tailIndex += 1
                                    If CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._tailIndex = 0
                                    End If
                                End If
                                writeIndex = writeIndex + 1
                                ' The interleaved buffer wraps here. _currentWrapCount lets
                                ' CalculateAvailableScans tell a full buffer from an empty one
                                ' when head and tail are equal.
                                If writeIndex >= _DataBuffer.Length Then
                                    writeIndex = 0
                                    _currentWrapCount = _currentWrapCount + 1
                                End If
                                CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(sample), Pribero.Channels.DI155AnalogVoltageIn)._headIndex = 0, 1, 0)
                            ElseIf TypeOf _Channels(sample) Is DI155DigitalIn Then
                                ' If we are pointing to a digital channel
                                _DataBuffer(writeIndex) = CType(((nextbytes(i + 1) And 30) Or ((nextbytes(i) And 128) >> 7)), Short)
                                CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._headIndex = ((writeIndex \ _channelsEnabled) + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                If CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._tailIndex = CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._headIndex Then
                                    CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._tailIndex += 1
                                    If CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._tailIndex = 0
                                    End If
                                End If
                                writeIndex = writeIndex + 1
                                If writeIndex >= _DataBuffer.Length Then
                                    writeIndex = 0
                                    _currentWrapCount = _currentWrapCount + 1
                                End If
                                CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(sample), Pribero.Channels.DI155DigitalIn)._headIndex = 0, 1, 0)
                            ElseIf TypeOf _Channels(sample) Is DI155CounterIn Then
                                _DataBuffer(writeIndex) = CType(((nextbytes(i + 1) And 254) << 6) Or (CByte((nextbytes(i) >> 1)) And 127), Short)
                                CType(_Channels(sample), DI155CounterIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                CType(_Channels(sample), DI155CounterIn)._headIndex = ((writeIndex \ _channelsEnabled) + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                If CType(_Channels(sample), DI155CounterIn)._tailIndex = CType(_Channels(sample), DI155CounterIn)._headIndex Then
                                    CType(_Channels(sample), DI155CounterIn)._tailIndex += 1
                                    If CType(_Channels(sample), DI155CounterIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(sample), DI155CounterIn)._tailIndex = 0
                                    End If
                                End If
                                writeIndex = writeIndex + 1
                                If writeIndex >= _DataBuffer.Length Then
                                    writeIndex = 0
                                    _currentWrapCount = _currentWrapCount + 1
                                End If
                                CType(_Channels(sample), DI155CounterIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(sample), DI155CounterIn)._headIndex = 0, 1, 0)
                            ElseIf TypeOf _Channels(sample) Is DI155FrequencyIn Then
                                _DataBuffer(writeIndex) = CType(((nextbytes(i + 1) And 254) << 6) Or (CByte((nextbytes(i) >> 1)) And 127), Short)
                                CType(_Channels(sample), DI155FrequencyIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                CType(_Channels(sample), DI155FrequencyIn)._headIndex = ((writeIndex \ _channelsEnabled) + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                If CType(_Channels(sample), DI155FrequencyIn)._tailIndex = CType(_Channels(sample), DI155FrequencyIn)._headIndex Then
                                    CType(_Channels(sample), DI155FrequencyIn)._tailIndex += 1
                                    If CType(_Channels(sample), DI155FrequencyIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(sample), DI155FrequencyIn)._tailIndex = 0
                                    End If
                                End If
                                writeIndex = writeIndex + 1
                                If writeIndex >= _DataBuffer.Length Then
                                    writeIndex = 0
                                    _currentWrapCount = _currentWrapCount + 1
                                End If
                                CType(_Channels(sample), DI155FrequencyIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(sample), DI155FrequencyIn)._headIndex = 0, 1, 0)
                            End If
                        Next
                        _headIndex = writeIndex

                        ' When the writer has reached the reader's position, the interleaved tail
                        ' is pushed one scan ahead, so the oldest data is overwritten.
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex = _interleavedTailIndex + _channelsEnabled
                            If _interleavedTailIndex >= _DataBuffer.Length Then
                                _interleavedTailIndex = 0
                            End If
                        End If
                    End SyncLock
                    ' Calculate the available scans.
                    _availableScans = CalculateAvailableScans()
                    ' Notify that we have additional data available
                    ' But only if the number of available scans is larger
                    ' than the NewDataMin property.

                    ' Notify the triggered events
                    If _availableScans >= _newDataMinimum Then
                        ' NewData is raised on the thread that delivered the connection's NewData
                        ' event, after the lock is released. With NewDataMinimum at 0 it fires for
                        ' every decoded batch.
                        eNewdata.ChannelsEnabled = _channelsEnabled
                        eNewdata.Scans = _availableScans
                        RaiseEvent NewData(Me, eNewdata)
                    End If
                    Return newBytes
                Else
                    Return 0
                End If

            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Returns the number of scans the reader can take. With the same wrap count this is the
        ''' distance from tail to head. With the reader more than one wrap behind it is the full
        ''' 1,000,000. Returns -1 if the reader's wrap count is ahead of the writer's or
        ''' _channelsEnabled is negative.
        ''' </summary>
        Private Function CalculateAvailableScans() As Integer
            Dim tailWrapCount As Integer
            If _channelsEnabled = 0 Then Return 0
            If _channelsEnabled < 0 Then Return -1
            tailWrapCount = _previousWrapCount
            If tailWrapCount = _currentWrapCount Then
                Return ((_headIndex - _interleavedTailIndex) \ _channelsEnabled)
            Else
                If (tailWrapCount < _currentWrapCount - 1) Then
                    Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                Else
                    If (tailWrapCount < _currentWrapCount) Then
                        If (_headIndex >= _interleavedTailIndex) Then
                            Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                        Else
                            ' One wrap behind with the head short of the tail. For example, 2
                            ' channels, tail 1,999,980 and head 20 give 1,000,000 - 999,980 = 20
                            ' scans: 10 before the end and 10 after the start.
                            Return (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - (_interleavedTailIndex - _headIndex) \ _channelsEnabled)
                        End If
                    Else
                        Return -1
                    End If
                End If
            End If
        End Function

        Private Function CalculateCalConstants(scanList As List(Of IChannel)) As Integer
            Dim nActualEntries As Integer = 0
            For Each chan In scanList
                ' Assign the constants for analog channels
                If GetType(IAnalogVoltage).IsAssignableFrom(chan.GetType) Then
                    Dim inpMax, inpMin, inpSlope As Double

                    inpMax = CType(chan, DI155AnalogVoltageIn).InputRange.Maximum
                    inpMin = CType(chan, DI155AnalogVoltageIn).InputRange.Minimum
                    ' The analog slope spreads the input range over 16384 counts. For example, -10
                    ' to 10 V gives 20 / 16384, about 0.00122 V per count.
                    inpSlope = (inpMax - inpMin) / (16384.0)

                    CType(chan, DI155AnalogVoltageIn)._slope = inpSlope
                End If

                ' Assign the constants for frequency channels
                If GetType(IFrequency).IsAssignableFrom(chan.GetType) Then
                    Dim inpMax, inpMin, inpSlope As Double

                    inpMax = CType(chan, DI155FrequencyIn).FrequencyRange.Maximum
                    inpMin = CType(chan, DI155FrequencyIn).FrequencyRange.Minimum
                    ' The frequency slope uses only the maximum. For example, 10000 Hz gives about
                    ' 0.61 Hz per count.
                    inpSlope = inpMax / (16384.0)

                    CType(chan, DI155FrequencyIn)._slope = inpSlope
                End If
            Next
            Return nActualEntries
        End Function

        ''' <summary>
        ''' Talks to the serial port directly, so it must run before binary mode. It waits until 18
        ''' bytes arrive, and throws, failing Connect, when they have not within 1,000 ms. A reply that
        ''' cannot be cut gives an empty string.
        ''' </summary>
        Private Function GetSerialNumber() As String
            ' Stale input is discarded so the search below starts from this query's reply.
            _Connection._SerialPort.DiscardInBuffer()
            _Connection._SerialPort.Write("info 6" & vbCr)
            Dim s As New Stopwatch
            s.Start()
            While _Connection._SerialPort.BytesToRead < 18
                If s.ElapsedMilliseconds >= 1000 Then Throw New TimeoutException()
                Threading.Thread.Sleep(10)
            End While
            s.Stop()
            Dim response As String = _Connection._SerialPort.ReadExisting
            Dim serialNumber As String
            If (Len(response) >= 18) Then
                Dim index As Integer
                Try
                    index = response.IndexOf("info 6")
                    ' Skips the 6-character echo "info 6" and one separator, then takes 8
                    ' characters.
                    serialNumber = response.Substring(index + 7, 8)
                Catch ex As Exception
                    serialNumber = ""
                End Try
            Else
                serialNumber = ""
            End If
            Return serialNumber
        End Function
    End Class
End Namespace
