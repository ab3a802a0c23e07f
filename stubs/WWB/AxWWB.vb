' Stand-in for the Waveform Browser (WWB), the viewer a recording is open in (a host program).
' AxWWB stands in for its control on the form: when its handle is created it opens the viewer's
' window in this process (where AppActivate finds it), titled with the file name of the recording
' on the program's command line, with two number boxes, Cursor and Marker (-1 for no marker),
' that WWBFileCursor and WWBFileMarker return, in scans.
Public Class AxWWB
    Inherits Control
    Implements ISupportInitialize

    Private ReadOnly _cursor As New NumericUpDown With {.Maximum = Integer.MaxValue, .Location = New Point(60, 10), .TabStop = False}
    Private ReadOnly _marker As New NumericUpDown With {.Minimum = -1, .Maximum = Integer.MaxValue, .Value = -1, .Location = New Point(60, 40), .TabStop = False}

    Private _viewer As Form

    Public Property OcxState As AxHost.State

    Public ReadOnly Property WWBFileCursor As Integer
        Get
            Return CInt(_cursor.Value)
        End Get
    End Property

    Public ReadOnly Property WWBFileMarker As Integer
        Get
            Return CInt(_marker.Value)
        End Get
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If _viewer IsNot Nothing Then Return
        Dim arguments = Environment.GetCommandLineArgs()
        _viewer = New Form With {.Text = If(arguments.Length > 1, Path.GetFileName(arguments(1)), ""), .ClientSize = New Size(200, 70),
            .StartPosition = FormStartPosition.Manual, .Location = New Point(520, 20)}
        _viewer.Controls.Add(New Label With {.Text = "Cursor", .Location = New Point(5, 12), .AutoSize = True})
        _viewer.Controls.Add(New Label With {.Text = "Marker", .Location = New Point(5, 42), .AutoSize = True})
        _viewer.Controls.Add(_cursor)
        _viewer.Controls.Add(_marker)
        _viewer.Show()
    End Sub

    ' The viewer's window closes with the program's form.
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _viewer IsNot Nothing Then _viewer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub
End Class
