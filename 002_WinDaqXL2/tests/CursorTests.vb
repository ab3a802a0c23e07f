Imports System.Threading

' Exports that follow the viewer's cursor, and Back and Stop. The recording is ExportTests'.
Public Class CursorTests
    ' Waits until the worksheet shows the rows expected.
    Private Shared Sub Shows(program As Program, name As String, ParamArray rows()() As String)
        Dim expected = rows.Select(Function(r) String.Join(",", r)).ToArray()
        Dim seen As String() = {}
        Dim shown = SpinWait.SpinUntil(Function()
                                           seen = program.Sheet(name)
                                           Return seen.SequenceEqual(expected)
                                       End Function, 10000)
        Assert.True(shown, "expected" & vbLf & String.Join(vbLf, expected) & vbLf & "but the sheet shows" & vbLf & String.Join(vbLf, seen))
    End Sub

    Private Shared Function Scans(first As Integer, last As Integer, Optional marks As Boolean = True) As String()()
        Return Enumerable.Range(first, last - first + 1).Select(
            Function(s) ExportTests.Values(s).Concat(If(marks, {If(s = 3, "+", If(s = 20, "Resume", ""))}, {})).ToArray()).ToArray()
    End Function

    Private Shared Sub Start(program As Program, mode As RadioButton, Optional rows As String = "5", Optional beforeAfter As String = "After")
        program.Run(Sub()
                        Dim f = program.Form
                        mode.Checked = True
                        f.txtRowsToFill.Text = rows
                        f.cmbBeforeAfterCursor.Text = beforeAfter
                        f.chkRelativeTimeStamp.Checked = False
                        f.chkDateTime.Checked = False
                        f.chkTimeOnly.Checked = False
                        f.cmdStart.PerformClick()
                    End Sub)
    End Sub

    Private Shared ReadOnly Header As String() = {"V", "degC", "Chn 1 Events"}

    Private Shared Function Running(program As Program) As Boolean
        Return program.Run(Function() program.Form.lblWarning.Visible AndAlso program.Form.cmdStop.Visible AndAlso
                                      program.Form.cmdBack.Visible AndAlso program.Form.xlProgressBar.Visible AndAlso Not program.Form.cmdStart.Visible)
    End Function

    ' Clicks Back and waits until the options can be started again.
    Friend Shared Sub Back(program As Program)
        program.Run(Sub() program.Form.cmdBack.PerformClick())
        Assert.True(SpinWait.SpinUntil(Function() program.Run(Function() program.Form.cmdStart.Visible AndAlso program.Form.tabExport.Enabled), 5000))
    End Sub

    <Fact>
    Public Sub DataPointsAfterAndBeforeTheCursorFollowIt()
        Using program As New Program(ExportTests.Recording())
            program.MoveCursor(2)
            Start(program, program.Form.rdCursor)
            Dim name = Assert.Single(program.Sheets())
            Shows(program, name, {Header}.Concat(Scans(2, 6)).ToArray())
            Assert.True(Running(program))
            program.MoveCursor(30)
            Shows(program, name, {Header}.Concat(Scans(30, 34)).ToArray())

            Back(program)
            program.Run(Sub() program.Form.optBackOverwriteWS.Checked = True)
            Start(program, program.Form.rdCursor, "3", "Before")
            Shows(program, name, {Header}.Concat(Scans(27, 29)).ToArray())
            program.MoveCursor(22)
            Shows(program, name, {Header}.Concat(Scans(19, 21)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub BetweenTheTimeMarkerAndTheCursorGrowsAndShrinks()
        Using program As New Program(ExportTests.Recording())
            program.MoveCursor(4, 1)
            Start(program, program.Form.rdTMCursor)
            Dim name = Assert.Single(program.Sheets())
            Shows(program, name, {Header}.Concat(Scans(1, 4)).ToArray())
            program.MoveCursor(7, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 7)).ToArray())
            program.MoveCursor(5, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 5)).ToArray())
            ' Before the marker only the marker's row stays; after it the rows come back.
            program.MoveCursor(0, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 1)).ToArray())
            program.MoveCursor(3, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 3)).ToArray())
        End Using
    End Sub
End Class
