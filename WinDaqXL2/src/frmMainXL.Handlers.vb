Imports System.ComponentModel
Imports System.IO
Imports Pribero.Files.Wdq

' The start of the program: the recording named on the command line, the viewer opened on it, and
' the buttons that run, stop and go back from an export.
Partial Public Class frmMainXL
    Inherits System.Windows.Forms.Form

    Private Sub frmMainXL_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Runs the visibility rules once with no sender, so the option controls match the
        ' designer's check states before any change event fires.
        ShowOptionControls(Nothing, EventArgs.Empty)
        ' The dialog starts from the button's colour, so a highlight export with no colour picked
        ' paints what the button shows, which is yellow in the tests.
        ColorDialogEM.Color = cmdSelectColor.BackColor
        ' With no recording named, no viewer process starts and FileName stays unset.
        If My.Application.CommandLineArgs.Count = 0 Then Return
        FileName = Path.GetFullPath(My.Application.CommandLineArgs(0))
        Wnd_name = Path.GetFileName(FileName)
        ProcessWWB.StartInfo.FileName = Path.Combine(My.Application.Info.DirectoryPath, "WWB.exe")
        ' The quotes keep a path that contains spaces as one argument for the viewer.
        ProcessWWB.StartInfo.Arguments = """" & FileName & """"
        ProcessWWB.StartInfo.UseShellExecute = False
        ' Without EnableRaisingEvents, ProcessWWB_Exited would never run, and closing the viewer
        ' would not end a cursor export.
        ProcessWWB.EnableRaisingEvents = True
        ProcessWWB.Start()
    End Sub

    ' Shows the controls that go with the options chosen.
    Private Sub ShowOptionControls(sender As Object, e As EventArgs) Handles rdCursor.CheckedChanged, chkHighlightEM.CheckedChanged,
            chkDateTime.CheckedChanged, chkTimeOnly.CheckedChanged, optBackOverwriteWS.CheckedChanged
        cmbBeforeAfterCursor.Visible = rdCursor.Checked
        cmdSelectColor.Visible = chkHighlightEM.Checked
        grpTimeZone.Visible = chkDateTime.Checked Or chkTimeOnly.Checked
        panOverwriteWarning.Visible = optBackOverwriteWS.Checked
    End Sub

    Private Sub cmdStart_Click(sender As Object, e As EventArgs) Handles cmdStart.Click
        wdqReadFile = New Wdq(FileName)
        StartCell = txtStartCell.Text
        ' Val reads only the leading number: "5" gives 5, "12x" gives 12, and empty or non-numeric
        ' text gives 0.
        RowsToFill = Val(txtRowsToFill.Text)
        If rdCursor.Checked Then
            maxr = RowsToFill
        Else
            ' This is integer division by 2 and then by the channel count. A _DataSize of 200 with
            ' 2 channels gives 200 \ 2 \ 2 = 50, the row count the entire-file exports expect.
            maxr = wdqReadFile.Header._DataSize \ 2 \ wdqReadFile.Header.Channels
        End If
        EventMarkerChannelOnly = cmbEventMarkers.Text
        sDateTimeFormat = cmbDateTimeFormat.Text
        sTimeOnly = cmbTimeOnly.Text
        EMAll = optEMAll.Checked
        EMOneChannel = optEMChannel.Checked
        EMComment = chkEventMarker.Checked
        EMHighlight = chkHighlightEM.Checked
        oldcurpos = 0
        curposMoved = False
        WWBTimePointerIncrementAdj = 0

        tabExport.Enabled = False
        cmdStart.Visible = False
        xlProgressBar.Visible = True
        WWBFileImport()
        backClicked = False
        cmdBack.Visible = True
        ' An entire-file export has no worker to wait for, so the bar goes away at once. The
        ' cursor modes keep the options locked until Stop, Back or the viewer ending.
        If rdEntireFile.Checked Then
            xlProgressBar.Visible = False
        Else
            lblWarning.Visible = True
            cmdStop.Visible = True
            WWB_BackgroundWorker.RunWorkerAsync()
        End If
    End Sub

    ' Follows the viewer's cursor until the export is stopped.
    Private Sub WWB_BackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles WWB_BackgroundWorker.DoWork
        Do Until WWB_BackgroundWorker.CancellationPending
            ' ReportProgress hands each tick to the UI thread, where ProgressChanged reads the
            ' cursor. The 200 ms sleep sets how often the sheet is refreshed.
            WWB_BackgroundWorker.ReportProgress(0)
            Threading.Thread.Sleep(200)
        Loop
        ' Marking the run as cancelled means RunWorkerCompleted sees Cancelled set, because the
        ' loop only ends on a cancel request.
        e.Cancel = True
    End Sub

    Private Sub WWB_BackgroundWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles WWB_BackgroundWorker.ProgressChanged
        ' Ticks posted before CancelAsync can still arrive after it, and this check keeps them
        ' from writing to the sheet once the export is stopped.
        If Not WWB_BackgroundWorker.CancellationPending Then WWBCursorImport()
    End Sub

    Private Sub WWB_BackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles WWB_BackgroundWorker.RunWorkerCompleted
        lblWarning.Visible = False
        cmdStop.Visible = False
        xlProgressBar.Visible = False
        ' Start comes back only if Back was clicked during the run. After Stop or the viewer
        ' ending, the user must press Back first.
        cmdStart.Visible = backClicked
    End Sub

    Private Sub cmdStop_Click(sender As Object, e As EventArgs) Handles cmdStop.Click
        WWB_BackgroundWorker.CancelAsync()
    End Sub

    Private Sub ProcessWWB_Exited(sender As Object, e As EventArgs) Handles ProcessWWB.Exited
        WWB_BackgroundWorker.CancelAsync()
    End Sub

    ' Ends the export and shows the options again; the next Start exports as the Back tab says.
    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        backClicked = True
        cmdBack.Visible = False
        tabExport.Enabled = True
        ' While the worker runs, RunWorkerCompleted shows Start later through backClicked. With no
        ' worker running, Start is shown here instead.
        If WWB_BackgroundWorker.IsBusy Then
            WWB_BackgroundWorker.CancelAsync()
        Else
            cmdStart.Visible = True
        End If
    End Sub

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        If openExistingWorksheet.ShowDialog() = DialogResult.OK Then txtExistingSheet.Text = openExistingWorksheet.FileName
    End Sub

    Private Sub cmdSelectColor_Click(sender As Object, e As EventArgs) Handles cmdSelectColor.Click
        If ColorDialogEM.ShowDialog() = DialogResult.OK Then cmdSelectColor.BackColor = ColorDialogEM.Color
    End Sub

    Private Sub setProgressBarMax(ByVal max As Integer)
        currentProgressBarMax = max
        xlProgressBar.Maximum = max
    End Sub

    Private Sub setProgressBarValue(ByVal value As Integer)
        ' The value is clamped to the bar's range, which the Value setter would otherwise reject.
        ' With Minimum 0 and Maximum 100, 150 shows as 100 and -5 shows as 0.
        xlProgressBar.Value = Math.Max(xlProgressBar.Minimum, Math.Min(value, xlProgressBar.Maximum))
    End Sub
End Class
