Imports System.IO
Imports System.Text

' Test helper: writes a recording in the .wdq layout that Pribero.Files.Wdq reads.
Public Class WdqWriter
    Public Class Channel
        ''' <summary>
        ''' Slope 1 and intercept 0 by default, so engineering values equal the raw samples.
        ''' </summary>
        Public Slope As Double = 1
        Public Intercept As Double
        Public Units As String = ""
        Public Annotation As String = ""
    End Class

    Public Class Mark
        Public Sample As Integer
        Public Rising As Boolean
        ''' <summary>
        ''' A mark with no time is written as 0 seconds, which reads back as the epoch.
        ''' </summary>
        Public Time As DateTime?
        Public Comment As String = ""
    End Class

    Public Channels As New List(Of Channel)
    Public SampleRate As Double = 100
    Public Started As New DateTime(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc)
    Public Samples As Short() = {}
    Public Marks As New List(Of Mark)

    Private Shared Function Seconds(time As DateTime) As Long
        ' CLng rounds to the nearest whole second, sending halves to the even neighbour.
        Return CLng((time - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function

    Private Shared Sub WriteText(w As BinaryWriter, text As String)
        ' The prefix counts characters. ASCII writes one byte per character, so it matches the
        ' number of bytes that follow.
        w.Write(CShort(text.Length))
        w.Write(Encoding.ASCII.GetBytes(text))
    End Sub

    Public Function Save(path As String) As String
        Using w As New BinaryWriter(File.Create(path))
            w.Write(CShort(Channels.Count))
            w.Write(CShort(32 + 32 * Channels.Count))
            w.Write(Samples.Length * 2)
            w.Write(SampleRate)
            w.Write(Seconds(Started))
            w.Write(0L)
            For Each c In Channels
                w.Write(c.Slope)
                w.Write(c.Intercept)
                ' Units must be at most 16 characters to keep each channel block at 32 bytes.
                w.Write(Encoding.ASCII.GetBytes(c.Units.PadRight(16, ChrW(0))))
            Next
            For Each s In Samples
                w.Write(s)
            Next
            ' One more than Marks, for the start mark added below at sample 0 with Started as its
            ' time.
            w.Write(Marks.Count + 1)
            For Each m In New Mark() {New Mark With {.Time = Started}}.Concat(Marks)
                w.Write(m.Sample)
                w.Write(CByte(If(m.Rising, 1, 0)))
                w.Write(If(m.Time.HasValue, Seconds(m.Time.Value), 0L))
                WriteText(w, m.Comment)
            Next
            For Each c In Channels
                WriteText(w, c.Annotation)
            Next
        End Using
        ' Returning the path lets a test pass it straight to Wdq.
        Return path
    End Function
End Class
