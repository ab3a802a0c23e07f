Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Test helper: runs WinDaqXL2 in this process as its users start it, WinDaqXL2.exe <recording>,
' on a thread of its own, with the Excel stand-in writing into a folder of the test's.
Public Class Program
    Implements IDisposable

    Public ReadOnly Form As WinDaqXL2.frmMainXL
    Public ReadOnly Viewer As Form
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly _thread As Thread

    Public Sub New(recording As String)
        Environment.SetEnvironmentVariable("EXCEL_STANDIN_DIR", Folder)
        _thread = New Thread(Sub() WinDaqXL2.My.MyApplication.Main({recording}))
        _thread.SetApartmentState(ApartmentState.STA)
        _thread.Start()
        Assert.True(SpinWait.SpinUntil(Function() Open(Of WinDaqXL2.frmMainXL)() IsNot Nothing AndAlso Open(Of WinDaqXL2.frmMainXL)().IsHandleCreated, 30000))
        Form = Open(Of WinDaqXL2.frmMainXL)()
        ' The viewer shows the recording: under the test runner its window cannot take the title
        ' from this process's command line.
        Viewer = Run(Function() Application.OpenForms.Cast(Of Form).Single(Function(f) f.Controls.OfType(Of NumericUpDown).Count = 2))
        Run(Sub() Viewer.Text = Path.GetFileName(recording))
    End Sub

    Private Shared Function Open(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T).FirstOrDefault()
    End Function

    Public Sub Run(action As Action)
        Form.Invoke(action)
    End Sub

    Public Function Run(Of T)(action As Func(Of T)) As T
        Return DirectCast(Form.Invoke(action), T)
    End Function

    ' Sets the viewer's Cursor and Marker number boxes.
    Public Sub MoveCursor(cursor As Integer, Optional marker As Integer = -1)
        Run(Sub()
                Dim boxes = Viewer.Controls.OfType(Of NumericUpDown).ToArray()
                boxes(0).Value = cursor
                boxes(1).Value = marker
            End Sub)
    End Sub

    ' The rows of the worksheet's CSV, and its coloured cells, once written.
    Public Function Sheet(name As String) As String()
        Dim file = Path.Combine(Folder, name & ".csv")
        Assert.True(SpinWait.SpinUntil(Function() IO.File.Exists(file), 10000), name & " was not written")
        Return IO.File.ReadAllLines(file)
    End Function

    Public Function Colors(name As String) As String()
        Return IO.File.ReadAllLines(Path.Combine(Folder, name & ".colors.csv"))
    End Function

    ' The worksheets written so far, as "<workbook> - <worksheet>".
    Public Function Sheets() As String()
        Return Directory.GetFiles(Folder, "*.csv").Where(Function(f) Not f.EndsWith(".colors.csv")).
            Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _thread.IsAlive Then Run(Sub() Form.Close())
        _thread.Join()
    End Sub
End Class
