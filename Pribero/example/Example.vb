' Discovers the attached devices and reads 10 scans of two analog inputs from each.
Module Example
    Sub Main()
        For Each connection As IConnection In Discovery.DiscoverAll()
            If connection Is Nothing Then Continue For
            ' The device type comes from the connection at run time and is held as Object, so
            ' Connect, Channels and the data calls are late-bound.
            Dim device As Object = Activator.CreateInstance(connection.ModelType)
            device.Connection = connection
            If device.Connect() <> StartResultCode.Success Then
                Console.WriteLine(connection.Model & ": cannot connect")
                Continue For
            End If
            Console.WriteLine(connection.Model & " serial number " & connection.SerialNumber)

            ' Only the first two channels are enabled, so each scan carries two values.
            Dim inputs As IChannel() = {device.Channels(0), device.Channels(1)}
            For Each channel In inputs
                channel.Enabled = True
            Next
            inputs(0).SampleRate = 100
            device.Start()
            ' Room for 10 scans of two interleaved values, indices 0 to 19.
            Dim raw(2 * 10 - 1) As Short
            device.GetInterleavedData(raw, 0, 10)
            device.Stop()

            For scan = 0 To 9
                Dim line = "scan " & scan & ":"
                For i = 0 To 1
                    Dim range = DirectCast(inputs(i), IAnalogVoltage).InputRange
                    Dim volts(0) As Double
                    ' Volts per count is the input-range span divided by the data-range span, with
                    ' zero offset; a 20 V span over 4096 counts gives about 0.00488.
                    ScaleHelpers.UsingSlopeOffset({raw(2 * scan + i)}, volts,
                        (range.Maximum - range.Minimum) / (inputs(i).DataRange.Maximum - inputs(i).DataRange.Minimum), 0)
                    line &= String.Format("  AI{0} {1,5} raw {2,8:0.0000} V", i, raw(2 * scan + i), volts(0))
                Next
                Console.WriteLine(line)
            Next
            device.Disconnect()
        Next
    End Sub
End Module
