Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Test helper: runs WinDaqXL2 in this process as its users start it, WinDaqXL2.exe <recording>,
' with the Excel stand-in writing into a folder of the test's. Every run is on the one thread that
' Windows Forms under Mono posts the BackgroundWorker's progress to: the first it ran on.
Public Class Program
    Implements IDisposable

    ' What the program left unhandled, which would otherwise show in a dialog of its own.
    Private Shared ReadOnly Errors As New List(Of Exception)
    Private Shared ReadOnly Runs As New Collections.Concurrent.BlockingCollection(Of Action)
    Private Shared ReadOnly UiThread As Thread = StartUiThread()

    Private Shared Function StartUiThread() As Thread
        Dim ui As New Thread(Sub()
                                 AddHandler Application.ThreadException, Sub(sender, e) Errors.Add(e.Exception)
                                 For Each program In Runs.GetConsumingEnumerable()
                                     program()
                                 Next
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Return ui
    End Function

    Public ReadOnly Form As WinDaqXL2.frmMainXL
    Public ReadOnly Viewer As Form
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly _ended As New ManualResetEventSlim()

    Public Sub New(recording As String)
        Environment.SetEnvironmentVariable("EXCEL_STANDIN_DIR", Folder)
        Errors.Clear()
        Runs.Add(Sub()
                     WinDaqXL2.My.MyApplication.Main({recording})
                     _ended.Set()
                 End Sub)
        Assert.True(SpinWait.SpinUntil(Function() Open(Of WinDaqXL2.frmMainXL)() IsNot Nothing AndAlso Open(Of WinDaqXL2.frmMainXL)().IsHandleCreated, 30000))
        Form = Open(Of WinDaqXL2.frmMainXL)()
        ' Loaded: the viewer's process is started.
        Assert.True(SpinWait.SpinUntil(Function() Run(Function() Form.ProcessWWB.StartInfo.Arguments <> ""), 30000))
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
                Viewer.ActiveControl = Nothing
                Dim boxes = Viewer.Controls.OfType(Of NumericUpDown).ToArray()
                boxes(0).Value = cursor
                boxes(1).Value = marker
            End Sub)
    End Sub

    ' The rows of the worksheet's CSV, and its coloured cells, once written.
    Public Function Sheet(name As String) As String()
        Dim file = Path.Combine(Folder, name & ".csv")
        Assert.True(SpinWait.SpinUntil(Function() IO.File.Exists(file), 10000), name & " was not written")
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Dim text = reader.ReadToEnd()
            Return If(text = "", {}, text.TrimEnd(ChrW(10)).Split(ChrW(10)))
        End Using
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
        ' The user closes the program; its process, which would end an export with it, goes on here.
        If Not _ended.IsSet Then Run(Sub()
                                         Form.WWB_BackgroundWorker.CancelAsync()
                                         Form.Close()
                                     End Sub)
        _ended.Wait()
        Assert.Empty(Errors)
    End Sub
End Class
