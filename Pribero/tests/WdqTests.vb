Imports System.IO
Imports Pribero.Files.Wdq

Public Class WdqTests
    Private Shared Function Recording() As String
        Dim w As New WdqWriter With {.SampleRate = 200}
        w.Channels.Add(New WdqWriter.Channel With {.Slope = 0.5, .Intercept = 1, .Units = "V", .Annotation = "Pressure"})
        w.Channels.Add(New WdqWriter.Channel With {.Slope = -2, .Intercept = 0, .Units = "degC", .Annotation = ""})
        ' Samples are interleaved by channel: channel 0 gets 10, 30, 50 and -70, and channel 1
        ' gets 20, 40, 60 and 80.
        w.Samples = {10, 20, 30, 40, 50, 60, -70, 80}
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 3, .Rising = True})
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 4, .Comment = "valve open"})
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 6, .Time = New DateTime(2026, 3, 4, 5, 7, 0, DateTimeKind.Utc)})
        ' The writer adds its own start mark at sample 0, so the file holds five marks.
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 7})
        Return w.Save(Path.GetTempFileName())
    End Function

    <Fact>
    Public Sub ReadsHeaderChannelsAndMarks()
        Dim file As New Wdq(Recording())
        ' Eight samples of two bytes each make 16 bytes.
        Assert.Equal(16, file.Header._DataSize)
        Assert.Equal(2, CInt(file.Header.Channels))
        Assert.Equal(200.0, file.Header.SampleRate)
        Assert.Equal(New DateTime(2026, 3, 4, 5, 6, 7), file.Header.TimeStarted)
        ' DateTime equality ignores Kind, so the UTC kind is checked on its own.
        Assert.Equal(DateTimeKind.Utc, file.Header.TimeStarted.Kind)
        Assert.Equal({"V", "degC"}, file.Channels.Select(Function(c) c.Units))
        Assert.Equal({"Pressure", ""}, file.Channels.Select(Function(c) c.Annotation))

        Assert.Equal(5, file.Marks.Length)
        Assert.Equal(0, file.Marks(0).Sample)
        Assert.Equal(file.Header.TimeStarted, file.Marks(0).Timestamp)
        Assert.Equal({0, 3, 4, 6, 7}, file.Marks.Select(Function(m) m.Sample))
        Assert.Equal(MarkSlope.Rising, file.Marks(1).Slope)
        Assert.Equal(MarkSlope.Falling, file.Marks(4).Slope)
        Assert.Equal("valve open", file.Marks(2).Comment)
        Assert.Equal("", file.Marks(1).Comment)
        ' A mark written with time 0 reads back as the epoch. CDate gives an Unspecified kind,
        ' which equality ignores.
        Assert.Equal(CDate("1/1/1970"), file.Marks(1).Timestamp)
        Assert.Equal(New DateTime(2026, 3, 4, 5, 7, 0), file.Marks(3).Timestamp)
    End Sub

    <Fact>
    Public Sub SeekThenReadEuScalesEachChannel()
        Dim file As New Wdq(Recording())
        Dim buffer(7) As Double
        file.Seek(0, SeekOrigin.Begin)
        file.ReadEu(buffer, 8)
        ' Channel 0 gives raw * 0.5 + 1, so 10 becomes 6. Channel 1 gives raw * -2, so 20 becomes
        ' -40. The two alternate by sample index.
        Assert.Equal({6.0, -40.0, 16.0, -80.0, 26.0, -120.0, -34.0, -160.0}, buffer)

        file.Seek(5, SeekOrigin.Begin)
        file.ReadEu(buffer, 2)
        Assert.Equal({-120.0, -34.0}, buffer.Take(2))
        ' After the previous read the position is 7. Moving back 2 gives 5, which reads as -120
        ' again.
        file.Seek(-2, SeekOrigin.Current)
        file.ReadEu(buffer, 1)
        Assert.Equal(-120.0, buffer(0))
        ' End counts from 8 samples (16 bytes / 2), so -1 reaches the last sample, 80 * -2 = -160.
        file.Seek(-1, SeekOrigin.End)
        file.ReadEu(buffer, 1)
        Assert.Equal(-160.0, buffer(0))

        file.Seek(4, SeekOrigin.Begin)
        ' 4 + 5 = 9, which is more than the 8 samples. ReadEu throws EndOfStreamException, which
        ' ThrowsAny accepts as an IOException.
        Assert.ThrowsAny(Of IOException)(Sub() file.ReadEu(buffer, 5))
    End Sub
End Class
