''' <summary>
''' Checks channel behaviour that needs no connected device: a sample rate set through one enabled
''' channel is read back through the model's other inputs after rounding to a whole pacing divisor,
''' requested ranges snap to values the model offers, and channel classes map to display names and
''' directions. It also checks how raw values scale by slope and offset. Reachable recomputes each
''' expected rate with the same divide, round and clamp steps, so the assertions follow that
''' arithmetic rather than fixed numbers.
''' </summary>
Public Class ChannelTests

    ' The rate every input channel of a model reports for a request: the pacer clock is
    ' 750000 / rate (divided among the channels where the model paces per channel), held in range.
    Private Shared Function Reachable(request As Double, perChannel As Integer, floor As Integer) As Double
        ' Math.Round sends halves to the even neighbour. For a request of 3000 over five channels,
        ' 750000 / 15000 gives 50.
        Dim pacing As Integer = CInt(Math.Round(750000 / (perChannel * request)))
        ' The clamp keeps pacing within [floor, 65535]. The 50 above rises to 75, so the rate read
        ' back is 750000 / (5 * 75) = 2000, not 3000.
        pacing = Math.Min(Math.Max(pacing, floor), 65535)
        Return 750000 / (perChannel * pacing)
    End Function

    <Fact>
    Public Sub SampleRateSetThroughOneChannelIsReadBackThroughEveryInputKind()
        Dim di155 As New DI155()
        For Each i In {0, 2, 4, 5, 6}
            di155.Channels(i).Enabled = True
        Next
        di155.Channels(4).SampleRate = 3000
        For Each i In {0, 4, 5, 6}
            ' Precision 6 rounds both values to six decimals before comparing. This matters for a
            ' request of 7: pacing 21429 gives about 6.99986, not 7.
            Assert.Equal(Reachable(3000, 5, 75), di155.Channels(i).SampleRate, 6)
        Next
        ' Setting the rate through channel 6 must change what channels 0 and 5 report, so the rate
        ' is shared by the model's inputs.
        di155.Channels(6).SampleRate = 7
        Assert.Equal(Reachable(7, 5, 75), di155.Channels(0).SampleRate, 6)
        Assert.Equal(Reachable(7, 5, 75), di155.Channels(5).SampleRate, 6)

        Dim di149 As New DI149()
        For Each i In {1, 8, 9, 10}
            di149.Channels(i).Enabled = True
        Next
        di149.Channels(9).SampleRate = 2500
        For Each i In {1, 8, 9, 10}
            ' The floor is 300 with four channels enabled, and 750000 / 2500 is exactly 300, so
            ' 2500 is reached exactly.
            Assert.Equal(Reachable(2500, 1, 75 * 4), di149.Channels(i).SampleRate, 6)
        Next

        Dim di145 As New DI145()
        di145.Channels(0).Enabled = True
        di145.Channels(3).Enabled = True
        di145.Channels(4).SampleRate = 7
        Assert.Equal(Reachable(7, 2, 75), di145.Channels(3).SampleRate, 6)
        ' The digital input reports the request made through it; it paces over all five inputs.
        di145.Channels(4).Enabled = True
        ' 750000 / 7 rounds to 107143, which is above 65535, so pacing clamps to 65535 and the
        ' reported rate is about 11.44.
        Assert.Equal(Reachable(7, 1, 75 * 3), di145.Channels(4).SampleRate, 6)
        di145.Channels(0).SampleRate = 5000
        ' 5000 over two channels gives pacing 75, exactly the floor, so exactly 5000 is expected.
        Assert.Equal(750000 / (2 * 75), di145.Channels(0).SampleRate, 6)
        di145.Channels(0).SampleRate = 0
        ' The rate is read inside the lambda. Setting it to zero on the line before did not throw,
        ' so the expected ArgumentException must come from reading the rate back.
        Assert.Throws(Of ArgumentException)(Sub() di145.Channels(0).SampleRate.ToString())
    End Sub

    <Fact>
    Public Sub InputAndFrequencyRangesSnapToTheModelsList()
        Dim di155 As New DI155()
        Dim analog = DirectCast(di155.Channels(1), DI155AnalogVoltageIn)
        analog.InputRange = New Range(Of Double) With {.Minimum = -7, .Maximum = 7}
        ' The test expects snapping in both directions: 7 becomes 6.25, 100 becomes 50 and 300
        ' becomes 200, while the DI149's 4000 becomes 5000.
        Assert.Equal(6.25, analog.InputRange.Maximum)
        Assert.Equal(-6.25, analog.InputRange.Minimum)
        analog.InputRange = New Range(Of Double) With {.Minimum = -100, .Maximum = 100}
        Assert.Equal(50.0, analog.InputRange.Maximum)

        Dim frequency155 = DirectCast(di155.Channels(5), DI155FrequencyIn)
        frequency155.FrequencyRange = New Range(Of Double) With {.Minimum = 0, .Maximum = 300}
        Assert.Equal(200.0, frequency155.FrequencyRange.Maximum)

        Dim frequency149 = DirectCast(New DI149().Channels(9), DI149FrequencyIn)
        frequency149.FrequencyRange = New Range(Of Double) With {.Minimum = 0, .Maximum = 4000}
        Assert.Equal(5000.0, frequency149.FrequencyRange.Maximum)
        Assert.Equal(0.0, frequency149.FrequencyRange.Minimum)
    End Sub

    <Fact>
    Public Sub ChannelTypeNamesDescribeEveryChannelClass()
        Dim expected As New Dictionary(Of Type, String) From {
            {GetType(DI145AnalogVoltageIn), "Analog Voltage In"},
            {GetType(DI145DigitalIn), "Digital In"},
            {GetType(DI149AnalogVoltageIn), "Analog Voltage In"},
            {GetType(DI149DigitalIn), "Digital In"},
            {GetType(DI149FrequencyIn), "Frequency In"},
            {GetType(DI149CounterIn), "Counter In"},
            {GetType(DI149DigitalOut), "Digital Out"},
            {GetType(DI155AnalogVoltageIn), "Analog Voltage In"},
            {GetType(DI155DigitalIn), "Digital In"},
            {GetType(DI155FrequencyIn), "Frequency In"},
            {GetType(DI155CounterIn), "Counter In"},
            {GetType(DI155DigitalOut), "Digital Out"},
            {GetType(String), "Unknown"}}
        ' A type that is not a channel class, here String, is expected to give "Unknown".
        For Each pair In expected
            Assert.Equal(pair.Value, Helpers.GetChannelTypeName(pair.Key))
        Next
        Assert.Equal(IODirection.Output, DirectCast(New DI149().Channels(11), IDigital).Direction)
        Assert.Equal(IODirection.Output, DirectCast(New DI155().Channels(7), IDigital).Direction)
        Assert.Equal(IODirection.Input, DirectCast(New DI155().Channels(4), IDigital).Direction)
    End Sub

    <Fact>
    Public Sub ScaleUsingSlopeOffset()
        Dim output(2) As Double
        ScaleHelpers.UsingSlopeOffset(New Short() {0, 100, -2048}, output, 0.5, 1.0)
        Assert.Equal(New Double() {1.0, 51.0, -1023.0}, output)
        Dim rounded(0) As Integer
        ' An Integer output shows that results are rounded to whole numbers: 2.4 * 2 = 4.8 becomes
        ' 5.
        ScaleHelpers.UsingSlopeOffset(New Double() {2.4}, rounded, 2.0, 0.0)
        Assert.Equal(5, rounded(0))
        Dim tooShort(0) As Double
        ' Two inputs into one output slot must throw. tooShort(0) staying 0.0 shows nothing was
        ' written before the throw, since scaling 1 would have given 1.0.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ScaleHelpers.UsingSlopeOffset(New Short() {1, 2}, tooShort, 1.0, 0.0))
        Assert.Equal(0.0, tooShort(0))
    End Sub

End Class
