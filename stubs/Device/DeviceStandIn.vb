' Stand-in for the DI-145, DI-149 and DI-155 devices (hardware), one model a run:
'     DeviceStandIn.exe MODEL SERIAL [--gaps SCAN,SCAN,...] [--silent]
' It speaks the device's side of the serial protocol on stdin/stdout as the Pribero library
' expects it: ASCII commands ending in CR, each echoed with CR in one write; "info 6" answers with
' the serial number; slist, srate, bin, N0 and start set up a scan; after the echo of "start" the
' scans stream as 2-byte words at the model's pacing until "S0". While streaming nothing is
' answered. D<hex> sets the digital outputs and R1 resets the counter. Every command received is
' logged on stderr. The signal: analog input n sends 100 * (n Mod 8 + 1) + (scan Mod 100) raw
' counts, the counter the scans since start or R1, each frequency input a fixed 1000 counts, and
' the digital inputs scan Mod (their range + 1). --gaps flags the given scans as gaps; --silent
' logs the commands and answers none, as a device that does not respond.
Module DeviceStandIn
    Private _model As String
    Private _serial As String
    Private ReadOnly _gaps As New HashSet(Of Long)
    Private ReadOnly _out As Stream = Console.OpenStandardOutput()
    Private ReadOnly _scanList As New List(Of Integer)
    Private _srate As Integer = 7500
    Private _streaming As Boolean
    Private _streamer As Thread
    Private _scan As Long
    Private _counterReset As Long
    Private _silent As Boolean

    Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: DeviceStandIn.exe DI-145|DI-149|DI-155 SERIAL [--gaps SCAN,SCAN,...] [--silent]")
            Return 2
        End If
        _model = args(0).ToUpperInvariant()
        _serial = args(1)
        If args.Length > 3 AndAlso args(2) = "--gaps" Then
            For Each scan In args(3).Split(","c)
                _gaps.Add(Long.Parse(scan))
            Next
        End If
        _silent = args.Contains("--silent")
        Console.Error.WriteLine(_model & " " & _serial & " ready")
        Dim input = Console.OpenStandardInput()
        Dim buffer(255) As Byte
        Dim line As New StringBuilder()
        Do
            Dim count = input.Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit Do
            For i = 0 To count - 1
                If buffer(i) = 13 Then
                    Command(line.ToString())
                    line.Clear()
                ElseIf buffer(i) <> 10 Then
                    line.Append(ChrW(buffer(i)))
                End If
            Next
        Loop
        _streaming = False
        Return 0
    End Function

    Private Sub Send(bytes() As Byte)
        SyncLock _out
            _out.Write(bytes, 0, bytes.Length)
            _out.Flush()
        End SyncLock
    End Sub

    Private Sub Command(line As String)
        Console.Error.WriteLine(line)
        If _silent Then Return
        Dim parts = line.Split(" "c)
        If _streaming Then
            If line = "S0" Then
                _streaming = False
                _streamer.Join()
            ElseIf line = "R1" Then
                _counterReset = _scan
            End If
            Return
        End If
        Select Case parts(0)
            Case "info"
                Send(Encoding.ASCII.GetBytes(line & " " & _serial & " " & vbCrLf))
                Return
            Case "slist"
                Dim position = Integer.Parse(parts(1))
                If position = 0 Then _scanList.Clear()
                While _scanList.Count <= position
                    _scanList.Add(0)
                End While
                _scanList(position) = Integer.Parse(parts(2))
            Case "srate"
                _srate = Integer.Parse(parts(1))
            Case "R1"
                _counterReset = 0
        End Select
        Send(Encoding.ASCII.GetBytes(line & vbCr))
        If line = "start" Then
            _scan = 0
            _counterReset = 0
            _streaming = True
            _streamer = New Thread(AddressOf Stream) With {.IsBackground = True}
            _streamer.Start()
        End If
    End Sub

    ' Sends every scan that is due by the pacing clock, the first one at once.
    Private Sub Stream()
        Dim words = Math.Max(_scanList.Count, 1)
        Dim scansPerSecond = If(_model = "DI-155", 750000.0 / (_srate * words), 750000.0 / _srate)
        Dim clock = Stopwatch.StartNew()
        While _streaming
            Dim due = CLng(Math.Floor(clock.Elapsed.TotalSeconds * scansPerSecond)) + 1
            If due > _scan Then
                Dim bytes As New List(Of Byte)
                For scan = _scan To due - 1
                    For position = 0 To words - 1
                        bytes.AddRange(Word(If(_scanList.Count = 0, 0, _scanList(position)), position, scan))
                    Next
                Next
                Send(bytes.ToArray())
                _scan = due
            End If
            Thread.Sleep(5)
        End While
    End Sub

    ' Packs a value as the 14-bit words of the DI-155 analog inputs and of the counter and
    ' frequency inputs.
    Private Function Fourteen(value As Integer) As Byte()
        Return {CByte((value And 127) << 1), CByte(((value >> 7) And 127) << 1)}
    End Function

    ' Packs a 12-bit analog value, offset by 2048, as the DI-145 and DI-149 send it.
    Private Function Twelve(raw As Integer) As Byte()
        Dim u = raw + 2048
        Return {CByte((u And 31) << 3), CByte((u >> 5) << 1)}
    End Function

    Private Function Word(entry As Integer, position As Integer, scan As Long) As Byte()
        Dim channel = entry And 255
        Dim analog = 100 * (channel Mod 8 + 1) + CInt(scan Mod 100)
        Dim bytes As Byte()
        If _model = "DI-145" Then
            bytes = Twelve(analog)
            If position = 0 Then bytes(0) = bytes(0) Or CByte((scan Mod 4) << 1)
        ElseIf channel = 8 Then
            Dim digital = CInt(scan Mod 16)
            bytes = {CByte((digital And 1) << 7), CByte(digital And If(_model = "DI-149", 14, 30))}
        ElseIf channel = 9 Then
            bytes = Fourteen(1000)
        ElseIf channel = 10 Then
            bytes = Fourteen(CInt((scan - _counterReset) And 16383))
        ElseIf _model = "DI-149" Then
            bytes = Twelve(analog)
        Else
            bytes = Fourteen(analog + 8192)
        End If
        If position = 0 AndAlso _gaps.Contains(scan) Then bytes(0) = bytes(0) Or CByte(1)
        Return bytes
    End Function
End Module
