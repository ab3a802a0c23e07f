Imports Pribero.Connections

''' <summary>
''' Joining the Devices collection makes xUnit build one StandIns fixture for all these tests, pass
''' it to the constructor and dispose of it after the last test. Tests in the same collection run
''' one after another, not in parallel.
''' </summary>
<Collection("Devices")>
Public Class DeviceTests
    Private ReadOnly _standIns As StandIns

    Public Sub New(standIns As StandIns)
        _standIns = standIns
    End Sub

    ' The stand-in's signal on analog input n at a scan.
    Private Shared Function Analog(n As Integer, scan As Integer) As Short
        ' Each input has a hundreds band that repeats every 8 inputs, plus the scan number mod
        ' 100. Input 2 at scan 5 gives 305, and input 9 at scan 5 gives 205.
        Return CShort(100 * (n Mod 8 + 1) + scan Mod 100)
    End Function

    Private Shared Function Port(model As Type, name As String) As UsbConnection
        Return New UsbConnection(model) With {.Port = name}
    End Function

    ' Enables the channels at the given indexes, starts, reads the first scans, stops.
    Private Shared Function Acquire(device As IDevice, scans As Integer, ParamArray channels() As Integer) As Short()
        ' Channels are never disabled here, so a later call on the same device must disable the
        ' earlier ones first, as the DI145 case does.
        For Each i In channels
            device.Channels(i).Enabled = True
        Next
        ' Only the first listed channel gets the rate; the other enabled channels share it.
        device.Channels(channels(0)).SampleRate = 100
        Dim newData As NewDataEventArgs = Nothing
        device.NewDataMinimum = 3
        ' The handler keeps only the last NewData arguments and is never removed.
        AddHandler device.NewData, Sub(sender, e) newData = DirectCast(e, NewDataEventArgs)
        Assert.Equal(StartResultCode.Success, device.Start())
        ' CObj makes the property call late-bound, so it is resolved at run time on the device's
        ' actual class. The wait gives up after five seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() CObj(device).NumberOfScansAvailable >= scans, 5000))
        Dim data(scans * channels.Length - 1) As Short
        ' The returned count must equal the number of values, which is scans times enabled
        ' channels, not the number of scans.
        Assert.Equal(data.Length, device.GetInterleavedData(data, 0, scans))
        device.Stop()
        Assert.NotNull(newData)
        ' With NewDataMinimum at 3, each event is expected to carry at least three scans.
        Assert.True(newData.Scans >= 3)
        Assert.Equal(channels.Length, newData.ChannelsEnabled)
        Return data
    End Function

    Private Shared Function Expected(scans As Integer, ParamArray signal() As Func(Of Integer, Short)) As Short()
        ' Values are interleaved scan by scan: Expected(2, f, g) gives {f(0), g(0), f(1), g(1)},
        ' the order GetInterleavedData fills.
        Return Enumerable.Range(0, scans).SelectMany(Function(s) signal.Select(Function(f) f(s))).ToArray()
    End Function

    <Fact>
    Public Sub DiscoveryFindsTheAttachedDevices()
        Dim all = Discovery.DiscoverAll().Where(Function(c) c IsNot Nothing).ToArray()
        ' COM44 is missing because StandIns attaches nothing there. The silent device on COM45 is
        ' still listed.
        Assert.Equal({"COM41", "COM42", "COM43", "COM45"}, all.Select(Function(c) DirectCast(c, UsbConnection).Port).OrderBy(Function(p) p))
        ' The device that does not answer is found, without its serial number.
        Assert.True(String.IsNullOrEmpty(all.Single(Function(c) DirectCast(c, UsbConnection).Port = "COM45").SerialNumber))
        Dim di155 = Assert.Single(Discovery.DiscoverModel(GetType(DI155)))
        Assert.Equal("COM43", DirectCast(di155, UsbConnection).Port)
        Assert.Equal("SN000155", di155.SerialNumber)
        Assert.Equal("DI-149", Assert.Single(Discovery.DiscoverModel(GetType(DI149))).Model)
        Dim di145 = Discovery.DiscoverSerial("SN000145")
        Assert.Equal(GetType(DI145), di145.ModelType)
        Assert.False(di145.IsConnected)
        Assert.Null(Discovery.DiscoverSerial("SN999999"))
        ' An unknown serial number gives Nothing rather than throwing. So does asking for a type
        ' that is not a device model.
        Assert.Null(Discovery.DiscoverModel(GetType(UsbConnection)))
    End Sub

    <Fact>
    Public Sub ConnectReadsTheSerialNumberAndDisconnectReportsSuccess()
        Dim di155 As New DI155 With {.Connection = Port(GetType(DI155), "COM43")}
        Assert.Equal(StartResultCode.Success, di155.Connect())
        Assert.Equal("SN000155", di155.Connection.SerialNumber)
        ' DisConnect and Disconnect name the same method, because Visual Basic ignores case in
        ' identifiers.
        Assert.Equal(StartResultCode.Success, di155.DisConnect())
        Assert.False(di155.Connection.IsConnected)

        Dim di149 As New DI149()
        ' A new DI149's default connection must be a UsbConnection, or this cast throws; only its
        ' port is changed.
        DirectCast(di149.Connection, UsbConnection).Port = "COM42"
        Assert.Equal(StartResultCode.Success, di149.Connect())
        Assert.Equal("SN000149", di149.Connection.SerialNumber)
        Assert.Equal(StartResultCode.Success, di149.DisConnect())

        Dim di145 As New DI145 With {.Connection = Port(GetType(DI145), "COM44")}
        ' Connecting to a port with nothing attached reports GeneralFailure instead of throwing.
        ' The same device then connects once it is given COM41.
        Assert.Equal(StartResultCode.GeneralFailure, di145.Connect())
        di145.Connection = Port(GetType(DI145), "COM41")
        Assert.Equal(StartResultCode.Success, di145.Connect())
        Assert.Equal("SN000145", di145.Connection.SerialNumber)
        Assert.Equal(StartResultCode.Success, di145.Disconnect())
    End Sub

    <Fact>
    Public Sub ADeviceThatDoesNotAnswerFailsToConnectAndToStart()
        For Each device As IDevice In {New DI145(), New DI149(), New DI155()}
            DirectCast(device.Connection, UsbConnection).Port = "COM45"
            ' A device that never answers must fail both Connect and Start. Each one is
            ' disconnected before the next model uses the same port.
            Assert.Equal(StartResultCode.GeneralFailure, CObj(device).Connect())
            device.Channels(0).Enabled = True
            Assert.Equal(StartResultCode.GeneralFailure, device.Start())
            device.Connection.Disconnect()
        Next
    End Sub

    <Fact>
    Public Sub EachModelStreamsTheScansItWasAskedFor()
        Dim di155 As New DI155()
        DirectCast(di155.Connection, UsbConnection).Port = "COM43"
        di155.Connect()
        ' The expected values follow the index order passed to Acquire: analog inputs 0 and 2, a
        ' digital input counting mod 16, a frequency input fixed at 1000, and a counter equal to
        ' the scan number.
        Assert.Equal(Expected(12, Function(s) Analog(0, s), Function(s) Analog(2, s), Function(s) CShort(s Mod 16), Function(s) 1000S, Function(s) CShort(s)),
                     Acquire(di155, 12, 0, 2, 4, 5, 6))
        di155.DisConnect()

        Dim di149 As New DI149()
        DirectCast(di149.Connection, UsbConnection).Port = "COM42"
        di149.Connect()
        Assert.Equal(Expected(12, Function(s) Analog(1, s), Function(s) CShort(s Mod 16), Function(s) 1000S, Function(s) CShort(s)),
                     Acquire(di149, 12, 1, 8, 9, 10))
        di149.DisConnect()

        Dim di145 As New DI145()
        DirectCast(di145.Connection, UsbConnection).Port = "COM41"
        di145.Connect()
        ' The DI145 digital input counts mod 4, not mod 16 as on the other models.
        Dim data = Acquire(di145, 12, 0, 3, 4)
        Assert.Equal(Expected(12, Function(s) Analog(0, s), Function(s) Analog(3, s), Function(s) CShort(s Mod 4)), data)
        Dim volts = DirectCast(di145.Channels(0), DI145AnalogVoltageIn).ConvertToVolts(Of Short, Double)(data)
        ' ConvertToVolts is expected to turn a count into count * 20 / 4096 volts. So 100 gives
        ' about 0.488, and the second value, 400 from input 3, gives about 1.953.
        Assert.Equal(100 * 20 / 4096, volts(0), 9)
        Assert.Equal(400 * 20 / 4096, volts(1), 9)
        di145.Channels(0).Enabled = False
        di145.Channels(3).Enabled = False
        ' The digital input alone has one word per scan.
        Assert.Equal(Expected(12, Function(s) CShort(s Mod 4)), Acquire(di145, 12, 4))
        di145.Disconnect()
    End Sub

    ' Reads the first scans of a channel through its own ring.
    Private Shared Function Read(channel As IChannel, scans As Integer) As Short()
        Dim data(scans - 1) As Short
        ' The wait is on this channel's own Available count rather than the device's scan count,
        ' and it gives up after ten seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() DirectCast(channel, IIn).Available >= scans, 10000))
        Assert.Equal(scans, DirectCast(channel, IIn).GetData(data, 0, scans))
        Return data
    End Function

    <Fact>
    Public Sub EveryInputChannelKindReadsItsOwnSamples()
        Dim di155 As New DI155 With {.Connection = Port(GetType(DI155), "COM43")}
        di155.Connect()
        For Each i In {1, 4, 5, 6}
            di155.Channels(i).Enabled = True
        Next
        di155.Start()
        ' Each channel's first eight samples start at scan 0 even after another channel has been
        ' read, so reading one ring does not use up another.
        Assert.Equal(Expected(8, Function(s) Analog(1, s)), Read(di155.Channels(1), 8))
        Assert.Equal(Expected(8, Function(s) CShort(s Mod 16)), Read(di155.Channels(4), 8))
        Assert.Equal(Expected(8, Function(s) 1000S), Read(di155.Channels(5), 8))
        Assert.Equal(Expected(8, Function(s) CShort(s)), Read(di155.Channels(6), 8))
        di155.Stop()
        di155.DisConnect()

        Dim di149 As New DI149 With {.Connection = Port(GetType(DI149), "COM42")}
        di149.Connect()
        For Each i In {7, 8, 9, 10}
            di149.Channels(i).Enabled = True
        Next
        di149.Start()
        Assert.Equal(Expected(8, Function(s) Analog(7, s)), Read(di149.Channels(7), 8))
        Assert.Equal(Expected(8, Function(s) CShort(s Mod 16)), Read(di149.Channels(8), 8))
        Assert.Equal(Expected(8, Function(s) 1000S), Read(di149.Channels(9), 8))
        Assert.Equal(Expected(8, Function(s) CShort(s)), Read(di149.Channels(10), 8))
        di149.Stop()
        di149.DisConnect()

        Dim di145 As New DI145 With {.Connection = Port(GetType(DI145), "COM41")}
        di145.Connect()
        di145.Channels(2).Enabled = True
        di145.Channels(4).Enabled = True
        di145.Start()
        Assert.Equal(Expected(8, Function(s) Analog(2, s)), Read(di145.Channels(2), 8))
        Assert.Equal(Expected(8, Function(s) CShort(s Mod 4)), Read(di145.Channels(4), 8))
        di145.Stop()
        di145.Disconnect()
    End Sub

    <Fact>
    Public Sub AFlaggedScanRaisesGapAtItsPosition()
        Dim di155 As New DI155 With {.Connection = Port(GetType(DI155), "COM43")}
        di155.Connect()
        Dim positions As New List(Of Integer)
        ' The handler must be added before Acquire calls Start, or an early Gap event would go
        ' unseen.
        AddHandler di155.Gap, Sub(sender, e) positions.Add(DirectCast(e, GapEventArgs).Position)
        Dim data = Acquire(di155, 10, 0, 3)
        ' Exactly one Gap, at position 10, is expected, yet the data still equals the unbroken
        ' signal. So a flagged scan neither drops samples nor adds any.
        Assert.Equal({10}, positions)
        Assert.Equal(Expected(10, Function(s) Analog(0, s), Function(s) Analog(3, s)), data)
        di155.DisConnect()
    End Sub

    <Fact>
    Public Sub DigitalOutputsSendTheirValue()
        Dim di149 As New DI149 With {.Connection = Port(GetType(DI149), "COM42")}
        di149.Connect()
        ' SetData is expected to return 0 after writing one value.
        Assert.Equal(0, DirectCast(di149.Channels(11), IOut).SetData({10}, 0, 1))
        di149.DisConnect()
        Dim di155 As New DI155 With {.Connection = Port(GetType(DI155), "COM43")}
        di155.Connect()
        Assert.Equal(0, DirectCast(di155.Channels(7), IOut).SetData({12.6}, 0, 1))
        di155.DisConnect()
        ' The pause lets the attached devices log the commands before their log files are read.
        Threading.Thread.Sleep(200)
        ' Each expected text matches its value in hexadecimal: 10 as A, and 12.6 rounded to 13 as
        ' D.
        Assert.Contains("D0A" & vbLf, _standIns.Log("COM42"))
        Assert.Contains("D0D" & vbLf, _standIns.Log("COM43"))
    End Sub

    <Fact>
    Public Sub CounterValuesRestartAfterReset()
        Dim di155 As New DI155 With {.Connection = Port(GetType(DI155), "COM43")}
        Dim di149 As New DI149 With {.Connection = Port(GetType(DI149), "COM42")}
        For Each device As IDevice In {di155, di149}
            ' Each model must have exactly one counter channel; Single throws otherwise.
            Dim counter = device.Channels.OfType(Of ICounter)().Single()
            counter.Enabled = True
            ' Here the counter is enabled before Connect, the reverse of the other tests, and this
            ' order must work too.
            CObj(device).Connect()
            device.Start()
            Dim before = Read(counter, 5)
            counter.Reset()
            Dim after = Read(counter, 300)
            device.Stop()
            CObj(device).Disconnect()
            Assert.Equal({0S, 1S, 2S, 3S, 4S}, before)
            ' IndexOf finds the first zero, where the reset took effect. If that came three scans
            ' later, after is {5, 6, 7, 0, 1, ...} and restart is 3: the part before must count on
            ' from 5, and the part after from 0.
            Dim restart = Array.IndexOf(after, 0S)
            Assert.True(restart >= 0, "the counter did not restart")
            Assert.Equal(Enumerable.Range(0, after.Length - restart).Select(Function(s) CShort(s)), after.Skip(restart))
            Assert.Equal(Enumerable.Range(5, restart).Select(Function(s) CShort(s)), after.Take(restart))
        Next
    End Sub

    <Fact>
    Public Sub AChannelTheRingsLapTwiceReadsOnWithoutSkipping()
        Dim di155 As New DI155 With {.Connection = Port(GetType(DI155), "COM43")}
        di155.Connect()
        Dim counter = di155.Channels(6)
        counter.Enabled = True
        counter.SampleRate = 10000
        di155.Start()
        ' Reading ten samples first fixes where this reader stands before the rings run on.
        Read(counter, 10)
        ' 2,100,000 scans at 10,000 a second: the rings lap this reader twice.
        Threading.Thread.Sleep(210000)
        Dim first = Read(counter, 10000)
        Dim second = Read(counter, 10000)
        di155.Stop()
        di155.DisConnect()
        ' Counter samples are compared mod 16384, so 16383 followed by 0 counts as continuous. The
        ' two reads must join with no sample skipped.
        Assert.Equal((first(9999) + 1) And 16383, CInt(second(0)))
    End Sub

    <Fact>
    Public Sub AcquisitionGoesOnPastTheMillionScansTheRingsHold()
        Dim di155 As New DI155 With {.Connection = Port(GetType(DI155), "COM43")}
        di155.Connect()
        Dim voltage = DirectCast(di155.Channels(0), IIn)
        Dim counter = DirectCast(di155.Channels(6), IIn)
        di155.Channels(0).Enabled = True
        di155.Channels(6).Enabled = True
        ' Setting the rate through channel 0 also paces channel 6.
        di155.Channels(0).SampleRate = 5000
        di155.Start()
        Dim chunk(9999) As Short
        ' first runs 0, 10000, up to 1000000: 101 chunks, or 1,010,000 samples per ring.
        For first = 0 To 1009999 Step chunk.Length
            ' Each ring must go on reporting what it holds once the rings have wrapped.
            Assert.True(Threading.SpinWait.SpinUntil(Function() voltage.Available >= chunk.Length AndAlso counter.Available >= chunk.Length, 10000))
            Assert.Equal(chunk.Length, voltage.GetData(chunk, 0, chunk.Length))
            ' first is always a multiple of 100, so the expected last value of each chunk is
            ' always 100 + 99 = 199.
            Assert.Equal(Analog(0, first + 9999), chunk(9999))
            Assert.Equal(chunk.Length, counter.GetData(chunk, 0, chunk.Length))
            For i = 0 To chunk.Length - 1
                ' Assert runs only for a mismatching sample, so a failure reports the wrong value
                ' and what was expected without a million passing asserts.
                If chunk(i) <> ((first + i) And 16383) Then Assert.Equal((first + i) And 16383, CInt(chunk(i)))
            Next
        Next
        di155.Stop()
        di155.DisConnect()
    End Sub
End Class
