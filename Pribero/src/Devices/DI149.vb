Imports System.Collections.Generic
Imports Pribero.Channels
Imports Pribero.Connections
Namespace Devices
    ''' <summary>
    ''' Provides functions to aquire data from DI-149
    ''' </summary>
    Public Class DI149
        Implements Pribero.Devices.IDevice

#Region " Constants "
        Friend Const ModelName As String = "DI-149"
#End Region

#Region " Internal data "
        ''' <summary>Array of channel parameter objects. One per channel on the device. 
        '''          Not to be confused with scan list, which is a transient list built on Module startup.
        ''' </summary>
        Private _Channels(11) As IChannel
        Private _SampleRate As Double
        Private _Description As String
        Private _Running As Boolean
        Public WithEvents _Connection As Pribero.Connections.UsbConnection
        ''' <summary>command buffer shared between functions on the main thread</summary>
        Friend _commandBuffer As Byte()
        Private _acquiring As Boolean = False
        ''' <summary>Array of binary data as read from device</summary>
        Private _DataBuffer As Short()
        ''' <summary>Number of channels enabled in the current configuration</summary>
        Friend _channelsEnabled As Integer = 0
        ''' <summary>Used for counter and frequency channel calculations</summary>
        Private _channelCounter As Integer = 0
        ''' <summary>Index where elements are added to the data buffer</summary>
        Private _headIndex As Integer = 0
        ''' <summary>
        ''' GetInterleavedData reads _DataBuffer from this position; it is a value index, not a scan
        ''' index.
        ''' </summary>
        Friend _interleavedTailIndex As Integer = 0
        ''' <summary>Number of times the buffer has been written and indexed to zero</summary>
        Private _currentWrapCount As Integer = 0
        ''' <summary>Number of times the buffer was wrapped at the head index at the previous read, offset by -1</summary>
        Private _previousWrapCount As Integer = 0
        Private _availableScans As Integer = 0
        ''' <summary>
        ''' The threshold, in scans, for raising NewData.
        ''' </summary>
        Private _newDataMinimum As Integer = 0
        Private _scanList As List(Of IChannel)
        Private _gainList As Double()
        Private _offsetList As Double()
        Private _dataQueue As Queue
        ''' <summary>Stores partial packets of ascii strings between receive intervals</summary>
        Private _asciData As String = ""
        ''' <summary>Definition of new data event</summary>
        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        ''' <summary>Definition of gap event</summary>
        Public Event Gap As GapEventHandler Implements IDevice.Gap

#End Region

#Region " Constructors "
        ''' <summary>
        ''' DI149 default constructor
        ''' </summary>
        Public Sub New()

            ' Each channel's array index must equal its _Number, because ProcessBinaryData looks
            ' channels up by Number in _Channels.
            Connection = New Pribero.Connections.UsbConnection(GetType(DI149))
            _scanList = New List(Of IChannel)
            ' Redimension (clear) the channel list
            System.Array.Clear(_Channels, 0, _Channels.Count)
            '' Add channels to the channel array in order by channel number and initialize changeable properties
            ' AI0
            Dim AI0 As New DI149AnalogVoltageIn(Me)
            AI0._Number = 0
            _Channels(0) = AI0
            ' AI1
            Dim AI1 As New DI149AnalogVoltageIn(Me)
            AI1._Number = 1
            _Channels(1) = AI1
            ' AI2
            Dim AI2 As New DI149AnalogVoltageIn(Me)
            AI2._Number = 2
            _Channels(2) = AI2
            ' AI3
            Dim AI3 As New DI149AnalogVoltageIn(Me)
            AI3._Number = 3
            _Channels(3) = AI3
            ' AI4
            Dim AI4 As New DI149AnalogVoltageIn(Me)
            AI4._Number = 4
            _Channels(4) = AI4
            ' AI5
            Dim AI5 As New DI149AnalogVoltageIn(Me)
            AI5._Number = 5
            _Channels(5) = AI5
            ' AI6
            Dim AI6 As New DI149AnalogVoltageIn(Me)
            AI6._Number = 6
            _Channels(6) = AI6
            ' AI7
            Dim AI7 As New DI149AnalogVoltageIn(Me)
            AI7._Number = 7
            _Channels(7) = AI7
            ' DI0-2
            Dim DI0_2 As New DI149DigitalIn(Me)
            DI0_2._Number = 8
            _Channels(8) = DI0_2
            'FI
            Dim FI As New DI149FrequencyIn(Me)
            FI._Number = 9
            _Channels(9) = FI
            'CI
            Dim CI As New DI149CounterIn(Me)
            CI._Number = 10
            _Channels(10) = CI
            'DO14-16
            Dim DO14_16 As New DI149DigitalOut(Me)
            DO14_16._Number = 11
            _Channels(11) = DO14_16

            ' Initialize properties
            _SampleRate = 100
            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0

        End Sub

#End Region

