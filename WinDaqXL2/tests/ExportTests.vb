Imports System.Globalization

Public Class ExportTests
    ''' <summary>
    ''' A fixed UTC start makes every date and time the tests expect reproducible.
    ''' </summary>
    Private Shared ReadOnly Started As New DateTime(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc)

    ' Two channels, 50 scans at 100 scans a second; a rising edge on channel 1 at scan 3, a falling
    ' edge on channel 2 at scan 4, a comment at scan 10, and recording resumed 100 s later at scan 20.
    Friend Shared Function Recording() As String
        ' A SampleRate of 200 over two channels gives the 100 scans a second, 0.01 s a scan, that
        ' Time and the relative-time column use.
        Dim w As New WdqWriter With {.SampleRate = 200, .Started = Started}
        w.Channels.Add(New WdqWriter.Channel With {.Slope = 0.01, .Units = "V", .Annotation = "Pressure"})
        w.Channels.Add(New WdqWriter.Channel With {.Slope = 0.5, .Intercept = 10, .Units = "degC", .Annotation = "Temp"})
        ' Samples are interleaved a scan at a time: channel 1 holds 100 + s and channel 2 holds
        ' -200 + 3s.
        w.Samples = Enumerable.Range(0, 50).SelectMany(Function(s) {CShort(100 + s), CShort(-200 + 3 * s)}).ToArray()
        ' Mark positions count interleaved samples. Sample 6 is scan 6 \ 2 = 3 on channel 1 (even
        ' index), sample 9 is scan 4 on channel 2, sample 20 is scan 10, and sample 40 is scan 20.
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 6, .Rising = True})
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 9})
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 20, .Comment = "valve open"})
        w.Marks.Add(New WdqWriter.Mark With {.Sample = 40, .Time = Started.AddSeconds(100)})
        ' Each recording goes in its own random temporary folder, so tests never share a file.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Return w.Save(Path.Combine(folder, "test.wdq"))
    End Function

    ' The recording's values of a scan in engineering units, as the sheet shows them.
    Friend Shared Function Values(scan As Integer) As String()
        ' For scan 3 this gives 103 × 0.01 and -191 × 0.5 + 10 = -85.5. The invariant culture
        ' keeps "." as the decimal separator, so the strings match the sheet on any machine.
        Return {((100 + scan) * 0.01).ToString(CultureInfo.InvariantCulture), ((-200 + 3 * scan) * 0.5 + 10).ToString(CultureInfo.InvariantCulture)}
    End Function

    ' The time of a scan: recording resumed 100 s later at scan 20.
    Friend Shared Function Time(scan As Integer) As DateTime
        ' The resume at scan 20 adds a 100 s gap, so scan 25 is Started + 100.05 s.
        Return If(scan < 20, Started.AddSeconds(scan * 0.01), Started.AddSeconds(100 + (scan - 20) * 0.01))
    End Function

    Friend Shared Function Cells(sheet As String()) As String()()
        Return sheet.Select(Function(row) row.Split(","c)).ToArray()
    End Function

    <Fact>
    Public Sub EntireFileWithHeaderRowsTimeColumnsStartCellAndName()
        Dim wdq = Recording()
        Using program As New Program(wdq)
            program.Run(Sub()
                            Dim f = program.Form
                            f.rdEntireFile.Checked = True
                            f.chkFileName.Checked = True
                            f.chkComment1.Checked = True
                            f.txtComment1.Text = "first"
                            f.chkComment2.Checked = True
                            f.txtComment2.Text = "second"
                            f.chkSampleRate.Checked = True
                            f.chkAnnotation.Checked = True
                            f.optEMNone.Checked = True
                            f.txtStartCell.Text = "C5"
                            f.chkWorksheetName.Checked = True
                            f.txtWorksheetName.Text = "Run 1"
                            f.cmdStart.PerformClick()
                        End Sub)
            Dim sheet = program.Sheet(Assert.Single(program.Sheets()))
            Assert.EndsWith(" - Run 1", Assert.Single(program.Sheets()))
            ' Start cell C5 gives 4 blank rows, then 6 header rows (file name, two comments,
            ' sample rate, annotations and titles), then the 50 scans.
            Assert.Equal(4 + 6 + 50, sheet.Length)
            ' The blank rows still span A to G, which is 7 empty cells and so 6 commas: the two
            ' columns before C plus the five exported columns.
            Assert.All(sheet.Take(4), Sub(row) Assert.Equal(",,,,,,", row))
            Dim rows = Cells(sheet.Skip(4).ToArray())
            Assert.All(rows, Sub(row) Assert.Equal({"", ""}, row.Take(2)))
            Assert.Equal(wdq & " - " & Started.ToString(), rows(0)(2))
            Assert.Equal({"first", "second", "Sample Rate: 200"}, {rows(1)(2), rows(2)(2), rows(3)(2)})
            Assert.Equal({"", "", "", "Pressure", "Temp"}, rows(4).Skip(2))
            Assert.Equal({"Relative Time", "Date", "Time Stamp UTC", "V", "degC"}, rows(5).Skip(2))
            For scan = 0 To 49
                ' Relative time has six decimals. The date and time use the current culture's
                ' short formats, and in UTC because local time was not chosen.
                Assert.Equal({(scan * 0.01).ToString("0.000000"), Time(scan).ToString("d"), Time(scan).ToString("t")}.Concat(Values(scan)), rows(6 + scan).Skip(2))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EntireFileWithAnEmptyStartCellStartsAtA1()
        Using program As New Program(Recording())
            program.Run(Sub()
                            program.Form.rdEntireFile.Checked = True
                            program.Form.txtStartCell.Text = ""
                            program.Form.cmdStart.PerformClick()
                        End Sub)
            Dim rows = Cells(program.Sheet(Assert.Single(program.Sheets())))
            Assert.Equal(1 + 50, rows.Length)
            Assert.Equal("Relative Time", rows(0)(0))
            ' Scan 49 is 49 × 0.01 s, so the last of the 51 rows holds 0.490000.
            Assert.Equal((49 * 0.01).ToString("0.000000"), rows(50)(0))
            Assert.True(program.Run(Function() program.Form.Visible AndAlso program.Form.cmdBack.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub EntireFileWithoutUnitsStillTitlesTheTimeColumns()
        Using program As New Program(Recording())
            program.Run(Sub()
                            program.Form.rdEntireFile.Checked = True
                            program.Form.chkEU.Checked = False
                            program.Form.cmdStart.PerformClick()
                        End Sub)
            Dim rows = Cells(program.Sheet(Assert.Single(program.Sheets())))
            Assert.Equal(1 + 50, rows.Length)
            ' With engineering units off, the unit titles are blank but the time titles and the
            ' channel 1 event column stay.
            Assert.Equal({"Relative Time", "Date", "Time Stamp UTC", "", "", "Chn 1 Events"}, rows(0))
            Assert.Equal(Values(0), rows(1).Skip(3).Take(2))
        End Using
    End Sub

    <Fact>
    Public Sub EntireFileWithEventMarkersOfAllChannelsCommentsHighlightAndLocalTime()
        Using program As New Program(Recording())
            program.Run(Sub()
                            Dim f = program.Form
                            f.rdEntireFile.Checked = True
                            f.chkRelativeTimeStamp.Checked = False
                            f.chkDateTime.Checked = False
                            f.optLocalTime.Checked = True
                            f.cmbTimeOnly.Text = "T"
                            f.chkEventMarker.Checked = True
                            f.optEMAll.Checked = True
                            f.chkHighlightEM.Checked = True
                            f.ColorDialogEM.Color = Drawing.Color.FromArgb(255, 200, 0)
                            f.cmdStart.PerformClick()
                        End Sub)
            Dim name = Assert.Single(program.Sheets())
            Dim rows = Cells(program.Sheet(name))
            Assert.Equal({"Time Stamp Local", "V", "degC", "Event Marker Comments", "Chn 1 Events", "Chn 2 Events"}, rows(0))
            For scan = 0 To 49
                ' Only the local time column is on, with the long time format "T", so the values
                ' begin in the second column.
                Assert.Equal({Time(scan).ToLocalTime().ToString("T")}.Concat(Values(scan)), rows(1 + scan).Take(3))
            Next
            Assert.Equal({"", "+", ""}, rows(1 + 3).Skip(3))
            Assert.Equal({"", "", "-"}, rows(1 + 4).Skip(3))
            Assert.Equal({"valve open", "", ""}, rows(1 + 10).Skip(3))
            Assert.Equal({"", "Resume", ""}, rows(1 + 20).Skip(3))
            ' Only the four marked scans (3, 4, 10 and 20) have an event cell filled, so the other
            ' 46 rows are blank there.
            Assert.Equal(50 - 4, rows.Skip(1).Count(Function(row) row.Skip(3).All(Function(c) c = "")))
            ' VB's RGB packs red + green × 256 + blue × 65536. The colours file is compared
            ' against this integer.
            Dim color = (RGB(255, 200, 0)).ToString()
            ' Row numbers are scan + 2 because of the title row: scan 3 is E5, scan 4 is F6, the
            ' comment at scan 10 is D12 and the resume at scan 20 is E22. Both lists are sorted
            ' because the write order isn't fixed.
            Assert.Equal({"E5," & color, "F6," & color, "D12," & color, "E22," & color}.OrderBy(Function(c) c), program.Colors(name).OrderBy(Function(c) c))
        End Using
    End Sub

    <Fact>
    Public Sub EntireFileWithTheEventMarkersOfOneChannelIntoAnExistingWorkbook()
        Using program As New Program(Recording())
            Dim existing = Path.Combine(program.Folder, "Results.xlsx")
            ' An empty file is enough here to stand as the existing workbook.
            File.WriteAllBytes(existing, {})
            program.Run(Sub()
                            Dim f = program.Form
                            f.rdEntireFile.Checked = True
                            f.chkRelativeTimeStamp.Checked = False
                            f.chkDateTime.Checked = False
                            f.chkTimeOnly.Checked = False
                            f.cmbEventMarkers.Text = "2"
                            f.chkExistingSheet.Checked = True
                            f.tabExport.SelectedTab = f.tabWorksheet
                        End Sub)
            ' Browse, and pick the workbook in the file dialog.
            Dim dialog = OpenDialog(program, Sub() program.Form.cmdBrowse.PerformClick())
            program.Run(Sub()
                            ' The exact-type check skips ComboBox subclasses, and the DropDown
                            ' style picks the editable file-name box of the open dialog.
                            Controls(dialog).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = existing
                            ' The "&" is stripped because it marks the button's keyboard mnemonic.
                            Controls(dialog).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
                        End Sub)
            Assert.True(Threading.SpinWait.SpinUntil(Function() program.Run(Function() program.Form.txtExistingSheet.Text) = existing, 5000))
            program.Run(Sub() program.Form.cmdStart.PerformClick())
            Dim rows = Cells(program.Sheet("Results - Sheet1"))
            Assert.Equal({"V", "degC", "Chn 2 Events"}, rows(0))
            For scan = 0 To 49
                Assert.Equal(Values(scan).Concat({If(scan = 4, "-", "")}), rows(1 + scan))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AnExistingWorkbookLockedByAnotherProgramIsOpenedWhenExcelDoesNotHoldIt()
        Using program As New Program(Recording())
            Dim existing = Path.Combine(program.Folder, "Locked.xlsx")
            ' The FileShare.None lock is held for the whole export, since Start runs synchronously
            ' inside Run before the Using block ends.
            Using File.Open(existing, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                program.Run(Sub()
                                program.Form.rdEntireFile.Checked = True
                                program.Form.chkExistingSheet.Checked = True
                                program.Form.txtExistingSheet.Text = existing
                                program.Form.cmdStart.PerformClick()
                            End Sub)
            End Using
            Assert.Equal(1 + 50, program.Sheet("Locked - Sheet1").Length)
        End Using
    End Sub

    <Fact>
    Public Sub TheHighlightColourIsChosenInTheColourDialog()
        Using program As New Program(Recording())
            program.Run(Sub()
                            program.Form.rdEntireFile.Checked = True
                            program.Form.chkHighlightEM.Checked = True
                            program.Form.ColorDialogEM.Color = Drawing.Color.FromArgb(0, 128, 255)
                            program.Form.tabExport.SelectedTab = program.Form.tabEventMarkers
                        End Sub)
            Assert.True(program.Run(Function() program.Form.cmdSelectColor.Visible))
            Dim dialog = OpenDialog(program, Sub() program.Form.cmdSelectColor.PerformClick())
            program.Run(Sub() Controls(dialog).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick())
            Assert.True(Threading.SpinWait.SpinUntil(Function() program.Run(Function() program.Form.cmdSelectColor.BackColor.ToArgb() = Drawing.Color.FromArgb(0, 128, 255).ToArgb()), 5000))
            program.Run(Sub() program.Form.cmdStart.PerformClick())
            Dim name = Assert.Single(program.Sheets())
            ' By default the time columns fill A to C and the values D and E, so the channel 1
            ' events are in column F, at scans 3 and 20.
            Assert.Equal({"F5," & RGB(0, 128, 255), "F22," & RGB(0, 128, 255)}, program.Colors(name))
        End Using
    End Sub

    <Fact>
    Public Sub HighlightWithNoColourChosenPaintsTheYellowTheButtonShows()
        Using program As New Program(Recording())
            program.Run(Sub()
                            program.Form.rdEntireFile.Checked = True
                            program.Form.chkHighlightEM.Checked = True
                            program.Form.cmdStart.PerformClick()
                        End Sub)
            Dim name = Assert.Single(program.Sheets())
            ' The yellow comes from the button's starting colour, which frmMainXL_Load copies into
            ' the colour dialog.
            Assert.Equal({"F5," & RGB(255, 255, 0), "F22," & RGB(255, 255, 0)}, program.Colors(name))
        End Using
    End Sub

    ' Clicks a button that shows a dialog, and returns the dialog's window once it is open.
    Friend Shared Function OpenDialog(program As Program, click As Action) As Form
        ' BeginInvoke is used because ShowDialog blocks until the dialog closes, and Invoke would
        ' never return.
        program.Form.BeginInvoke(click)
        Dim dialog As Form = Nothing
        Assert.True(Threading.SpinWait.SpinUntil(Function()
                                                     ' The dialog is taken to be the last open form that
                                                     ' is neither the main form nor the viewer.
                                                     dialog = program.Run(Function() Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f IsNot program.Form AndAlso f IsNot program.Viewer))
                                                     Return dialog IsNot Nothing
                                                 End Function, 10000))
        Return dialog
    End Function

    Friend Shared Function Controls(parent As Control) As IEnumerable(Of Control)
        ' Flattens the control tree depth-first, listing each control before its children, so
        ' dialog controls nested in panels can be found.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function
End Class
