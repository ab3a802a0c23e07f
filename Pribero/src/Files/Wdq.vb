Imports System.IO
Imports System.Text

Namespace Files.Wdq
''' <summary>
''' Reads a .wdq recording. Layout, little-endian:
''' 0 Int16 channel count N; 2 Int16 header length H = 32 + 32 * N, where the samples begin;
''' 4 Int32 sample bytes D, 2 bytes a sample; 8 Double samples per second over all channels;
''' 16 Int64 start of recording, seconds since 1970-01-01 UTC; 24 eight reserved bytes.
''' 32 + 32 * k, channel k: Double slope, Double intercept, 16 bytes ASCII units, NUL-padded.
''' H: D bytes of Int16 samples interleaved by channel, sample s being channel s Mod N; a value in
''' units is raw * slope + intercept.
''' H + D: Int32 mark count M, then M marks in ascending sample order: Int32 sample index over all
''' channels, Byte slope (1 rising, 0 falling), Int64 time stamp (seconds since 1970 UTC, 0 for
''' none), Int16 length and ASCII comment. Then N annotations, each Int16 length and ASCII.
''' The first mark is the start of recording; a later time-stamped mark is where recording resumed.
''' </summary>
Public Class Wdq
	Private Shared ReadOnly Epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
	Private ReadOnly _stream As FileStream
	Private ReadOnly _reader As BinaryReader
	Private _position As Long

	Public ReadOnly Property Filename As String
	Public ReadOnly Property Header As New WdqHeader
	Public ReadOnly Property Channels As WdqChannel()
	Public ReadOnly Property Marks As WdqMark()

	Public Sub New(ByVal path As String)
		Filename = path
		_stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
		_reader = New BinaryReader(_stream, Encoding.ASCII)
		Header.Channels = _reader.ReadInt16()
		Header.Length = _reader.ReadInt16()
		Header._DataSize = _reader.ReadInt32()
		Header.SampleRate = _reader.ReadDouble()
		Header.TimeStarted = Epoch.AddSeconds(_reader.ReadInt64())
		_reader.ReadInt64()
		Channels = New WdqChannel(Header.Channels - 1) {}
		For k As Integer = 0 To Header.Channels - 1
			Channels(k) = New WdqChannel With {.Slope = _reader.ReadDouble(), .Intercept = _reader.ReadDouble(),
				.Units = Encoding.ASCII.GetString(_reader.ReadBytes(16)).TrimEnd(ChrW(0))}
		Next
		_stream.Position = Header.Length + CLng(Header._DataSize)
		Marks = New WdqMark(_reader.ReadInt32() - 1) {}
		For i As Integer = 0 To Marks.Length - 1
			Marks(i) = New WdqMark With {.Sample = _reader.ReadInt32(), .Slope = CType(_reader.ReadByte(), MarkSlope),
				.Timestamp = Epoch.AddSeconds(_reader.ReadInt64()), .Comment = ReadText()}
		Next
		For k As Integer = 0 To Header.Channels - 1
			Channels(k).Annotation = ReadText()
		Next
	End Sub

	Private Function ReadText() As String
		Return Encoding.ASCII.GetString(_reader.ReadBytes(_reader.ReadInt16()))
	End Function

	''' <summary>
	''' Moves the read position, counted in samples over all channels.
	''' </summary>
	Public Sub Seek(ByVal samples As Long, ByVal origin As SeekOrigin)
		_position = samples + If(origin = SeekOrigin.Current, _position, If(origin = SeekOrigin.End, Header._DataSize \ 2, 0))
	End Sub

	''' <summary>
	''' Fills buffer from index 0 with the next count samples in engineering units, and moves the
	''' read position past them. Throws when fewer samples remain.
	''' </summary>
	Public Sub ReadEu(ByVal buffer() As Double, ByVal count As UInteger)
		If _position + count > Header._DataSize \ 2 Then Throw New EndOfStreamException("Fewer samples remain than asked for.")
		_stream.Position = Header.Length + _position * 2
		For i As Long = 0 To count - 1L
			Dim channel As WdqChannel = Channels(CInt((_position + i) Mod Header.Channels))
			buffer(CInt(i)) = _reader.ReadInt16() * channel.Slope + channel.Intercept
		Next
		_position += count
	End Sub
End Class

Public Class WdqHeader
	Public Property Channels As Short
	Friend Property Length As Short
	Public Property _DataSize As Integer
	Public Property SampleRate As Double
	Public Property TimeStarted As DateTime
End Class

Public Class WdqChannel
	Friend Property Slope As Double
	Friend Property Intercept As Double
	Public Property Units As String
	Public Property Annotation As String
End Class

Public Class WdqMark
	Public Property Sample As Integer
	Public Property Slope As MarkSlope
	''' <summary>1970-01-01 00:00 when the mark has none.</summary>
	Public Property Timestamp As DateTime
	Public Property Comment As String
End Class

Public Enum MarkSlope
	Falling = 0
	Rising = 1
End Enum
End Namespace