#Region " Properties "
        Public ReadOnly Property Channels As Generic.List(Of IChannel) Implements IDevice.Channels
            Get
                ' A new list is returned on each call, so adding or removing entries leaves the
                ' device's channel set unchanged. The channel objects themselves are shared.
                Channels = New List(Of IChannel)(_Channels)
            End Get
        End Property

        Public ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
            Get
                IsRunning = _Running
            End Get
        End Property

        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Connection = _Connection
            End Get
            Set(value As IConnection)
                _Connection = value
                ' Add the NewData handlers after the connection has been created in this module
                AddHandler _Connection.NewData, AddressOf OnNewData

            End Set
        End Property
        ''' <summary>
        ''' if <see>_newDataMinimum</see> will be called after buffer have be filled beyond this amount
        ''' </summary>
        ''' <value>Scans required to be available to invoke new data event</value>
        ''' <returns>Number of availble scans</returns>
        Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
            Get
                NewDataMinimum = _newDataMinimum
            End Get
            Set(value As Integer)
                _newDataMinimum = value
            End Set
        End Property

        Public ReadOnly Property NumberOfScansAvailable As Integer
            Get
                NumberOfScansAvailable = CalculateAvailableScans()
            End Get
        End Property
#End Region

#Region " Public functions and subs "
        Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As Type) As Boolean Implements IDevice.ChangeChannelType
            Throw New NotImplementedException()
        End Function
        ''' <summary>
        ''' Connects to the device
        ''' </summary>
        ''' <returns>Result of connect calling routine</returns>
        Public Function Connect() As StartResultCode
            Dim response As StartResultCode
            Try
                ' Connect to the device
                _Connection.Connect()
                ' The serial number is read before IsConnected is checked. Any exception here,
                ' including one from a failed connect, returns GeneralFailure.
                _Connection._SerialNumber = GetSerialNumber()
                ' Check for success
                If _Connection.IsConnected Then
                    response = StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
            Connect = response

        End Function
        ''' <summary>
        ''' Disconnects from the device
        ''' </summary>
        ''' <returns>Result of disconnect calling routine</returns>
        Public Function DisConnect() As StartResultCode
            Dim response As StartResultCode
            Try
                ' Disconnect from the device
                _Connection.Disconnect()
                ' Check for success
                If Not _Connection.IsConnected Then
                    response = StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
            DisConnect = response
        End Function
        ''' <summary>
        ''' Does the steps needed to start scanning the device. Currently only bin mode.
        ''' </summary>
        ''' <returns>Returns true if scan started</returns>
        Public Function Start() As StartResultCode Implements IDevice.Start
            Dim EndScanList As Boolean = False
            Dim asciiString As String
            Dim asciiData As String
            Dim sw As Stopwatch
            Dim readBuffer As Byte()
            Dim sampleRate As Double

            _headIndex = 0
            ' Set the global counters to zero
            _InterleavedTailIndex = 0
            _availableScans = 0
            _PreviousWrapCount = 0
            _CurrentWrapCount = 0
            _asciData = ""
            ' For new conversion start
            ResetChannels()
            ' This also recounts enabled channels into _channelsEnabled, which the scan-list step
            ' below may replace.
            sampleRate = DeriveSampleRate(_SampleRate)
            ' Make sure device is connected
            If Not _Connection.IsConnected Then
                ' not connected, establish a device connection
                _Connection.Connect()
            End If

            ' Determine last scan item
            Dim lastScan As Integer = SetUpScanList()
            ' If no input channel is in the scan list, the count from DeriveChannelCounter is kept
            ' and sizes the buffer. That count also includes an enabled digital output.
            If lastScan > 0 Then
                _channelsEnabled = lastScan
            End If
            ' Set new scanlist
            _channelCounter = CInt(750000 / Me.Channels(0).SampleRate)
            Dim myBuffer As String = "srate " & _channelCounter & vbCr
            Dim buffer() As Byte = System.Text.Encoding.ASCII.GetBytes(myBuffer)
            ' Write the sample rate
            _Connection.Write(buffer, 0, Len(myBuffer))
            ' The wait lets the device's reply arrive so it is drained below, instead of reaching
            ' the binary decoder or the start-echo match.
            System.Threading.Thread.Sleep(100)
            ' Clear any left over text
            If _Connection.Available > 0 Then
                Dim temp As Integer = _Connection.Available
                Dim tempBuffer(temp - 1) As Byte
                _Connection.Read(tempBuffer, 0, temp)
                Dim textRead As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If
            ' Initialize data buffer size based on new lastscan value
            lastScan = _channelsEnabled * Connections.Constants.DEFAULT_DATA_BUFFER_SIZE ' Hardcoded for DI-149
            ' The buffer holds 1,000,000 scans of _channelsEnabled values each, e.g. 3 channels
            ' give 3,000,000 Shorts. GetInterleavedData and CalculateAvailableScans hard-code the
            ' same 1,000,000, so all three must change together.
            ReDim _DataBuffer(lastScan - 1)
            System.Threading.Thread.Sleep(100)
            'Retrieve and set scan program's gain and offset constants
            lastScan = CalculateCalConstants(_scanList)
            ' Clear any left over text from query lines
            If _Connection.Available > 0 Then
                Dim temp As Integer = _Connection.Available
                Dim tempBuffer(temp - 1) As Byte
                _Connection.Read(tempBuffer, 0, temp)
                Dim textRead As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If
            ' Set binary mode
            myBuffer = "bin" + vbCr
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(myBuffer), 0, Len(myBuffer))
            System.Threading.Thread.Sleep(100)
            If _Connection.Available > 0 Then
                Dim temp As Integer = _Connection.Available
                Dim tempBuffer(temp - 1) As Byte
                _Connection.Read(tempBuffer, 0, temp)
                Dim textRead As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If

            ' No data copied yet
            _headIndex = 0
            _InterleavedTailIndex = 0
            _CurrentWrapCount = 0
            _availableScans = 0

            ' Send start command to devie, do not read this
            asciiString = "start" + vbCr
            ' Counters were zeroed just above, so the first streamed value lands at index 0 of
            ' pass 0. The device echoes this command before streaming.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(asciiString), 0, Len(asciiString))
            ' Initialize buffers
            ReDim readBuffer(0)
            asciiData = ""
            ' Start the stopwatch
            sw = New Stopwatch()
            sw.Start()

            ' Look for the start command to echo back
            While Not EndScanList
                ' Loops until the full "start" echo is matched. Bytes are read one at a time, so
                ' nothing after the echo is consumed here.
                System.Threading.Thread.Sleep(5)
                If sw.ElapsedMilliseconds >= 1000 Then Return StartResultCode.GeneralFailure
                'Stop reading when the EndScanList string is received
                If _Connection.Available > 0 Then
                    _Connection.Read(readBuffer, 0, 1)
                    asciiData = asciiData & System.Text.Encoding.ASCII.GetString(readBuffer)
                    ' Check for termination string
                    If asciiData = asciiString Then
                        ' The streaming flags are set only after this point. OnNewData decodes
                        ' nothing while _acquiring is False, so the echo is never taken for
                        ' samples.
                        EndScanList = True
                    End If
                    ' Check for garbage at beginning of return string
                    For intItr As Integer = 0 To Len(asciiData) - 1
                        ' If the text so far stops matching the front of the echo, it is
                        ' discarded, which skips leftover text ahead of the echo.
                        If asciiData.Substring(0) <> asciiString.Substring(0, Len(asciiData)) Then
                            asciiData = ""
                        End If
                    Next
                End If
            End While
            ' Set the global acquisition flags
            _acquiring = True
            _Running = True

            Start = StartResultCode.Success
        End Function
        ''' <summary>
        ''' Stops the device from scanning
        ''' </summary>
        Public Sub [Stop]() Implements IDevice.Stop
            ' Set the global acquisition flag stop acquisition
            _acquiring = False
            _Running = False
            ' Send stop command to the DAQ
            Dim myBuffer As String = "S0" + vbCr
            ' The flag was cleared before this stop command, so NewData events that arrive while
            ' the device winds down decode nothing.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(myBuffer), 0, Len(myBuffer))
            ' Waits for trailing output, then drains it so it is not left for the next Start.
            System.Threading.Thread.Sleep(100)
            ' Clear any left over text before returning control
            If _Connection.Available > 0 Then
                Dim temp As Integer = _Connection.Available
                Dim tempBuffer(temp) As Byte
                _Connection.Read(tempBuffer, 0, temp)
            End If
        End Sub

        ''' <summary>
        ''' Blocks until scans whole scans are copied into buffer from offset, so buffer needs room
        ''' for offset + scans × _channelsEnabled elements. While nothing is available it sleeps 50
        ''' ms and pumps Windows messages between checks. It returns scans × _channelsEnabled, or −1
        ''' if any step throws, including an element type that Array.Copy cannot convert from Short.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(buffer() As T, offset As Integer, scans As Integer) As Integer _
            Implements IDevice.GetInterleavedData
            Dim totalScansCopied As Integer
            Dim channelsToCopy As Integer
            Dim availableScans As Integer
            Dim scansToCopy As Integer
            Dim localIndexOffset As Integer
            Dim localtailIndex As Integer
            Dim buffIndex As Integer

            Try
                totalScansCopied = 0
                availableScans = scans
                channelsToCopy = 0
                scansToCopy = 0
                buffIndex = offset
                While availableScans > 0
                    ' Estimate how many scans are available to read without data loss
                    SyncLock _DataBuffer.SyncRoot
                        ' A result of 0 or −1 both mean wait. A result of 1,000,000 after lost
                        ' data still copies no more than the remaining request.
                        scansToCopy = CalculateAvailableScans()
                    End SyncLock
                    ' If this saved value is less than requested, total scans to copy is equal to this new value
                    If scansToCopy <= 0 Then
                        System.Threading.Thread.Sleep(50)
                        System.Windows.Forms.Application.DoEvents()
                        localtailIndex = 0
                    Else
                        ' Data available, copy this data and interleave it into the buffer using the buffIndex to load data into the buffer array
                        SyncLock _DataBuffer.SyncRoot

                            ' Calculate any remaining data to get to get after this read
                            If scansToCopy > availableScans Then
                                channelsToCopy = availableScans
                            Else
                                channelsToCopy = scansToCopy
                            End If
                            ' Copy data, work carefully with interleave wrapping offsets and check for buffer wraps
                            ' Case 1: tail close to the end of the data buffer when wrap occus
                            If _interleavedTailIndex + channelsToCopy * _channelsEnabled > Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled Then
                                ' Split copy example: with 2 channels (buffer 2,000,000), tail
                                ' 1,999,996 and 5 scans = 10 values, 4 values come from the end
                                ' and 6 from the start.
                                localIndexOffset = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled - _interleavedTailIndex
                                System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, buffIndex, localIndexOffset)
                                buffIndex += localIndexOffset
                                System.Array.Copy(_DataBuffer, 0, buffer, buffIndex, channelsToCopy * _channelsEnabled - localIndexOffset)
                                ' The tail restarts just after the wrapped part, on the head's
                                ' pass.
                                _interleavedTailIndex = channelsToCopy * _channelsEnabled - localIndexOffset
                                ' We have copied past the wrap, update active wrap count to match current head wrap
                                _previousWrapCount = _currentWrapCount
                                buffIndex += (channelsToCopy * _channelsEnabled) - localIndexOffset
                            Else


                                ' Case 2: tail at the wrap, then advance to the next channel to copy, account for new wrap
                                If _interleavedTailIndex + channelsToCopy * _channelsEnabled = Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled Then
                                    System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, buffIndex, channelsToCopy * _channelsEnabled)
                                    ' The copy ended exactly at the end of the buffer, so the tail
                                    ' restarts at 0 on the head's pass.
                                    _interleavedTailIndex = 0
                                    ' We have copied past the wrap, update active wrap count to match current head wrap
                                    _previousWrapCount = _currentWrapCount
                                    buffIndex += channelsToCopy * _channelsEnabled
                                Else
                                    ' Case 3: data well before the wrap
                                    System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, buffIndex, channelsToCopy * _channelsEnabled)
                                    _interleavedTailIndex += channelsToCopy * _channelsEnabled
                                    buffIndex += channelsToCopy * _channelsEnabled
                                    ' Look to see if active counter has gotten out of sink
                                    If _previousWrapCount + 1 < _currentWrapCount Then
                                        ' Head and tail are in syncronization
                                        If _headIndex > _interleavedTailIndex Then
                                            'Set the local active tail counter and the global tail counter to 1 plus the head counter
                                            _previousWrapCount = _currentWrapCount
                                        Else 'tail index >= head index, (in sinc, but current tail is 1 greater than head)
                                            _previousWrapCount = _currentWrapCount - 1
                                        End If
                                    End If

                                End If

                            End If
                            ' Copy finished, update the counters
                            availableScans -= channelsToCopy
                            channelsToCopy = 0
                        End SyncLock
                    End If
                End While


                ' Reports values written, which is the requested scans times _channelsEnabled.
                localIndexOffset = scans * _channelsEnabled
                Return localIndexOffset
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Returns or sets I/O connection descriptor
        ''' </summary>
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property
#End Region

