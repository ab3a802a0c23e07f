Imports System.Threading

' Exports that follow the viewer's cursor, and Back and Stop. The recording is ExportTests'.
Public Class CursorTests
    ' Waits until the worksheet shows the rows expected.
    Private Shared Sub Shows(program As Program, name As String, ParamArray rows()() As String)
        ' Each expected row is joined with commas so it compares directly with the CSV lines that
        ' program.Sheet returns.
        Dim expected = rows.Select(Function(r) String.Join(",", r)).ToArray()
        Dim seen As String() = {}
        ' The sheet is re-read until it matches or 10 s pass, because the worker only refreshes it
        ' every 200 ms. seen keeps the last read so the failure message can show it.
        Dim shown = SpinWait.SpinUntil(Function()
                                           seen = program.Sheet(name)
                                           Return seen.SequenceEqual(expected)
                                       End Function, 10000)
        Assert.True(shown, "expected" & vbLf & String.Join(vbLf, expected) & vbLf & "but the sheet shows" & vbLf & String.Join(vbLf, seen))
    End Sub

    ''' <summary>
    ''' Builds rows for scans first through last inclusive, so Scans(2, 6) gives 5 rows. The channel
    ''' 1 event column holds "+" at scan 3 and "Resume" at scan 20. With marks False, that column is
    ''' left out.
    ''' </summary>
    Private Shared Function Scans(first As Integer, last As Integer, Optional marks As Boolean = True) As String()()
        Return Enumerable.Range(first, last - first + 1).Select(
            Function(s) ExportTests.Values(s).Concat(If(marks, {If(s = 3, "+", If(s = 20, "Resume", ""))}, {})).ToArray()).ToArray()
    End Function

    ''' <summary>
    ''' The three time columns are turned off so each row is just the two values and the event
    ''' column. The defaults export 5 rows after the cursor.
    ''' </summary>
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

    ''' <summary>
    ''' This is the title row when no time columns are chosen: the two channels' units and the
    ''' default channel 1 event column.
    ''' </summary>
    Private Shared ReadOnly Header As String() = {"V", "degC", "Chn 1 Events"}

    Private Shared Function Running(program As Program) As Boolean
        ' This checks the exact state cmdStart_Click leaves for a cursor export: warning, Stop,
        ' Back and bar shown, and Start hidden.
        Return program.Run(Function() program.Form.lblWarning.Visible AndAlso program.Form.cmdStop.Visible AndAlso
                                      program.Form.cmdBack.Visible AndAlso program.Form.xlProgressBar.Visible AndAlso Not program.Form.cmdStart.Visible)
    End Function

    ' Clicks Back and waits until the options can be started again.
    Friend Shared Sub Back(program As Program)
        program.Run(Sub() program.Form.cmdBack.PerformClick())
        ' If the worker was still running, Start only reappears after RunWorkerCompleted. So the
        ' helper waits for Start and the enabled tab instead of assuming them at once.
        Assert.True(SpinWait.SpinUntil(Function() program.Run(Function() program.Form.cmdStart.Visible AndAlso program.Form.tabExport.Enabled), 5000))
    End Sub

    <Fact>
    Public Sub DataPointsAfterAndBeforeTheCursorFollowIt()
        Using program As New Program(ExportTests.Recording())
            ' With the cursor at 2 and 5 rows after it, the export shows scans 2 to 6, counting
            ' the cursor's own scan.
            program.MoveCursor(2)
            Start(program, program.Form.rdCursor)
            Dim name = Assert.Single(program.Sheets())
            Shows(program, name, {Header}.Concat(Scans(2, 6)).ToArray())
            Assert.True(Running(program))
            program.MoveCursor(30)
            Shows(program, name, {Header}.Concat(Scans(30, 34)).ToArray())

            Back(program)
            program.Run(Sub() program.Form.optBackOverwriteWS.Checked = True)
            ' The cursor is still at 30, so 3 rows before it are scans 27 to 29, which excludes
            ' the cursor's scan. Overwrite keeps writing into the same sheet name.
            Start(program, program.Form.rdCursor, "3", "Before")
            Shows(program, name, {Header}.Concat(Scans(27, 29)).ToArray())
            program.MoveCursor(22)
            ' Moving to 22 shows scans 19 to 21, and the rows from the earlier position are gone.
            Shows(program, name, {Header}.Concat(Scans(19, 21)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub BetweenTheTimeMarkerAndTheCursorGrowsAndShrinks()
        Using program As New Program(ExportTests.Recording())
            ' Cursor 4 with the marker at 1 exports scans 1 to 4, counting both ends.
            program.MoveCursor(4, 1)
            Start(program, program.Form.rdTMCursor)
            Dim name = Assert.Single(program.Sheets())
            Shows(program, name, {Header}.Concat(Scans(1, 4)).ToArray())
            program.MoveCursor(7, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 7)).ToArray())
            ' When the range shrinks from 7 to 5 scans, the rows for 6 and 7 must be cleared, not
            ' left behind.
            program.MoveCursor(5, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 5)).ToArray())
            ' Before the marker only the marker's row stays; after it the rows come back.
            program.MoveCursor(0, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 1)).ToArray())
            program.MoveCursor(3, 1)
            Shows(program, name, {Header}.Concat(Scans(1, 3)).ToArray())
        End Using
    End Sub

    ' A row of the block from a start column: blank columns before it, then the cells.
    Private Shared Function From(blanks As Integer, ParamArray cells() As String) As String()
        ' For example, From(3, "a") gives {"", "", "", "a"}, which places "a" in column D.
        Return Enumerable.Repeat("", blanks).Concat(cells).ToArray()
    End Function

    <Fact>
    Public Sub BlocksPastColumnZAreClearedToTheirLastColumnAndNoFurther()
        Using program As New Program(ExportTests.Recording())
            ' AY1 to BC: the two channels, the comments and an event column a channel.
            program.MoveCursor(6)
            program.Run(Sub()
                            program.Form.txtStartCell.Text = "AY1"
                            program.Form.chkEventMarker.Checked = True
                            program.Form.optEMAll.Checked = True
                        End Sub)
            Start(program, program.Form.rdCursor, "5", "Before")
            Dim name = Assert.Single(program.Sheets())
            Dim titles = {"V", "degC", "Event Marker Comments", "Chn 1 Events", "Chn 2 Events"}
            ' The titles and scans 1 to 5 from a start column.
            Dim block = Function(blanks As Integer) {From(blanks, titles)}.Concat(Enumerable.Range(1, 5).Select(
                  Function(s) From(blanks, ExportTests.Values(s)).Concat({"", If(s = 3, "+", ""), If(s = 4, "-", "")}).ToArray())).ToArray()
            Shows(program, name, block(50))
            ' Cursor 2 leaves too few scans before it, and only the title row stays. This shows
            ' the data cells of AY to BC were cleared.
            program.MoveCursor(2)
            Shows(program, name, From(50, titles))

            ' Y1 to AC; a cell of the user's beside the block stays.
            Back(program)
            program.Run(Sub() program.Form.optBackOverwriteWS.Checked = True)
            program.MoveCursor(6)
            program.Run(Sub() program.Form.txtStartCell.Text = "Y1")
            Start(program, program.Form.rdCursor, "5", "Before")
            Shows(program, name, block(24))
            ' With the block starting at Y1, cell (3, 6) of the range lands in row 3, column 30
            ' (AD). That is one column past the block's last column, AC.
            program.Run(Sub() program.Form.WdqRange.Cells(3, 6).Value = "kept")
            program.MoveCursor(2)
            ' The sheet now reaches column AD, so the title row and the cleared second row are
            ' padded out to 30 cells, and "kept" is still there in row 3.
            Shows(program, name, From(24, titles).Concat({""}).ToArray(), From(30), From(29, "kept"))
        End Using
    End Sub

    <Fact>
    Public Sub TooFewDataPointsAfterTheCursorAreReportedAndTheSheetKept()
        Using program As New Program(ExportTests.Recording())
            program.MoveCursor(10)
            Start(program, program.Form.rdCursor)
            Dim name = Assert.Single(program.Sheets())
            Shows(program, name, {Header}.Concat(Scans(10, 14)).ToArray())
            ' Five rows after cursor 47 would need scans 47 to 51, but the recording ends at 49.
            ' This raises the error dialog, and the sheet stays at scans 10 to 14.
            Dim dialog = ExportTests.OpenDialog(program, Sub() program.MoveCursor(47))
            Assert.Equal("WWB Export Error", program.Run(Function() dialog.Text))
            program.Run(Sub() ExportTests.Controls(dialog).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick())
            Shows(program, name, {Header}.Concat(Scans(10, 14)).ToArray())
            ' Once the dialog's window is gone, the export goes on following the cursor.
            Assert.True(SpinWait.SpinUntil(Function() program.Run(Function() Not dialog.IsHandleCreated), 5000))
            program.MoveCursor(20)
            Shows(program, name, {Header}.Concat(Scans(20, 24)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub StopAndTheViewerEndingEndTheExport()
        Using program As New Program(ExportTests.Recording())
            program.MoveCursor(2)
            Start(program, program.Form.rdCursor)
            Dim name = Assert.Single(program.Sheets())
            Shows(program, name, {Header}.Concat(Scans(2, 6)).ToArray())
            program.Run(Sub() program.Form.cmdStop.PerformClick())
            Assert.True(SpinWait.SpinUntil(Function() program.Run(Function() Not program.Form.lblWarning.Visible AndAlso Not program.Form.cmdStop.Visible AndAlso program.Form.cmdBack.Visible), 5000))
            program.MoveCursor(10)
            ' One second is five polling periods, so a follow that was still running would have
            ' rewritten the sheet by now.
            Thread.Sleep(1000)
            Shows(program, name, {Header}.Concat(Scans(2, 6)).ToArray())

            Back(program)
            program.Run(Sub() program.Form.optBackOverwriteWS.Checked = True)
            Start(program, program.Form.rdCursor)
            ' After Back, the cursor is still at 10, so the restarted export shows scans 10 to 14.
            Shows(program, name, {Header}.Concat(Scans(10, 14)).ToArray())
            ' Killing the viewer raises ProcessWWB_Exited, which cancels the worker just as Stop
            ' does.
            program.Run(Sub() program.Form.ProcessWWB.Kill())
            Assert.True(SpinWait.SpinUntil(Function() Not Running(program), 5000))
            program.MoveCursor(20)
            Thread.Sleep(1000)
            Shows(program, name, {Header}.Concat(Scans(10, 14)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub BackExportsAgainAsTheBackTabSays()
        Using program As New Program(ExportTests.Recording())
            program.Run(Sub()
                            program.Form.rdEntireFile.Checked = True
                            program.Form.chkRelativeTimeStamp.Checked = False
                            program.Form.chkDateTime.Checked = False
                            program.Form.chkTimeOnly.Checked = False
                            program.Form.cmdStart.PerformClick()
                        End Sub)
            Dim first = Assert.Single(program.Sheets())
            ' Sheet names have the form "<workbook> - <worksheet>", so the part before " - " is
            ' the workbook.
            Dim book = first.Substring(0, first.IndexOf(" - "))
            Dim whole = {Header}.Concat(Scans(0, 49)).ToArray()
            Shows(program, first, whole)

            Back(program)
            ' With the Back tab left as it is, the next Start adds Sheet2 to the same workbook.
            program.Run(Sub() program.Form.cmdStart.PerformClick())
            Assert.Equal({first, book & " - Sheet2"}, program.Sheets())
            Shows(program, book & " - Sheet2", whole)

            Back(program)
            program.Run(Sub()
                            ' Choosing a new workbook gives a name that does not start with the
                            ' first workbook's name.
                            program.Form.optBackNewWS.Checked = True
                            program.Form.cmdStart.PerformClick()
                        End Sub)
            Dim another = Assert.Single(program.Sheets().Except({first, book & " - Sheet2"}))
            Assert.False(another.StartsWith(book & " - "))
            Shows(program, another, whole)

            Back(program)
            program.Run(Sub()
                            ' Overwrite with start cell B2 rewrites the last sheet, so it still
                            ' has three sheets. It adds one blank row above and one blank column
                            ' before every row, so each row has 4 cells.
                            program.Form.optBackOverwriteWS.Checked = True
                            program.Form.txtStartCell.Text = "B2"
                            program.Form.cmdStart.PerformClick()
                        End Sub)
            Assert.Equal(3, program.Sheets().Length)
            Shows(program, another, {New String() {"", "", "", ""}}.Concat(whole.Select(Function(row) {""}.Concat(row).ToArray())).ToArray())
        End Using
    End Sub
End Class
