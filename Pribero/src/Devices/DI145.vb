Imports Pribero.Channels
Imports System.Threading
Imports System.Windows.Forms

Namespace Devices
''' <summary>
''' Drives one DI-145 over USB. Start configures the scan list and rate and switches the device to
''' binary streaming. OnNewData parses the words into the interleaved ring and the per-channel
''' rings, and GetInterleavedData drains the interleaved ring.
''' </summary>
Public Class DI145
    Implements IDevice

#Region "Constants"
    Friend Const ModelName As String = "DI-145"
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Slots 0-3 are analog and slot 4 is digital. ProcessBinaryData reads _Channels(4).Enabled,
    ''' and channels are looked up by Number, so each _Number must equal its index.
    ''' </summary>
    Private _Channels((5 - 1)) As IChannel
    Private _SampleRate As Double
    Private _Description As String
    Private _Running As Boolean

    Public WithEvents _Connection As Connections.UsbConnection
    Friend _commandBuffer() As Byte
    'Byte array must be defined for streaming binary data into
    Private _acquiring As Boolean = False
    Private _DataBuffer() As Short
    Friend _channelsEnabled As Integer = 0
    Private _channelCounter As Integer = 0
    Private _headIndex As Integer = 0
    Friend _interleavedTailIndex As Integer = 0
    Dim _currentWrapCount As Integer = 0
    Dim _previousWrapCount As Integer = 0
    Friend _availableScans As Integer = 0
    Dim _newDataMinimum As Integer = 0
    Friend _scanList As List(Of IChannel)
    Dim _gainList As Double()
    Dim _offsetList As Double()
    Dim _asciData As String = ""
    Private _digitalChannelEnabled As Boolean = False
    Friend _scanlistSize As Integer = 0

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        Connection = New Pribero.Connections.UsbConnection(GetType(DI145))

        'Populate scan list
        _scanList = New List(Of IChannel)
        'Arrays must be initialized
        System.Array.Clear(_Channels, 0, _Channels.Count)

        Dim aic0 As New DI145AnalogVoltageIn(Me) With {._Number = 0}
        _Channels(0) = aic0
        Dim aic1 As New DI145AnalogVoltageIn(Me) With {._Number = 1}
        _Channels(1) = aic1
        Dim aic2 As New DI145AnalogVoltageIn(Me) With {._Number = 2}
        _Channels(2) = aic2
        Dim aic3 As New DI145AnalogVoltageIn(Me) With {._Number = 3}
        _Channels(3) = aic3
        Dim dic As New DI145DigitalIn(Me) With {._Number = 4}
        _Channels(4) = dic

        '        Setup initial parameters
        _SampleRate = 100.0
        _Description = ""

        '       Set sart status, name, description
        _Running = False
        _acquiring = False
        _availableScans = 0
        _newDataMinimum = 0

    End Sub
#End Region

#Region "IDevice Methods"
    ''List of channels for supporting devices
    Public ReadOnly Property Channels As System.Collections.Generic.List(Of Pribero.Channels.IChannel) Implements IDevice.Channels
        Get
            ' This is a new list over the same channel objects. Adding or removing items does not
            ' change the device, but changing a channel's settings does.
            Return New List(Of Pribero.Channels.IChannel)(_Channels)
        End Get
    End Property

    ''Boolean indicating if device is running and acquiring data
    Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            Return _Running
        End Get
    End Property

    ''Reference to Connection object that defines how device is connected to host
    Public Property Connection As Connections.IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As Connections.IConnection)
            ' Only a UsbConnection is accepted; any other IConnection throws InvalidCastException.
            ' Each set adds another NewData handler.
            _Connection = CType(value, Connections.UsbConnection)
            AddHandler _Connection.NewData, AddressOf OnNewData
        End Set
    End Property

    ''Minimum number of scans ready for call to GetData before NewData event is raised
    Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(value As Integer)
            _newDataMinimum = value
        End Set
    End Property

    ''Number of scans ready for asyncronous GetData call.  Equals zero if insufficient data is available for calling GetData
    Public ReadOnly Property NumberOfScansAvailable() As Integer
        Get
            Return CalculateAvailableScans()
        End Get
    End Property

    ''Change the type of an existing channel along with its number of bytes between samples in scan list
    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
        'DI145 channels are a fixed type.  There is no support for changing a channel's type
        Throw New NotImplementedException()
    End Function

    ''Connect to device (and serve reference to this DI145 through Device)
    Public Function Connect() As StartResultCode
        Try
            _Connection.Connect()
            ' The serial number is read before the connection state is checked. Any exception from
            ' either step returns GeneralFailure.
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

    ''Disconnect from device
    Public Function Disconnect() As StartResultCode

        Try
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

    ''Begin acquiring data from device
    Public Function Start() As StartResultCode Implements IDevice.Start

        Dim responseString As String
        Dim captureResponse As Boolean = False

        'Reset indexes
        _headIndex = 0
        _interleavedTailIndex = 0
        _availableScans = 0
        _currentWrapCount = 0
        _previousWrapCount = 0
        _asciData = ""

        'Reset channel indexes
        ResetChannels()

        'In case the device isn't yet connected
        If Not (_Connection.IsConnected) Then _Connection.Connect()

        'Clear buffers
        If _Connection.Available > 0 Then
            ' Leftover replies are drained and discarded so the next command's reply starts clean.
            ' The same drain follows each later command.
            Dim byteCount As Integer = _Connection.Available
            Dim serialBuffer((byteCount) - 1) As Byte
            _Connection.Read(serialBuffer, 0, byteCount)
        End If

        'return value
        Dim retval As Integer
        'Initialize scan list
        retval = SetUpScanList()

        'Set channelsEnabled value
        If retval > 0 Then
            ' The digital state rides in the first word, so the digital channel adds a point but
            ' no word. For example, analog 0 and 2 plus digital give retval 3: _channelsEnabled is
            ' 3 and _scanlistSize is 2. Digital alone still needs one word. When retval is 0 (no
            ' channel enabled) or -1 (the scan list could not be set), Start fails.
            _channelsEnabled = retval
            'In case digital channel is enabled
            If _digitalChannelEnabled Then
                If retval > 1 Then
                    _scanlistSize = retval - 1
                Else
                    _scanlistSize = 1
                End If
            Else
                _scanlistSize = _channelsEnabled
            End If
        Else
            Return StartResultCode.GeneralFailure
        End If

        'Faster sample rates are not allowed in hardware binary mode
        If Channels.Item(0).SampleRate * _scanlistSize > 240.0 Then
            ' The hardware cap is 240 words per second across the whole scan list. For example,
            ' three analog channels at 100 Hz need 300, so the rate is cut to 80 Hz.
            Channels.Item(0).SampleRate = 240.0 / _scanlistSize
        End If
        'Prepare channel counter
        _channelCounter = CInt(750000 / Channels.Item(0).SampleRate)
        Dim commandText As String = "srate " & _channelCounter & vbCr
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandText), 0, Len(commandText))

        'Give time to process response
        Thread.Sleep(100)

        'Clear buffers if any response sent
        If _Connection.Available > 0 Then
            Dim byteCount As Integer = _Connection.Available
            Dim serialBuffer((byteCount) - 1) As Byte
            _Connection.Read(serialBuffer, 0, byteCount)
        End If

        'Initialize data buffer!
        retval = _channelsEnabled * Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
        'Set up data arrays
        ReDim _DataBuffer((retval) - 1)
        Thread.Sleep(100)

        'Add commands to calculate cal constants
        retval = CalculateCalConstants(_scanList)

        'Clear buffers if any response sent
        If _Connection.Available > 0 Then
            Dim byteCount As Integer = _Connection.Available
            Dim serialBuffer((byteCount) - 1) As Byte
            _Connection.Read(serialBuffer, 0, byteCount)
        End If

        ' Binary mode is requested only after the ASCII replies to srate have been drained.
        commandText = "bin" & vbCr
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandText), 0, Len(commandText))

        'Give time to process response
        Thread.Sleep(100)

        'Clear buffers if any response sent
        If _Connection.Available > 0 Then
            Dim byteCount As Integer = _Connection.Available
            Dim serialBuffer((byteCount) - 1) As Byte
            _Connection.Read(serialBuffer, 0, byteCount)
        End If

        'Initialize pointers
        _headIndex = 0
        _interleavedTailIndex = 0
        _currentWrapCount = 0
        _availableScans = 0

        'Test start
        Dim commandString As String = "start" & vbCr
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
        'This call is required
        Thread.Sleep(100)

        'Start should respond with CR
        Dim responseBuffer(0) As Byte
        responseString = ""

        Dim responseTimer As New Stopwatch
        responseTimer.Start()
        ' The echo is read one byte at a time so nothing after "start" + CR is consumed. The
        ' binary stream that follows must begin on a word boundary for ProcessBinaryData.
        Do Until captureResponse

            Thread.Sleep(5)
            If responseTimer.ElapsedMilliseconds >= 1000 Then Return StartResultCode.GeneralFailure

            If _Connection.Available > 0 Then
                _Connection.Read(responseBuffer, 0, 1)
                responseString &= System.Text.Encoding.ASCII.GetString(responseBuffer)
                If responseString = commandString Then
                    captureResponse = True
                End If

                For I As Integer = 0 To Len(responseString) - 1 Step 1
                    ' Substring(0) is the whole reply so far. It is compared with the same-length
                    ' prefix of the command, and any mismatch throws the partial echo away.
                    If responseString.Substring(0) <> commandString.Substring(0, Len(responseString)) Then
                        'Something is wrong
                        responseString = ""
                    End If
                Next

            End If
        Loop

        ' These are set only after the echo has been consumed. OnNewData ignores the port until
        ' _acquiring is true, so the echo is never parsed as samples.
        _acquiring = True
        _Running = True

        Return StartResultCode.Success
    End Function

    ''Stop acquiring data from device
    Public Sub [Stop]() Implements IDevice.Stop
        ' These are cleared before the stop command goes out, so OnNewData ignores the trailing
        ' bytes drained below.
        _acquiring = False
        _Running = False

        Dim commandString As String = "S0" & vbCr
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))

        'This call is required
        Thread.Sleep(100)
        'Clear buffers
        If _Connection.Available > 0 Then
            Dim serialBuffer() As Byte
            Dim byteCount As Integer = _Connection.Available
            ReDim serialBuffer((byteCount) - 1)
            _Connection.Read(serialBuffer, 0, byteCount)
        End If
    End Sub

    ''Get a series of interleaved scans from device.  When insufficient scans are readily available to complete the last
    ''scan in the series, GetData will block until the last scan can be completed.  Thus, passing a value for scans that is
    ''greater than NumberOfScansAvailable will result in short blocking delay.
    Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData

        Try

            'Return value is number of points
            Dim scansRemaining As Integer
            Dim scansReturned As Integer = 0
            Dim availableScans As Integer = 0
            Dim pointsReturned As Integer
            Dim bufferOffset As Integer

            'Initialize pointer
            scansRemaining = scans
            pointsReturned = 0

            'Default offset is zero
            bufferOffset = offset
            'move data to passed array until we have all the requested scans
            While scansRemaining > 0

                'Directly modify headIndex based on read
                SyncLock _DataBuffer.SyncRoot
                    'Compute _AvailableScans
                    availableScans = CalculateAvailableScans()
                End SyncLock
                'Loop until enough scans are read
                If availableScans <= 0 Then
                    'wait .05 seconds, then we'll try again
                    Thread.Sleep(50)
                    ' This method polls every 50 ms until the request is filled. DoEvents keeps a
                    ' calling form responsive, but UI handlers may run inside this call.
                    Application.DoEvents()
                    pointsReturned = 0
                    'If more points are returned than prior request, don't overflow request
                Else
                    SyncLock _DataBuffer.SyncRoot
                        If availableScans > scansRemaining Then
                            scansReturned = scansRemaining
                        Else
                            scansReturned = availableScans
                        End If
                        'Add code to copy values to read buffer here
                        If _interleavedTailIndex + (scansReturned * _channelsEnabled) > (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) Then
                            'Copy from tail to end of _channelBuffer and load into read buffer
                            pointsReturned = ((Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) - _interleavedTailIndex)
                            System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, bufferOffset, pointsReturned)
                            'Copy from beginning of _channelBuffer and load into read buffer
                            bufferOffset += pointsReturned
                            System.Array.Copy(_DataBuffer, 0, buffer, bufferOffset, (scansReturned * _channelsEnabled) - pointsReturned)
                            'Shift up _interleavedTailIndex
                            _interleavedTailIndex = (scansReturned * _channelsEnabled) - pointsReturned
                            'Synchronize _previousWrapCounts
                            _previousWrapCount = _currentWrapCount
                            'Move bufferoffset to proper tail
                            bufferOffset += ((scansReturned * _channelsEnabled) - pointsReturned)
                        ElseIf _interleavedTailIndex + (scansReturned * _channelsEnabled) = (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) Then
                            'Copy from tail to end
                            System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, bufferOffset, scansReturned * _channelsEnabled)
                            'Shift up _interleavedTailIndex
                            _interleavedTailIndex = 0
                            'Synchronize _previousWrapCounts
                            _previousWrapCount = _currentWrapCount
                            'Move bufferoffset to proper tail
                            bufferOffset += (scansReturned * _channelsEnabled)
                        Else
                            'Copy from tail to tail + scansRequested
                            System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, bufferOffset, (scansReturned * _channelsEnabled))
                            ''Shift up _interleavedTailIndexes
                            _interleavedTailIndex += (scansReturned * _channelsEnabled)
                            'Move bufferoffset to proper tail
                            bufferOffset += (scansReturned * _channelsEnabled)
                            'Synchronize _previousWrapCounts
                            If _previousWrapCount + 1 < _currentWrapCount Then
                                If _headIndex > _interleavedTailIndex Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If

                        'Set pointermode
                        scansRemaining -= scansReturned
                        'Reset scansReturned for UI display
                        scansReturned = 0
                    End SyncLock
                End If
            End While

            ' The result is points, counted from the requested scans rather than from what each
            ' pass copied.
            pointsReturned = scans * (_channelsEnabled)

            Return pointsReturned

        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''Occurs when data is ready for acquisition
    Public Event NewData As NewDataEventHandler Implements IDevice.NewData

    ''Occurs when insufficient data was read from device to match sample rate (Read failure)
    Public Event Gap As GapEventHandler Implements IDevice.Gap

    ''Simple descriptive name.  User is free to change description at run-time (read from UserID command to device).
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            ' The description cannot be set; the setter always throws.
            Throw New NotImplementedException()
        End Set
    End Property

#End Region

#Region "Private Elements"

    ''This method is called when the communications port issues event _DataWaiting.  When there is enough data
    ''to process (depending on sample rate and number of channels), call ProcessData.
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)

        ' The 10 ms pause lets more bytes arrive, so each pass parses more whole scans.
        If _acquiring Then
            'Wait longer based on higher latencies
            Thread.Sleep(10)

            'Should be unecessary
            Dim retval As Integer
            retval = ProcessBinaryData()

        End If

    End Sub

    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub

    Private Function ResetChannels() As Integer
        Try

            'Clear scanList
            _scanList.Clear()

            'Loop thorugh all channels
            Dim scanlistSize As Integer
            scanlistSize = 0
            For Each channel As IChannel In _Channels
                If TypeOf (channel) Is DI145AnalogVoltageIn Then
                    CType(channel, DI145AnalogVoltageIn)._headIndex = 0
                    CType(channel, DI145AnalogVoltageIn)._tailIndex = 0
                    CType(channel, DI145AnalogVoltageIn)._currentWrapCount = 0
                    CType(channel, DI145AnalogVoltageIn)._previousWrapCount = 0
                    CType(channel, DI145AnalogVoltageIn)._Available = 0
                ElseIf TypeOf (channel) Is DI145DigitalIn Then
                    CType(channel, DI145DigitalIn)._headIndex = 0
                    CType(channel, DI145DigitalIn)._tailIndex = 0
                    CType(channel, DI145DigitalIn)._currentWrapCount = 0
                    CType(channel, DI145DigitalIn)._previousWrapCount = 0
                    CType(channel, DI145DigitalIn)._Available = 0
                End If
            Next

            Return 0

        Catch ex As Exception
            Return -1
        End Try

    End Function

    Private Function SetUpScanList() As Integer

        Try

            _digitalChannelEnabled = False
            'Clear scanList
            _scanList.Clear()

            'Loop through and find enabled channels
            Dim retval As Integer
            Dim scanlistSize As Integer
            retval = 0
            scanlistSize = 0
            For I As Integer = 0 To _Channels.Count - 1 Step 1
                'Crate new channel to read values from interface (preserves correct syntax)
                If GetType(DI145AnalogVoltageIn).IsAssignableFrom(_Channels(I).GetType()) Then
                    Dim channel As DI145AnalogVoltageIn = CType(_Channels(I), DI145AnalogVoltageIn)
                    'If enabled, add to list
                    If channel.Enabled Then
                        _scanList.Add(channel)
                        ''Send slist commands to set up scanList for ASCII

                        Dim commandString As String
                        ' The slist entry is the scan position, then the channel number. The
                        ' position counts only enabled channels, so the device's scan order
                        ' matches _scanList.
                        commandString = "slist " & scanlistSize & " " & channel.Number & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))

                        ''Determine if response was positive or negative
                        scanlistSize += 1

                        'Give time to process response
                        Thread.Sleep(100)

                        'Object to check if available
                        Dim serialBuffer As Byte()
                        If _Connection.Available > 0 Then
                            ReDim serialBuffer(_Connection.Available)
                            _Connection.Read(serialBuffer, 0, _Connection.Available)
                        End If
                    End If
                    'Default to digital channel if supported is found
                ElseIf GetType(DI145DigitalIn).IsAssignableFrom(_Channels(I).GetType()) Then
                    Dim channel As DI145DigitalIn = CType(_Channels(I), DI145DigitalIn)
                    'If enabled, add to list
                    If channel.Enabled Then
                        'Enable digital Channel
                        _digitalChannelEnabled = True
                        _scanList.Add(channel)
                        ''Send slist commands to set up scanList for ASCII
                        Dim commandString As String
                        ' The digital channel gets its own slist entry only when no analog channel
                        ' is enabled. Otherwise it reads from the first analog word.
                        If scanlistSize = 0 Then
                            commandString = "slist " & scanlistSize & " 0" & vbCr
                            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
                            'Determine if response was positive or negative
                            scanlistSize += 1
                            'Give time to process response
                            Thread.Sleep(100)
                            'Object to check if available
                            Dim serialBuffer As Byte()
                            If _Connection.Available > 0 Then
                                ReDim serialBuffer(_Connection.Available)
                                _Connection.Read(serialBuffer, 0, _Connection.Available)
                            End If
                        End If
                    End If
                End If
            Next

            'Return result of successful slist commands
            Return _scanList.Count
        Catch ex As Exception
            Return -1
        End Try

    End Function

    Private Function ProcessAscData() As Integer
        'ByteMode or AsciiMode
        Return _availableScans
    End Function

    Private Function ProcessBinaryData() As Integer

        Dim scans As Integer
        Dim pointCount As Integer
        Dim digitalChannelOffset As Short

        Dim newDataEventArgs As New NewDataEventArgs
        Dim gapEventArgs As New GapEventArgs
        Dim currentChannel As Integer
        Dim scanListOffset As Integer
        Dim digitalChannelEnabled As Boolean = _Channels(4).Enabled
        digitalChannelOffset = 0

        'Used to calculate offset and scan list position
        'Compute and run on new thread
        If _channelsEnabled > 0 Then

            'Actual number of scans to process based on enabled channels
            scans = (_Connection.Available) \ ((_scanlistSize) * 2)

            pointCount = scans * _channelsEnabled

            'Due to long time of acquiring data, need to keep track
            'of number of scans processed.  Allow for fast method in
            'slower languaues (i.e. AsAvailable property) by saving this
            'value.
            Dim channelCount As Integer
            Dim channelOffset As Integer
            Dim scanlistIndex As Integer
            'Buffer index is wrong after first loop
            Dim bufferIndex As Integer = _headIndex

            'In case loop doesn't work for test case
            scanlistIndex = 0

            'Extra points beyond data boundary
            Dim endPoints As Integer = _DataBuffer.Count - _headIndex

            Try
                'Read once, process once, accoridng to socket mode
                'binary is not tolerant to dropped samples
                If scans >= 1 Then
                    SyncLock _DataBuffer.SyncRoot
                        Dim bytesRead() As Byte
                        ReDim bytesRead((2 * scans * (_scanlistSize)) - 1)

                        _Connection.Read((bytesRead), 0, (2 * scans * (_scanlistSize)))

                        'Check all returned values
                        For channelCount = 0 To scans - 1 Step 1

                            'Parse all channels
                            For channelOffset = 0 To _channelsEnabled - 1 Step 1

                                'Determine if gap occurred
                                If bufferIndex Mod _channelsEnabled = 0 Then
                                    'Check if last device input word was an over-time
                                    If bytesRead(scanlistIndex) Mod 2 = 1 Then
                                        'Raise gap exception
                                        gapEventArgs.Position = bufferIndex
                                        RaiseEvent Gap(Me, gapEventArgs)
                                    End If
                                End If

                                'If digital channels are enabled then create special read/write method
                                If digitalChannelEnabled And channelOffset = 0 Then
                                    'Get digital values directly from first byte
                                    digitalChannelOffset = (bytesRead(scanlistIndex) And &H6) >> 1
                                End If

                                'Use currentChannel based on channel offset
                                currentChannel = _scanList(channelOffset).Number
                                If TypeOf (_Channels(currentChannel)) Is DI145AnalogVoltageIn Then

                                    'Mask of bits for analog channels is: 0xFEF8
                                    _DataBuffer(bufferIndex) = CShort((((bytesRead((scanlistIndex) + 1)) And &HFE) << 4) Or (((bytesRead(scanlistIndex))) >> 3) And 31) - 2048

                                    ' The scan number inside the interleaved ring doubles as the
                                    ' index in the channel's own buffer. This keeps the
                                    ' per-channel and interleaved buffers aligned scan by scan.
                                    scanListOffset = (bufferIndex) \ _channelsEnabled
                                    'Compute slope and offset!!
                                    'Load correct channel
                                    'Adds 2048 for negative numbers due to 2's complement conversion
                                    'Code very similar to AsVoltage() function
                                    CType(_Channels(_scanList(channelOffset).Number), DI145AnalogVoltageIn)._channelBuffer(scanListOffset) = _DataBuffer(bufferIndex)
                                    'Increment local pointer for indexing occurs at next point

                                    scanListOffset = (scanListOffset + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                    'Increment headIndexes only is required to prevent overwrite of data
                                    CType(_Channels(_scanList(channelOffset).Number), DI145AnalogVoltageIn)._headIndex = scanListOffset
                                    'Check for overwrite
                                    If CType(_Channels(_scanList(channelOffset).Number), DI145AnalogVoltageIn)._tailIndex = CType(_Channels(_scanList(channelOffset).Number), DI145AnalogVoltageIn)._headIndex Then
                                        'Move channel tail up one.  It will be moved up the _interleavedTailIndex
                                        'when the read method does its thing.
                                        CType(_Channels(_scanList(channelOffset).Number), DI145AnalogVoltageIn)._tailIndex += 1
                                        'check for wrap
                                        If CType(_Channels(_scanList(channelOffset).Number), DI145AnalogVoltageIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                            CType(_Channels(_scanList(channelOffset).Number), DI145AnalogVoltageIn)._tailIndex = 0
                                        End If
                                    End If
                                    scanlistIndex += 2
                                Else
                                    'If not analog in channel, it's a digital channel, mask of bits for digital input
                                    _DataBuffer(bufferIndex) = digitalChannelOffset
                                    scanListOffset = (bufferIndex) \ _channelsEnabled
                                    'Compute slope and offset!!
                                    'Load correct channel

                                    CType(_Channels(_scanList(channelOffset).Number), DI145DigitalIn)._channelBuffer(scanListOffset) = _DataBuffer(bufferIndex)
                                    'Increment local pointer for indexing occurs at next point
                                    scanListOffset = (scanListOffset + 1) Mod Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
                                    'Increment headIndexes only is required to prevent overwrite of data
                                    CType(_Channels(_scanList(channelOffset).Number), DI145DigitalIn)._headIndex = scanListOffset
                                    'Check for overwrite
                                    If CType(_Channels(_scanList(channelOffset).Number), DI145DigitalIn)._tailIndex = scanListOffset Then
                                        'Move channel tail up one.  It will be moved up the _interleavedTailIndex
                                        'when the read method does its thing.
                                        CType(_Channels(_scanList(channelOffset).Number), DI145DigitalIn)._tailIndex += 1
                                        'check for wrap
                                        If CType(_Channels(_scanList(channelOffset).Number), DI145DigitalIn)._tailIndex >= Connections.Constants.DEFAULT_DATA_BUFFER_SIZE Then
                                            CType(_Channels(_scanList(channelOffset).Number), DI145DigitalIn)._tailIndex = 0
                                        End If
                                    End If
                                    ' Digital alone has a word of its own in each scan.
                                    If _channelsEnabled = 1 Then scanlistIndex += 2
                                End If
                                'buffer index is set
                                bufferIndex += 1
                                ' Restart the head when the end of the ring is reached, as DI149 and DI155 do
                                If bufferIndex >= _DataBuffer.Length Then
                                    bufferIndex = 0
                                    _currentWrapCount += 1
                                End If
                                ' A channel takes the new count as its own head wraps
                                If TypeOf (_Channels(currentChannel)) Is DI145AnalogVoltageIn Then
                                    CType(_Channels(currentChannel), DI145AnalogVoltageIn)._currentWrapCount = _currentWrapCount + If(bufferIndex > 0 AndAlso scanListOffset = 0, 1, 0)
                                Else
                                    CType(_Channels(currentChannel), DI145DigitalIn)._currentWrapCount = _currentWrapCount + If(bufferIndex > 0 AndAlso scanListOffset = 0, 1, 0)
                                End If

                            Next
                        Next

                        ' When the head lands on the tail, the tail moves up one scan so the ring
                        ' is not read as empty.
                        _headIndex = bufferIndex
                        'Move interleaved tail if _headIndex collides with it
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex += _channelsEnabled
                            'Check for warp condition
                            If _interleavedTailIndex >= _DataBuffer.Length Then
                                _interleavedTailIndex = 0
                            End If
                        End If
                    End SyncLock

                    _availableScans = CalculateAvailableScans()
                    'Save value for fail state

                    If _availableScans >= _newDataMinimum Then
                        'Sets access to channels enabled and channel scans
                        newDataEventArgs.ChannelsEnabled = _channelsEnabled
                        newDataEventArgs.Scans = _availableScans
                        RaiseEvent NewData(Me, newDataEventArgs)
                    End If

                    Return pointCount
                Else
                    Return 0
                End If

            Catch ex As Exception
                Return -1
            End Try

        End If

        Return 0

    End Function

    Friend Function CalculateAvailableScans() As Integer
        'Calculate differently depending on whether there is one channel enabled or many
        'Return value is number of points

        If _channelsEnabled = 0 Then
            Return 0
        ElseIf _channelsEnabled < 0 Then
            Return -1
        End If
        'Compare current wrap count to buffer wrap count
        Dim pointsAvailable As Integer
        Dim interleavedCurrentWrapCount As Integer = _previousWrapCount

        If interleavedCurrentWrapCount = _currentWrapCount Then
            'If data has not wrapped then just return the point count
            Return (_headIndex - _interleavedTailIndex) \ (_channelsEnabled)
        ElseIf interleavedCurrentWrapCount < _currentWrapCount - 1 Then
            'If data has wrapped around entire buffer than number of points available equals buffer length
            Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
        ElseIf interleavedCurrentWrapCount < _currentWrapCount Then
            'If headIndex is in front of bufferpointer
            If (_headIndex >= _interleavedTailIndex) Then
                Return Connections.Constants.DEFAULT_DATA_BUFFER_SIZE
            Else
                ' Division binds first. For example, tail 100, head 40 and 2 channels give 1000000
                ' - 30 = 999970.
                pointsAvailable = (Connections.Constants.DEFAULT_DATA_BUFFER_SIZE - (_interleavedTailIndex - _headIndex) \ (_channelsEnabled))
                Return pointsAvailable
            End If
            'If interleavedCurrentWrapCounts are incorrect then return default
        Else
            ' -1 means the wrap counts are inconsistent; the same value is returned for a negative
            ' channel count.
            Return -1
        End If

    End Function

    'Calculate slope and offset of all channels
    Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer
        Dim I As Integer

        I = 0

        Dim channel As IChannel

        For Each channel In scanList

            If GetType(IAnalogVoltage).IsAssignableFrom(channel.GetType()) Then
                Dim maximum As Double = CType(channel, DI145AnalogVoltageIn).InputRange.Maximum
                Dim minimum As Double = CType(channel, DI145AnalogVoltageIn).InputRange.Minimum
                'Slope and Offset are fixed for this device in volts
                Dim slope As Double = (maximum - minimum) / 4096
                Dim offset = 0.0

                CType(channel, DI145AnalogVoltageIn)._slope = slope
                CType(channel, DI145AnalogVoltageIn)._offset = offset

            End If
        Next
        Return I
    End Function

    Private Function GetSerialNumber() As String
        'Send commands

        'Clear since device was initialized.
        _Connection._SerialPort.DiscardInBuffer()

        'Begin monitoring response
        _Connection._SerialPort.Write("info 6" + vbCr)

        Dim sw As New Stopwatch
        sw.Start()

        ' At least 18 bytes must be buffered before reading; a device silent for 1,000 ms fails
        ' Connect.
        Do Until _Connection._SerialPort.BytesToRead >= 18
            If sw.ElapsedMilliseconds >= 1000 Then Throw New TimeoutException()
            Thread.Sleep(10)
        Loop

        sw.Stop()
        Dim returnString As String = _Connection._SerialPort.ReadExisting()
        If Len(returnString) >= 18 Then
            Try
                Dim tempInt As Integer
                'Find Starting index
                tempInt = returnString.IndexOf("info 6")
                ' The serial number is the 8 characters that follow "info 6" and one separator, 7
                ' characters past the echo. A short reply makes Substring throw, giving "".
                returnString = returnString.Substring((tempInt + 7), 8)
            Catch ex As Exception
                returnString = ""
            End Try
        Else
            returnString = ""
        End If

        'Return serial number
        Return returnString

    End Function

#End Region

End Class

''' <summary>
''' Scans * ChannelsEnabled gives the number of points ready when NewData is raised.
''' </summary>
Public Class NewDataEventArgs
    Inherits EventArgs
    Private _scans As Integer
    Private _channelsEnabled As Integer