#Region " IDevice event handlers "
        ''' <summary>
        ''' Handles the OnNewData event from the device
        ''' </summary>
        Protected Overridable Sub OnNewData(sender As Object, e As EventArgs)
            ' If still acquiring new data should be read from the device
            If _acquiring Then
                ' Bytes that arrive while not acquiring stay in the connection until Start or Stop
                ' drains them.
                Dim temp As Integer = ProcessBinaryData()
                Return
            End If
        End Sub
        ''' <summary>
        ''' Handles the OnGap event from the device
        ''' </summary>
        Protected Overridable Sub OnGap(sender As Object, e As EventArgs)
            ' Fire the event and return the response to the caller
            RaiseEvent Gap(Me, e)
            Return
        End Sub

#End Region
#Region " Private subs and functions"

        ''' <summary>
        ''' Derives the device sample rate based on the global sample rate property.
        ''' </summary>
        ''' <returns>Sample rate according to global property</returns>
        Private Function DeriveSampleRate(ByVal _SampleRate As Double) As Double
            ' Also sets _channelsEnabled as a side effect.
            _channelCounter = DeriveChannelCounter(_SampleRate)
            ' Take the quotient of 750000 to determine the actual sample rate used
            DeriveSampleRate = 750000 / _channelCounter
            Return DeriveSampleRate
        End Function
        ''' <summary>
        ''' Derives the number needed for the device initialization command based on the global sample rate property
        ''' </summary>
        ''' <returns>Number used to initilalize the device</returns>
        Private Function DeriveChannelCounter(ByVal _SampleRate As Double) As Integer
            ' Clear the global channels enabled member
            _channelsEnabled = 0
            Dim SampleRate As Integer = 0
            ' Counts every enabled entry, including the digital output, which SetUpScanList never
            ' adds.
            For Each channel In _Channels
                If channel.Enabled Then _channelsEnabled += 1
            Next
            ' Math.Round rounds halves to even. E.g. 100 per second gives 7500, and
            ' DeriveSampleRate reports 750000 / 7500 = 100; a rate of 7 gives 107143, an actual
            ' rate of about 6.99999.
            If (_channelsEnabled > 0) Then
                ' Derive the channel counter from the global sample rate
                _channelCounter = Math.Round(750000 / (_SampleRate))
            Else
                ' Nothing is 0 for Integer. DeriveSampleRate then divides by 0 in Double
                ' arithmetic and gets Infinity rather than an exception.
                _channelCounter = Nothing 'set channel counter to zero if no channels are enabled
            End If
            Return _channelCounter

        End Function
        ''' <summary>
        ''' Resets each input channel's ring pointers and counts. The digital output has none and is
        ''' skipped.
        ''' </summary>
        Private Function ResetChannels() As Integer
            Try
                ' Removes all of the scan items and ready the device for its next scan configuration
                _scanList.Clear()
                Dim currentIndex As Integer = 0
                ' Clear the channel globals and the channel counter
                For Each channel In _Channels
                    If TypeOf (channel) Is DI149AnalogVoltageIn Then
                        CType(channel, Pribero.Channels.DI149AnalogVoltageIn)._headIndex = 0
                        CType(channel, Pribero.Channels.DI149AnalogVoltageIn)._tailIndex = 0
                        CType(channel, Pribero.Channels.DI149AnalogVoltageIn)._currentWrapCount = 0
                        CType(channel, Pribero.Channels.DI149AnalogVoltageIn)._previousWrapCount = 0
                        CType(channel, Pribero.Channels.DI149AnalogVoltageIn)._Available = 0
                    ElseIf TypeOf (channel) Is DI149DigitalIn Then
                        CType(channel, Pribero.Channels.DI149DigitalIn)._headIndex = 0
                        CType(channel, Pribero.Channels.DI149DigitalIn)._tailIndex = 0
                        CType(channel, Pribero.Channels.DI149DigitalIn)._currentWrapCount = 0
                        CType(channel, Pribero.Channels.DI149DigitalIn)._previousWrapCount = 0
                        CType(channel, Pribero.Channels.DI149DigitalIn)._Available = 0
                    ElseIf TypeOf (channel) Is DI149FrequencyIn Then
                        CType(channel, Pribero.Channels.DI149FrequencyIn)._headIndex = 0
                        CType(channel, Pribero.Channels.DI149FrequencyIn)._tailIndex = 0
                        CType(channel, Pribero.Channels.DI149FrequencyIn)._currentWrapCount = 0
                        CType(channel, Pribero.Channels.DI149FrequencyIn)._previousWrapCount = 0
                        CType(channel, Pribero.Channels.DI149FrequencyIn)._Available = 0
                    ElseIf TypeOf (channel) Is DI149CounterIn Then
                        CType(channel, Pribero.Channels.DI149CounterIn)._headIndex = 0
                        CType(channel, Pribero.Channels.DI149CounterIn)._tailIndex = 0
                        CType(channel, Pribero.Channels.DI149CounterIn)._currentWrapCount = 0
                        CType(channel, Pribero.Channels.DI149CounterIn)._previousWrapCount = 0
                        CType(channel, Pribero.Channels.DI149CounterIn)._Available = 0
                    End If
                Next
                Return 0

            Catch ex As Exception
                Return -1
            End Try

        End Function
        Private Function SetUpScanList() As Integer
            ' Add the scan items to the scan list
            _scanList.Clear()
            Dim tempNum As Integer
            Dim lastScan As Integer = 0
            Dim currentScan As Integer = 0
            ' Scan order follows the channel array order, and scan position currentScan is how
            ' ProcessBinaryData maps each value back to its channel.
            For Each channel As IChannel In _Channels
                'Only do this for analog input that are enabled
                If TypeOf (channel) Is DI149AnalogVoltageIn Then
                    If channel.Enabled Then
                        _scanList.Add(channel)
                        ' Build the command string
                        Dim tempString As String = "slist " & currentScan & " " & channel.Number & vbCr
                        ' Write the commandString to the device
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(tempString), 0, Len(tempString))
                        currentScan += 1
                        System.Threading.Thread.Sleep(100)
                        ' Clear any left over text
                        If _Connection.Available > 0 Then
                            Dim tempBuffer(_Connection.Available) As Byte
                            _Connection.Read(tempBuffer, 0, _Connection.Available)
                            Dim textRead As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
                        End If
                        lastScan += 1
                    End If
                    'Only do this for digital input that are enabled
                ElseIf TypeOf (channel) Is DI149DigitalIn Then
                    If channel.Enabled Then
                        _scanList.Add(channel)
                        ' Build the command string
                        Dim tempString As String = "slist " & currentScan & " " & channel.Number & vbCr
                        ' Write the commandString to the device
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(tempString), 0, Len(tempString))
                        currentScan += 1
                        System.Threading.Thread.Sleep(100)
                        ' Clear any left over text
                        If _Connection.Available > 0 Then
                            Dim tempBuffer(_Connection.Available) As Byte
                            _Connection.Read(tempBuffer, 0, _Connection.Available)
                            Dim textRead As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
                        End If
                        lastScan += 1

                    End If
                ElseIf TypeOf (channel) Is DI149FrequencyIn Then
                    If channel.Enabled Then
                        _scanList.Add(channel)
                        ' Frequency entries carry the gain index above the low 8 bits, e.g. gain
                        ' index 2 on channel 9 sends (2 << 8) + 9 = 521.
                        tempNum = CType(channel, DI149FrequencyIn)._gainIndex
                        tempNum = ((tempNum << 8) + channel.Number)
                        ' Build the command string
                        Dim tempString As String = "slist " & currentScan & " " & tempNum & vbCr
                        currentScan += 1
                        ' Write the commandString to the device
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(tempString), 0, Len(tempString))
                        System.Threading.Thread.Sleep(100)
                        ' Clear any left over text
                        If _Connection.Available > 0 Then
                            Dim tempBuffer(_Connection.Available) As Byte
                            _Connection.Read(tempBuffer, 0, _Connection.Available)
                            Dim textRead As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
                        End If
                        lastScan += 1
                    End If
                ElseIf TypeOf (channel) Is DI149CounterIn Then
                    If channel.Enabled Then
                        _scanList.Add(channel)
                        ' Build the command string
                        Dim tempString As String = "slist " & currentScan & " " & channel.Number & vbCr
                        ' Write the commandString to the device
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(tempString), 0, Len(tempString))
                        currentScan += 1
                        System.Threading.Thread.Sleep(100)
                        ' Clear any left over text
                        If _Connection.Available > 0 Then
                            Dim tempBuffer(_Connection.Available) As Byte
                            _Connection.Read(tempBuffer, 0, _Connection.Available)
                            Dim textRead As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
                        End If
                        lastScan += 1
                    End If
                End If
            Next
            ' Returns the number of scanned channels, which Start uses as values per scan.
            Return _scanList.Count
        End Function

        Private Function ProcessAscData() As Integer
            ' Subroutine reads the ascii data that lists current acquisition data
            Dim asciTextData As String()
            Dim dataBuffer As Byte()
            Dim newDataArgs As New NewDataEventArgs
            Dim GapData As New GapEventArgs
            Dim numToRead As Integer = _Connection.Available
            ReDim dataBuffer(numToRead - 1)
            _Connection.Read(dataBuffer, 0, numToRead)
            ' Append new string to old string
            _asciData = _asciData + System.Text.Encoding.ASCII.GetString(dataBuffer)
            ' Split the incoming data into full and incomplete packets
            asciTextData = Split(_asciData, vbCr)
            Dim nextPacket As String
            ' Split always returns at least one element. The last element is the text after the
            ' final CR and is handled apart from the complete lines.
            Dim packetCount As Integer = asciTextData.Count - 1
            ' Test last packet then handle it separately
            If packetCount >= 0 Then
                Dim packetIndex As Integer
                For packetIndex = 0 To packetCount - 1
                    nextPacket = asciTextData(packetIndex)
                    ' Only lines starting with "sc" are queued, with their first three characters
                    ' removed. Any other complete line raises Gap with its line index.
                    If Left(nextPacket, 2) = "sc" Then
                        ' Process this packet and add to data queue
                        nextPacket = nextPacket.Substring(3, Len(nextPacket) - 3)
                        _dataQueue.Enqueue(nextPacket)
                    Else
                        ' Invalud packet, raise gap
                        GapData.Position = packetIndex
                        RaiseEvent Gap(Me, GapData)
                    End If
                Next
                ' Test last packet separately to see if it is complete
                nextPacket = asciTextData(packetIndex)
                If Left(nextPacket, 2) = "sc" Then
                    If Right(nextPacket, 1) = vbCr Then
                        ' Process this packet and add to data queue
                        nextPacket = nextPacket.Substring(3, Len(nextPacket) - 3)
                        _dataQueue.Enqueue(nextPacket)
                    Else
                        ' Temporarily store partial packed, wait for next read to complete it 
                        _asciData = nextPacket
                    End If
                End If

                ' Update global count to returned value
                _availableScans = _dataQueue.Count
            End If

            ' With NewDataMinimum at 0, the event is raised even when the queue is empty.
            If _dataQueue.Count >= _newDataMinimum Then
                newDataArgs.ChannelsEnabled = _channelsEnabled
                newDataArgs.Scans = _availableScans
                RaiseEvent NewData(Me, newDataArgs)
            End If
            Return _availableScans

        End Function
        ''' <summary>
        ''' Process the incoming binary data as read from the serial port during an OnNewData event
        ''' </summary>
        ''' <returns>Number of values read from the device, 0 if no full scan is available, -1 on error</returns>
        Private Function ProcessBinaryData() As Integer
            Dim newDataArgs As New NewDataEventArgs
            Dim GapData As New GapEventArgs
            ' Check if number of channels is zero
            If _channelsEnabled <= 0 Then
                Return 0
            End If
            ' Claculate available scans
            Dim availableScans As Integer = _Connection.Available \ (2 * _channelsEnabled)
            ' Get number of channels to copy
            Dim maxNumberRead As Integer = availableScans * _channelsEnabled
            ' Calculate room left in buffer
            Dim numberToEnd As Integer = _DataBuffer.Count - _headIndex
            ' Setup loop variables
            Dim i As Integer = 0
            ' Writing resumes at the shared head. Reads are whole scans and the buffer length is a
            ' multiple of _channelsEnabled, so writeIndex Mod _channelsEnabled is the position
            ' within the scan and selects the matching scan-list entry.
            Dim writeIndex As Integer = _headIndex
            Dim channelNumber As Integer = 0
            Dim DeviceBuffer() As Byte
            ' Populate the buffer 
            Try
                ' Only whole scans of 2 bytes per channel are taken. E.g. 25 bytes with 3 channels
                ' give 4 scans, so 24 bytes are read and the last byte stays in the connection for
                ' the next event. With less than one scan buffered, nothing is read.
                If availableScans >= 1 Then
                    ' Access DataBuffer (global array) exclusively
                    SyncLock _DataBuffer.SyncRoot

                        ' Get the available data into DeviceBuffer to process 2 bytes per scan per channel
                        ReDim DeviceBuffer(maxNumberRead * 2 - 1)
                        _Connection.Read(DeviceBuffer, 0, maxNumberRead * 2)
                        ' i steps over the first byte of each 2-byte value, and DeviceBuffer(i +
                        ' 1) is its paired byte. E.g. 6 values run i = 0, 2, … 10.
                        For i = 0 To (maxNumberRead - 1) * 2 Step 2
                            ' Create a channel gap if not detected properly
                            If writeIndex Mod _channelsEnabled = 0 Then
                                ' Only the first value of each scan is checked. A set low bit on
                                ' its first byte raises Gap with the interleaved write position,
                                ' and the value is still stored.
                                If DeviceBuffer(i) Mod 2 = 1 Then
                                    GapData.Position = writeIndex
                                    RaiseEvent Gap(Me, GapData)
                                End If
                            End If
                            ' Determine the channel number of the next element in the scan array
                            channelNumber = _scanList(writeIndex Mod _channelsEnabled).Number
                            ' What channel type is the current channelNumber? This will give access to the members and properties of that channel type 
                            If TypeOf (_Channels(channelNumber)) Is Pribero.Channels.DI149AnalogVoltageIn Then
                                ' Combine the high byte shifted left by 4 with the low byte shifted right by 3 to align 12 bit data,
                                '   then subtract 2048 to convert the offset binary value to a signed integer value
                                _DataBuffer(writeIndex) = ((((DeviceBuffer(i + 1) And 254) << 4) Or ((DeviceBuffer(i) >> 3) And 31)) - 2048)
                                ' Copy binary value from scan array to the appropriate location in the channel type's buffer
                                CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                ' After copying the value into the channel's buffer, reset the channel's pointers and manage potential wrap situations 
                                ' Equate local head index to the current chanel index, which will wrap back to the origion of the channel's buffer
                                CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._headIndex = (writeIndex \ _channelsEnabled + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                ' If head index = tail index step advance the tail which brings resulting in tail following the head
                                If CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._tailIndex = CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._headIndex Then
                                    ' When the channel head reaches its tail, the tail is pushed
                                    ' one slot ahead, so the oldest value is overwritten rather
                                    ' than read again.
                                    CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._tailIndex += 1
                                    ' Reset the tail to the beginning of the buffer
                                    If CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._tailIndex = 0
                                    End If
                                End If
                                writeIndex += 1
                                ' Restart the head when the end of the global buffer is reached
                                If writeIndex >= _DataBuffer.Length Then
                                    ' Reset wrote index to zero to indicate head has wrapped-around
                                    writeIndex = 0
                                    ' Each pass of the head past the end bumps the shared wrap
                                    ' count. CalculateAvailableScans compares it with
                                    ' _previousWrapCount to tell a head one pass ahead from lost
                                    ' data. A channel takes the new count as its own head wraps.
                                    _currentWrapCount += 1
                                End If
                                CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(channelNumber), Pribero.Channels.DI149AnalogVoltageIn)._headIndex = 0, 1, 0)
                            ElseIf TypeOf (_Channels(channelNumber)) Is Pribero.Channels.DI149DigitalIn Then
                                ' DI149 8 bit digital inputs are not additive
                                _DataBuffer(writeIndex) = ((DeviceBuffer(i + 1) And 14) Or ((DeviceBuffer(i) And 128) >> 7))
                                ' writeIndex \ _channelsEnabled is the scan number within the
                                ' current pass. Each channel buffer therefore gets one value per
                                ' scan at the same index; e.g. value 7 with 3 channels goes to
                                ' scan 2.
                                CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                ' The channel head points one past the scan just written.
                                CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._headIndex = (writeIndex \ _channelsEnabled + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                ' If head index = tail index step advance the tail which brings resulting in tail following the head
                                If CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._tailIndex = CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._headIndex Then
                                    CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._tailIndex += 1
                                    If CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._tailIndex = 0
                                    End If
                                End If
                                writeIndex += 1
                                ' Restart the head when the end of the global buffer is reached
                                If writeIndex >= _DataBuffer.Length Then
                                    ' Reset wrote index to zero to indicate head has wrapped-around
                                    writeIndex = 0
                                    _currentWrapCount += 1
                                End If
                                CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(channelNumber), Pribero.Channels.DI149DigitalIn)._headIndex = 0, 1, 0)
                            ElseIf TypeOf (_Channels(channelNumber)) Is DI149CounterIn Then
                                ' This builds a 14-bit value: bits 1–7 of the second byte become
                                ' bits 7–13, and bits 1–7 of the first byte become bits 0–6. E.g.
                                ' second byte 3 and first byte 5 give 128 Or 2 = 130.
                                ' CalculateCalConstants scales frequency channels by 2^14 to
                                ' match.
                                _DataBuffer(writeIndex) = (((DeviceBuffer(i + 1) And 254) << 6) Or ((DeviceBuffer(i) >> 1) And 127))
                                CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                ' The channel head points one past the scan just written, back to 0 at the ring's end
                                CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._headIndex = (writeIndex \ _channelsEnabled + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                ' If head index = tail index step advance the tail which brings resulting in tail following the head
                                If CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._tailIndex = CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._headIndex Then
                                    CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._tailIndex += 1
                                    If CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._tailIndex = 0
                                    End If
                                End If
                                ' Increment the write index one element ahead
                                writeIndex += 1
                                ' Restart the head when the end of the global buffer is reached
                                If writeIndex >= _DataBuffer.Length Then
                                    ' Reset wrote index to zero to indicate head has wrapped-around
                                    writeIndex = 0
                                    _currentWrapCount += 1
                                End If
                                CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(channelNumber), Pribero.Channels.DI149CounterIn)._headIndex = 0, 1, 0)
                            ElseIf TypeOf (_Channels(channelNumber)) Is DI149FrequencyIn Then
                                _DataBuffer(writeIndex) = (((DeviceBuffer(i + 1) And 254) << 6) Or ((DeviceBuffer(i) >> 1) And 127))
                                CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._channelBuffer(writeIndex \ _channelsEnabled) = _DataBuffer(writeIndex)
                                ' The channel head points one past the scan just written, back to 0 at the ring's end
                                CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._headIndex = (writeIndex \ _channelsEnabled + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                ' If head index = tail index step advance the tail which brings resulting in tail following the head
                                If CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._tailIndex = CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._headIndex Then
                                    CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._tailIndex += 1
                                    If CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                        CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._tailIndex = 0
                                    End If
                                End If
                                ' Increment the write index one element ahead
                                writeIndex += 1
                                ' Restart the head when the end of the global buffer is reached
                                If writeIndex >= _DataBuffer.Length Then
                                    ' Reset wrote index to zero to indicate head has wrapped-around
                                    writeIndex = 0
                                    _currentWrapCount += 1
                                End If
                                CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._currentWrapCount = _currentWrapCount + If(writeIndex > 0 AndAlso CType(_Channels(channelNumber), Pribero.Channels.DI149FrequencyIn)._headIndex = 0, 1, 0)

                            Else
                                'unsupported channel type
                                Throw New NotImplementedException()
                            End If
                        Next
                        ' The head is committed only after the whole batch is written, still under
                        ' the lock that GetInterleavedData takes.
                        _headIndex = writeIndex
                        ' Make sure tail is keep up with wrapping of the head
                        If _headIndex = _InterleavedTailIndex Then
                            ' If the head lands on the interleaved tail, the tail moves one scan
                            ' ahead and wraps at the end of the buffer.
                            _InterleavedTailIndex += _channelsEnabled
                            If _InterleavedTailIndex >= _DataBuffer.Length Then
                                _InterleavedTailIndex = 0
                            End If
                        End If

                    End SyncLock
                    ' Scans are counted and NewData raised after the lock is released. With
                    ' NewDataMinimum at 0, every decoded batch raises NewData.
                    _availableScans = CalculateAvailableScans()
                    ' Raise the new data event only if scans exceeds minimum value
                    If _availableScans >= _newDataMinimum Then
                        newDataArgs.ChannelsEnabled = _channelsEnabled
                        newDataArgs.Scans = _availableScans
                        RaiseEvent NewData(Me, newDataArgs)
                    End If
                    ' The return value counts values decoded, not scans or bytes.
                    Return maxNumberRead
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Returns scans, not values, readable from the interleaved tail. When head and tail are on
        ''' the same pass it is (head − tail) \ channels; e.g. 3 channels, head 30 and tail 12 give
        ''' 6. When the head is one pass ahead it is 1,000,000 minus the gap back to the tail; e.g.
        ''' head 6 and tail 2,999,994 give 1,000,000 − 999,996 = 4. If the head is more than one
        ''' pass ahead, or one pass ahead and at or past the tail, the full 1,000,000 is reported.
        ''' It returns 0 when no channel is enabled, and −1 for a negative channel count or a tail
        ''' that is a pass ahead of the head.
        ''' </summary>
        Private Function CalculateAvailableScans() As Integer
            Dim tempScans As Integer
            If _channelsEnabled = 0 Then
                Return 0
            ElseIf _channelsEnabled < 0 Then
                Return -1
            Else
                ' All head, tail and wrap comparisons work on the global level first, determine offsets after
                Dim tailWrapCount As Integer
                tailWrapCount = _PreviousWrapCount
                If tailWrapCount = _currentWrapCount Then
                    ' Head and tail are on the same pass (same wrap count, compare offset 
                    tempScans = (_headIndex - _InterleavedTailIndex) \ _channelsEnabled
                    Return tempScans
                ElseIf tailWrapCount < _currentWrapCount - 1 Then
                    ' head is over one wrap ahead, data has been lost
                    Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                ElseIf tailWrapCount < _currentWrapCount Then 'tailWrap < headWrap
                    ' Head is one pass ahead of the tail, Get scans all the way to the end of the buffer plus scans to the  head offset
                    ' Handle case when the buffer was caught up before the data passed
                    If _headIndex >= _InterleavedTailIndex Then
                        Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                    Else
                        ' Do head to tail interleave conversion to scans while wrap has not caught up
                        Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - ((_InterleavedTailIndex - _headIndex) \ _channelsEnabled)
                    End If
                Else
                    ' Trap error other than wrap and gap calculations
                    Return -1
                End If
            End If

        End Function
        ''' <summary>
        ''' Calculates the gain and offset for analog and frequency input channels using the supplied scanList 
        ''' </summary>
        ''' <param name="scanList">Output of <see>DI149.SetupScanList()</see> contains ordered list of channels enabled during the current scan.</param>
        ''' <returns>The number of channels in the scan list</returns>
        ''' <remarks>
        ''' Input parameter is a list of objects of type <see>Channels.IChanel</see>, only members of classes <see>Channels.DI149AnalogVoltageIn</see>
        ''' or <see>Channels.DI149FrequencyIn</see> will be evaluated for constants.
        ''' </remarks>
        Private Function CalculateCalConstants(scanList As List(Of IChannel)) As Integer
            Dim response As Integer = 0
            ' Set the command string
            Dim commandString As String = "calrng" + vbCr
            Dim sw As New Stopwatch()
            '  Shadow the 500ms phyiscal timeout of the serial port with larger timeout here
            sw.Start()
            ' Waits up to 1,000 ms for at least 89 bytes, or gives up after 200 ms if none has
            ' arrived. Nothing is read here; Start drains the bytes afterwards.
            While _Connection._SerialPort.BytesToRead < 89
                If sw.ElapsedMilliseconds >= 1000 Then
                    ' return the number of programs available for each device
                    Exit While
                End If
                If sw.ElapsedMilliseconds > 200 AndAlso _Connection._SerialPort.BytesToRead = 0 Then
                    Exit While
                End If
                Threading.Thread.Sleep(10)
            End While
            sw.Stop()

            Dim slope As Double
            Dim maximum As Double
            Dim minimum As Double
            For Each channel As IChannel In scanList
                If GetType(IAnalogVoltage).IsAssignableFrom(channel.GetType) Then
                    ' process binary slope
                    maximum = CType(channel, DI149AnalogVoltageIn).InputRange.Maximum
                    minimum = CType(channel, DI149AnalogVoltageIn).InputRange.Minimum
                    ' 12-bit analog values span 4096 steps, e.g. a −10 to 10 range gives 20 / 4096
                    ' ≈ 0.00488 per count.
                    slope = (maximum - minimum) / 4096
                    CType(channel, DI149AnalogVoltageIn)._slope = slope
                End If
                If GetType(IFrequency).IsAssignableFrom(channel.GetType) Then
                    maximum = CType(channel, DI149FrequencyIn).FrequencyRange.Maximum
                    minimum = CType(channel, DI149FrequencyIn).FrequencyRange.Minimum
                    ' frequency uses 14 bits
                    slope = maximum / &H4000 ' 2 ^ 14
                    CType(channel, DI149FrequencyIn)._slope = slope
                End If
            Next
            ' Return number of items in list
            Return scanList.Count()
        End Function
        ''' <summary>
        '''gets the serialnumber for <see>DI149</see>
        ''' </summary>
        ''' <returns>serial number as a String</returns>
        ''' <remarks></remarks>
        Private Function GetSerialNumber() As String
            Dim sw As Stopwatch
            Dim query As String

            ' Old input is discarded so that only the reply to "info 6" is parsed.
            _Connection._SerialPort.DiscardInBuffer()
            _Connection._SerialPort.Write("info 6" + vbCr)

            ' Start the stopwatch
            sw = New Stopwatch()
            sw.Start()
            ' Waits until at least 18 bytes have arrived; a device silent for 1,000 ms fails Connect.
            While _Connection._SerialPort.BytesToRead < 18
                If sw.ElapsedMilliseconds >= 1000 Then Throw New TimeoutException()
                Threading.Thread.Sleep(10)
            End While
            sw.Stop()
            query = _Connection._SerialPort.ReadExisting()

            If Len(query) >= 18 Then
                Try
                    Dim index As Integer = query.IndexOf("info 6")
                    ' The serial number is the 8 characters starting 7 past the echoed "info 6". A
                    ' reply too short for that throws here and yields "".
                    query = query.Substring(index + 7, 8)
                Catch ex As Exception
                    query = ""
                End Try
            Else
                query = ""
            End If
            Return query
        End Function
#End Region

    End Class
End Namespace
