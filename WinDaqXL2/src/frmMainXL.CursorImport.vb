' Fills an Excel worksheet range with rows read from the open waveform file, using the cursor and
' marker positions reported by WWB1. Rows are built in a two-dimensional object array and assigned
' to the range in one step. In cursor mode it rebuilds a fixed window of RowsToFill rows before or
' after the cursor. In marker mode the sheet grows from the marker row to the cursor: only newly
' covered rows are read when the cursor moves forward, and rows are cleared when it moves back.
' Form-level fields carry state between calls: oldcurpos and curposMoved decide whether anything
' must be read again, tempArray and tempHeaderArray hold the sheet image, and
' WWBTimePointerIncrementAdj holds the running relative time in marker mode.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Threading.Thread
Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic
Imports Pribero.Files.Wdq
Imports System.Environment
Imports Microsoft.Office.Interop
Imports Pribero
Imports System.Array
Imports System.Runtime.InteropServices

Partial Public Class frmMainXL
    Inherits System.Windows.Forms.Form
#Region "Form Methods that Begin with the Letter W"
    ''' <summary>
    ''' Takes fresh positions from WWB1 on every call and compares them with oldcurpos, so calling
    ''' it repeatedly does work only when the cursor has moved or curposMoved has been reset to
    ''' False.
    ''' </summary>
    Private Sub WWBCursorImport()

        Dim tme_StartedWWB As DateTime
        Dim RelativeTimeStamp, outputDateTime, outputEventMarker, outputTimeOnly, outputEM1, seekindex As Short
        Dim j As Integer
        Dim chnl As Double
        Dim evm As String
        Dim index As Integer
        Dim timpoint As Double
        Dim slopeTemp As String
        Dim tempRange As String
        Dim ExportCursorTimeAdj As Double

        ' Holds only the rows that marker mode has actually filled, so the worksheet gets no stale
        ' rows beyond the cursor.
        Dim tempArrayEU As Object(,)

        ' Once the ProcessWWB process has exited nothing is read, and the worksheet keeps what it
        ' last showed.
        If ProcessWWB.HasExited = True Then
            'Do Nothing
            Exit Sub
        End If
        ' Each column flag is 0 or 1 and shifts the columns after it. Data starts at column
        ' RelativeTimeStamp + outputDateTime + outputTimeOnly, after the relative, date-time and
        ' time-only stamps in that order.
        RelativeTimeStamp = 0
        outputDateTime = 0
        outputEventMarker = 0
        outputTimeOnly = 0
        seekindex = 0
        outputEM1 = 0

        ' curpos and timpos count rows (scans); they are multiplied by Header.Channels wherever a
        ' seek offset or sample index is needed. In marker mode a timpos below zero means no
        ' marker.
        curpos = WWB1.WWBFileCursor
        timpos = WWB1.WWBFileMarker
        If chkRelativeTimeStamp.Checked = True Then
            RelativeTimeStamp = 1
        End If
        If chkDateTime.Checked = True Then
            outputDateTime = 1
        End If
        If chkEventMarker.Checked = True Then
            outputEventMarker = 1
        End If
        If chkTimeOnly.Checked = True Then
            outputTimeOnly = 1
        End If
        ' outputEM1 is 1 only for the all-channels marker option. The marker column formulas add
        ' it and subtract 1, so the channel-0 marker column has the same index in both marker
        ' modes.
        If optEMAll.Checked = True Then
            outputEM1 = 1
        End If
        ' Each row advances the date-time stamps by 1/timpoint seconds: SampleRate 1000 with 4
        ' channels gives 250, so consecutive rows are 0.004 s apart.
        timpoint = wdqReadFile.Header.SampleRate / wdqReadFile.Header.Channels
        tme_StartedWWB = wdqReadFile.Header.TimeStarted
        ' Times taken from marks further down are converted the same way, so all stamps stay in
        ' one time base.
        If optLocalTime.Checked = True Then

            tme_StartedWWB = tme_StartedWWB.ToLocalTime

        End If


        ' Cursor mode rebuilds the whole window on every move, unlike marker mode, which reads
        ' only the new rows.
        If rdCursor.Checked = True Then

            ' The window starts RowsToFill rows before the cursor: cursor 100 with RowsToFill 50
            ' starts at row 50, while cursor 20 gives -30 and takes the clearing branch below.
            If cmbBeforeAfterCursor.Text = "Before" Then
                curpos = curpos - RowsToFill
            End If
            Array.Clear(tempArray, 0, tempArray.Length)
            ' maxr caps how many rows are read and filled; the array is still sized for
            ' RowsToFill.
            If RowsToFill <= maxPossibleRows Then
                maxr = RowsToFill
            Else : maxr = maxPossibleRows
            End If

            ' Here numRows and numColumns hold the first and last worksheet row to clear, not
            ' sizes. With RowsToFill 50 and extraRows 2 the range is "3:52", the data rows below
            ' the header.
            If curpos < 0 Then
                numRows = 1 + extraRows
                numColumns = RowsToFill + extraRows
                tempRange = CStr(numRows) + ":" + CStr(numColumns)
                WdqRange.Rows(tempRange).ClearContents()
            ElseIf (curpos <> oldcurpos Or curposMoved = False) And curpos > -1 Then
                curposMoved = True
                ' VB upper bounds are inclusive, so this gives RowsToFill+extraRows+1 rows and
                ' maxc+extraColumns columns.
                ReDim tempArray(RowsToFill + extraRows, maxc + extraColumns - 1)
                'copy header information
                Array.Copy(tempHeaderArray, tempArray, tempHeaderArray.Length)
                ' Clears the highlight over the area written by the previous call, whose size
                ' numRows and numColumns still hold.
                If EMHighlight And numRows > 0 Then
                    WdqRange.Cells.Range("A1").Resize(numRows, numColumns).Interior.ColorIndex = Excel.Constants.xlNone
                End If
                'calculate the incremental time values for each row
                'Will be adding the incremental times to the time of the cursor.
                WWBTimePointerIncrement = WWBTimePointer * (curpos * wdqReadFile.Header.Channels)
                ExportCursorTimeAdj = 0
                tme_StartedWWB = tme_StartedWWB.AddSeconds(WWBTimePointerIncrement)

                If curpos < 0 Then
                    curpos = 0
                End If
                ' Remembering the position makes the next call with an unchanged cursor skip the
                ' read.
                oldcurpos = curpos
                Try
                    ' Seek works in samples, so the row number is multiplied by the channel count.
                    wdqReadFile.Seek(curpos * wdqReadFile.Header.Channels, SeekOrigin.Begin)
                Catch
                    MessageBox.Show("Error #104, Cannot seek file position.", "WWB Export Error", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
                    Exit Sub
                End Try
                Try
                    ' Reads maxr rows of maxc values into dt1 as one flat run; readindex below
                    ' walks it in the same order.
                    wdqReadFile.ReadEu(dt1, CType(maxr * maxc, UInteger))
                Catch
                    ' A failed read is retried once from the same position. A second failure is
                    ' reported, and the worksheet keeps what it shows.
                    Try
                        ' The buffer is cleared, and the seek repeated, before the retry.
                        Array.Clear(dt1, 0, (UBound(dt1) - 1))
                        wdqReadFile.Seek(curpos * wdqReadFile.Header.Channels, SeekOrigin.Begin) 'Start at the last view point
                        wdqReadFile.ReadEu(dt1, CType(maxr * maxc, UInteger))
                    Catch
                        MessageBox.Show("Error #105, Invalid cursor position, no data available.", "WWB Export Error", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
                        Exit Sub
                    End Try

                End Try
                ' VarType 0 is Empty, so a buffer that never received data leaves the worksheet
                ' unchanged.
                If VarType(dt1) <> 0 Then ' check if it is other than empty condition 
                    index = 0
                    j = 0
                    Dim readindex As Integer = 0
                    ' Value index advances once per column, so readindex equals j*maxc+index: with
                    ' maxc 4, row 2 column 1 reads dt1(9).
                    For j = 0 To maxr - 1
                        setProgressBarValue(j + 1)
                        For index = 0 To maxc - 1

                            Try
                                ' Data columns follow the enabled stamp columns: with relative and
                                ' date-time stamps on, channel 0 goes to column 2.
                                tempArray(j + extraRows, index + RelativeTimeStamp + outputDateTime + outputTimeOnly) = dt1(readindex)
                            Catch
                                'This exception seems to be a memory allocation issue.
                                'Its not helpful to try clearing out the memory or running garbage collection.
                                MsgBox("Error #110, WWB Export error.  Do not use Excel during export.", MsgBoxStyle.OkOnly, ("WWB Export Error"))
                                End
                            End Try


                            'now check marks
                            While seekindex <= UBound(wdqReadFile.Marks)
                                ' seekindex starts at 0 on every call and only moves forward. It
                                ' first skips marks that lie before the window, stopping at the
                                ' last mark, so marks are matched in stored order and a mark
                                ' listed after a later one is missed.
                                If (wdqReadFile.Marks(seekindex).Sample < (curpos * wdqReadFile.Header.Channels)) And (seekindex + 1) <= (UBound(wdqReadFile.Marks)) Then
                                    seekindex += 1
                                Else
                                    ' A mark is handled only when its absolute sample equals the
                                    ' current value's; seekindex then moves on. Exit While runs in
                                    ' every case, so at most one mark is handled per value, and a
                                    ' later mark at the same sample waits for a later value, where
                                    ' it no longer matches.
                                    If wdqReadFile.Marks(seekindex).Sample = readindex + (curpos * wdqReadFile.Header.Channels) Then
                                        ' A mark whose timestamp is not the 1/1/1970 value
                                        ' restarts the running time. Its "Resume" text is written
                                        ' only if the time actually differs from the running time.
                                        If wdqReadFile.Marks(seekindex).Timestamp <> CDate("1/1/1970") Then
                                            If wdqReadFile.Marks(seekindex).Timestamp <> tme_StartedWWB Then  'used to be old date
                                                tme_StartedWWB = wdqReadFile.Marks(seekindex).Timestamp
                                                If optLocalTime.Checked = True Then

                                                    tme_StartedWWB = tme_StartedWWB.ToLocalTime

                                                End If

                                                evm = "Resume"
                                                ' The Sample value is used as a Boolean, so a mark
                                                ' at sample 0 resets the time but writes no "Resume"
                                                ' text.
                                                If wdqReadFile.Marks(seekindex).Sample Then
                                                    If EMOneChannel And EventMarkerChannelOnly = 1 Then
                                                        ' The one-channel "Resume" text lands in that mode's
                                                        ' marker column only when the chosen channel is 1.
                                                        ' Worksheet cells are 1-based, hence the +1 when
                                                        ' highlighting.
                                                        tempArray(j + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1) = evm
                                                        If EMHighlight Then
                                                            WdqRange.Cells(j + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1 + 1).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                        End If
                                                    ElseIf EMAll Then
                                                        tempArray(j + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1 - 1) = evm
                                                        If EMHighlight Then
                                                            WdqRange.Cells(j + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Ordinal string comparison: a comment sorting after a
                                            ' space counts as text. A comment that is exactly " "
                                            ' falls to the slope branch, whose conditions both
                                            ' need Comment < " ", so nothing is written.
                                            If (wdqReadFile.Marks(seekindex).Comment > " ") Then
                                                evm = wdqReadFile.Marks(seekindex).Comment
                                                If EMComment Then
                                                    ' With maxc 4, relative and date-time stamps and the
                                                    ' marker flag on, the comment column index is
                                                    ' 4+1+1+1-1 = 6, right after the data columns 2 to
                                                    ' 5.
                                                    tempArray(j + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly - 1) = evm
                                                    If EMHighlight Then
                                                        WdqRange.Cells(j + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                    End If
                                                End If
                                            Else
                                                ' The channel of the mark comes from its sample
                                                ' index: with 4 channels, sample 10 is channel 2.
                                                chnl = wdqReadFile.Marks(seekindex).Sample Mod wdqReadFile.Header.Channels
                                                If wdqReadFile.Marks(seekindex).Slope = MarkSlope.Rising Then
                                                    slopeTemp = "+"
                                                Else : slopeTemp = "-"
                                                End If
                                                evm = slopeTemp
                                                If EMAll And (wdqReadFile.Marks(seekindex).Comment < " ") Then
                                                    ' Each channel has its own marker column after the
                                                    ' comment column: in the example above channel 0 is
                                                    ' column 7 and channel 3 is column 10.
                                                    tempArray(j + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + chnl - 1) = evm
                                                    If EMHighlight Then
                                                        WdqRange.Cells(j + 1 + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + chnl).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                    End If
                                                ElseIf EMOneChannel And (chnl + 1) = EventMarkerChannelOnly And (wdqReadFile.Marks(seekindex).Comment < " ") Then
                                                    tempArray(j + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly) = evm
                                                    If EMHighlight Then
                                                        WdqRange.Cells(j + 1 + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + 1).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        seekindex += 1
                                    End If
                                    Exit While
                                End If
                            End While
                            readindex += 1
                        Next
                        ' Relative time counts from the first row of this window, not the file
                        ' start: with WWBTimePointer 0.001 and maxc 4, rows read 0.000000,
                        ' 0.004000, 0.008000.
                        If chkRelativeTimeStamp.Checked = True Then
                            tempArray(j + extraRows, RelativeTimeStamp - 1) = Format(ExportCursorTimeAdj, "0.000000")
                            ExportCursorTimeAdj += WWBTimePointer * maxc
                        End If
                        If chkDateTime.Checked = True Then
                            ' Stamps are written after the row's values, so a resume mark found in
                            ' this row gives the row the mark's time.
                            tempArray(j + extraRows, RelativeTimeStamp + outputDateTime - 1) = tme_StartedWWB.ToString(sDateTimeFormat)
                        End If
                        If chkTimeOnly.Checked = True Then
                            tempArray(j + extraRows, RelativeTimeStamp + outputDateTime + outputTimeOnly - 1) = tme_StartedWWB.ToString(sTimeOnly)
                        End If
                        If chkDateTime.Checked = True Or chkTimeOnly.Checked = True Then
                            ' The clock advances only when a date or time column is shown; a
                            ' resume mark replaces it outright.
                            tme_StartedWWB = tme_StartedWWB.AddSeconds(1 / timpoint)
                        End If

                    Next
                    'copy data to worksheet 

                    numRows = UBound(tempArray, 1)
                    ' The range is UBound rows tall, which covers the header and RowsToFill data
                    ' rows and leaves out the spare last array row. These sizes are kept for
                    ' clearing the highlight on the next call.
                    numColumns = UBound(tempArray, 2) + 1
                    WdqRange.Cells.Range("A1").Resize(numRows, numColumns).Value = tempArray
                    WdqRange.Columns.AutoFit()

                End If
            End If
        Else
            ' Marker mode keeps rows from the marker to the cursor on the sheet and extends or
            ' trims them as the cursor moves.
            If rdTMCursor.Checked = True Then
                'This is now import from marker instead
                If curpos >= timpos And timpos >= 0 Then 'rotates and displays data
                    If curpos <> oldcurpos Or curposMoved = False Then
                        curposMoved = True
                        ' oldcurpos 0 is taken as nothing shown yet, so reading starts at the
                        ' marker row.
                        If oldcurpos = 0 Then
                            oldcurpos = timpos
                            setProgressBarMax((curpos - timpos))

                        ElseIf curpos > oldcurpos Then
                            setProgressBarMax(curpos - oldcurpos)
                        Else
                            setProgressBarMax((oldcurpos - curpos))
                        End If
                        'copy header information
                        Array.Copy(tempHeaderArray, tempArray, tempHeaderArray.Length)
                        ' Forward move: rows from oldcurpos to curpos are read, the row at
                        ' oldcurpos again with them.
                        If curpos >= oldcurpos Then
                            WWBTimePointerIncrement = WWBTimePointer * (oldcurpos * wdqReadFile.Header.Channels)
                            ' Because the row at oldcurpos is read again, the relative time steps
                            ' back one row to restamp it. Marker 100, first cursor 105: rows get
                            ' steps 0 to 5 and Adj ends at 6. Cursor 108: Adj drops to 5, row 105
                            ' keeps 5, and rows 106 to 108 get 6 to 8.
                            If Not WWBTimePointerIncrementAdj = 0 Then
                                WWBTimePointerIncrementAdj -= (WWBTimePointer * maxc)
                            End If

                            tme_StartedWWB = tme_StartedWWB.AddSeconds(WWBTimePointerIncrement)

                            ' Selects the worksheet row for the cursor.
                            WdqRange.Rows((curpos - timpos) + 1).Select()

                            Try
                                wdqReadFile.Seek(oldcurpos * wdqReadFile.Header.Channels, SeekOrigin.Begin)
                            Catch
                                MessageBox.Show("Error #104, Cannot seek file position.", "WWB Export Error", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
                                Exit Sub
                            End Try

                            Try
                                ' Reads every row from oldcurpos to curpos inclusive: 105 to 108
                                ' is 4 rows.
                                wdqReadFile.ReadEu(dt1, (((curpos - oldcurpos) + 1) * wdqReadFile.Header.Channels))
                            Catch
                                MessageBox.Show("Error #105, Invalid cursor position, no data available.", "WWB Export Error", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
                                Exit Sub
                            End Try
                            If VarType(dt1) <> 0 Then ' check if it is other than empty condition

                                index = 0
                                j = 0
                                Dim readindex As Integer = 0
                                ' After this loop j is one past its last value, which the sizing
                                ' after it relies on.
                                For j = 0 To (curpos - oldcurpos)
                                    If (curpos - oldcurpos = 0) Then 'if they are the same set to 1
                                        setProgressBarMax(1)
                                        setProgressBarValue(1)
                                    Else
                                        setProgressBarValue(j) 'cursor pos should move progress
                                    End If
                                    For index = 0 To maxc - 1
                                        ' Row position is measured from the marker: marker 100,
                                        ' extraRows 2, file row 106 goes to array row 8.
                                        tempArray((oldcurpos - timpos) + j + extraRows, index + RelativeTimeStamp + outputDateTime + outputTimeOnly) = dt1(readindex)
                                        'now check marks
                                        While seekindex <= UBound(wdqReadFile.Marks)
                                            ' Same mark scan as in cursor mode, with the window
                                            ' starting at oldcurpos.
                                            If wdqReadFile.Marks(seekindex).Sample < (oldcurpos * wdqReadFile.Header.Channels) And (seekindex + 1) <= (UBound(wdqReadFile.Marks)) Then
                                                seekindex += 1
                                            Else
                                                If wdqReadFile.Marks(seekindex).Sample = readindex + (oldcurpos * wdqReadFile.Header.Channels) Then
                                                    If wdqReadFile.Marks(seekindex).Timestamp <> CDate("1/1/1970") Then
                                                        If wdqReadFile.Marks(seekindex).Timestamp <> tme_StartedWWB Then
                                                            tme_StartedWWB = wdqReadFile.Marks(seekindex).Timestamp
                                                            If optLocalTime.Checked = True Then
                                                                tme_StartedWWB = tme_StartedWWB.ToLocalTime

                                                            End If
                                                            evm = "Resume"
                                                            If wdqReadFile.Marks(seekindex).Sample Then
                                                                If EMOneChannel And EventMarkerChannelOnly = 1 Then
                                                                    tempArray((oldcurpos - timpos) + j + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1) = evm
                                                                    If EMHighlight Then
                                                                        WdqRange.Cells((oldcurpos - timpos) + j + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1 + 1).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                                    End If
                                                                ElseIf EMAll Then
                                                                    tempArray((oldcurpos - timpos) + j + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1 - 1) = evm
                                                                    If EMHighlight Then
                                                                        WdqRange.Cells((oldcurpos - timpos) + j + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        If (wdqReadFile.Marks(seekindex).Comment > " ") Then
                                                            evm = wdqReadFile.Marks(seekindex).Comment
                                                            If EMComment Then
                                                                tempArray((oldcurpos - timpos) + j + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly - 1) = evm
                                                                If EMHighlight Then
                                                                    WdqRange.Cells((oldcurpos - timpos) + j + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                                End If
                                                            End If
                                                        Else
                                                            chnl = wdqReadFile.Marks(seekindex).Sample Mod wdqReadFile.Header.Channels
                                                            If wdqReadFile.Marks(seekindex).Slope = MarkSlope.Rising Then
                                                                slopeTemp = "+"
                                                            Else : slopeTemp = "-"
                                                            End If
                                                            evm = slopeTemp
                                                            If EMAll And (wdqReadFile.Marks(seekindex).Comment < " ") Then
                                                                tempArray((oldcurpos - timpos) + j + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + chnl - 1) = evm
                                                                If EMHighlight Then
                                                                    WdqRange.Cells((oldcurpos - timpos) + j + 1 + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + chnl).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                                End If
                                                            ElseIf EMOneChannel And (chnl + 1) = EventMarkerChannelOnly And (wdqReadFile.Marks(seekindex).Comment < " ") Then
                                                                tempArray((oldcurpos - timpos) + j + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly) = evm
                                                                If EMHighlight Then
                                                                    WdqRange.Cells((oldcurpos - timpos) + j + 1 + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + 1).interior.Color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                    seekindex += 1
                                                End If
                                                Exit While
                                            End If
                                        End While
                                        readindex += 1
                                    Next

                                    If chkRelativeTimeStamp.Checked = True Then
                                        ' WWBTimePointerIncrementAdj carries over between calls,
                                        ' so relative time keeps counting from the marker row.
                                        tempArray((oldcurpos - timpos) + j + extraRows, RelativeTimeStamp - 1) = Format(WWBTimePointerIncrementAdj, "0.000000")
                                        WWBTimePointerIncrementAdj += (WWBTimePointer * maxc)
                                    End If
                                    If chkDateTime.Checked = True Then
                                        tempArray((oldcurpos - timpos) + j + extraRows, RelativeTimeStamp + outputDateTime - 1) = tme_StartedWWB.ToString(sDateTimeFormat)
                                    End If
                                    If chkTimeOnly.Checked = True Then
                                        tempArray((oldcurpos - timpos) + j + extraRows, RelativeTimeStamp + outputDateTime + outputTimeOnly - 1) = tme_StartedWWB.ToString(sTimeOnly)
                                    End If
                                    If chkDateTime.Checked = True Or chkTimeOnly.Checked = True Then
                                        tme_StartedWWB = tme_StartedWWB.AddSeconds(1 / timpoint)
                                    End If

                                Next
                                'copy data to worksheet 

                                numRows = UBound(tempArray, 1)
                                numColumns = UBound(tempArray, 2)
                                ReDim tempArrayEU(((oldcurpos - timpos) + j + extraRows), numColumns)
                                Array.Copy(tempArray, tempArrayEU, tempArrayEU.Length)

                                Try

                                    ' Writes only the used rows.
                                    WdqRange.Cells.Range("A1").Resize(((oldcurpos - timpos) + j + extraRows), numColumns + 1).Value = tempArrayEU
                                    WdqRange.Columns.AutoFit()
                                Catch ex As Exception
                                    MsgBox(ex.ToString, MsgBoxStyle.OkOnly, ("WWB Export Error"))
                                End Try
                            End If
                        Else
                            ' Backward move: rows beyond the cursor are cleared. Marker 100, old
                            ' cursor 108, cursor 104, extraRows 2 clears sheet rows 8 to 11
                            ' (positions 105 to 108) and keeps the row for 104.
                            If curpos <> oldcurpos And oldcurpos > timpos Then
                                numRows = (((curpos - timpos)) + 2) + extraRows
                                If numRows < 0 Then
                                    numRows = 1
                                End If
                                numColumns = (oldcurpos - timpos) + 1 + extraRows
                                tempRange = CStr(numRows) + ":" + CStr(numColumns)
                                ' Takes back one row step per cleared row, 4 in the example, so
                                ' Adj again holds the time of the row after 104 in the example.
                                ' The next forward read steps back once more to restamp row 104.
                                WWBTimePointerIncrementAdj -= ((numColumns - numRows) + 1) * (WWBTimePointer * maxc)
                                WdqRange.Rows(tempRange).ClearContents()
                                WdqRange.Rows(numRows).select()  'This code was used to adjust the height of the bottom row.
                                If EMHighlight And numRows > 0 Then
                                    WdqRange.Rows(tempRange).interior.ColorIndex = Excel.Constants.xlNone
                                End If
                                ' Nothing is read on a backward move, so the progress bar is set
                                ' straight to full.
                                setProgressBarValue(currentProgressBarMax)
                            End If
                        End If
                    End If
                    ' Records the handled position for every cursor at or after the marker.
                    oldcurpos = curpos
                Else
                    ' Cursor moved before the marker: rows after the marker row are cleared and
                    ' the relative time restarts. oldcurpos 0 makes the next move past the marker
                    ' rebuild from the marker.
                    If curpos <> timpos And oldcurpos >= timpos And timpos <> -1 Then
                        WWBTimePointerIncrementAdj = 0
                        numRows = 2 + extraRows
                        numColumns = (oldcurpos - timpos) + 1 + extraRows
                        tempRange = CStr(numRows) + ":" + CStr(numColumns)
                        WdqRange.Rows(tempRange).ClearContents()
                        WdqRange.Rows(numRows).select()
                        If EMHighlight And numRows > 0 Then
                            WdqRange.Rows(tempRange).interior.ColorIndex = Excel.Constants.xlNone
                        End If
                        oldcurpos = 0
                    End If
                End If

            End If
        End If
    End Sub
#End Region

End Class