#Region "NewDataEventArgs Constructor"
    Public Sub New()
        MyBase.New()
        _scans = 0
        _channelsEnabled = 0
    End Sub
#End Region

#Region "NewDataEventArgs Public Properties and Methods"
    ''Number of scans from start of read size to end of read size
    Public Property Scans() As Integer
        Get
            Return _scans
        End Get
        Set(value As Integer)
            _scans = value
        End Set
    End Property

    ''Number of channels enabled and read from device.  Channels Enabled times Scans returns number of
    ''points available either in the AvailableChannelBuffer of each channel (in non-interleaved access) or 
    ''in current reference to Channels.DataBuffer (in interleaved access).
    Public Property ChannelsEnabled() As Integer
        Get
            Return _channelsEnabled
        End Get
        Set(value As Integer)
            _channelsEnabled = value
        End Set
    End Property
#End Region

End Class

''' <summary>
''' Position is the interleaved buffer index where a gap was flagged.
''' </summary>
Public Class GapEventArgs
    Inherits EventArgs
    Private _position As Integer

#Region "GapEventArgs Constructor"
    Public Sub New()
        MyBase.New()
        _position = 0
    End Sub
#End Region

    Public Property Position() As Integer
        Get
            Return _position
        End Get
        Set(value As Integer)
            _position = value
        End Set
    End Property

End Class
End Namespace
