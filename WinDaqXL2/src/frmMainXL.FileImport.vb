Imports Pribero.Files.Wdq
Imports System.IO
Imports Microsoft.Office.Interop

Partial Public Class frmMainXL
    Inherits System.Windows.Forms.Form

    '***********************************************************************

    'wdq file object variables

    'Excel Object Data
    '**********************************************************************************

    '*** establish maximum possible row value, etc.
    Public Sub WWBFileImport()

        ' Halving _DataSize gives the sample count over all channels. For example, 8000 gives 4000
        ' samples, and with 4 channels maxPossibleRows is 1000.
        numSamples = wdqReadFile.Header._DataSize / 2
        ReDim dt1(numSamples)
        maxPossibleRows = (numSamples / wdqReadFile.Header.Channels)
        maxc = wdqReadFile.Header.Channels
        ' The sample rate passes through a string and back to Double under the current culture. A
        ' rate of 100 gives 0.01.
        WWBTimePointer = 1 / wdqReadFile.Header.SampleRate.ToString
        Dim scdif, rwdif, scolrem As Integer
        Dim chn As Short
        Dim col2 As Integer
        Dim workbookFile As FileStream
        Dim ex As Exception
        Dim tzString As String
        Dim Row As Integer

        If backClicked = False Then
            'open a new spreadsheet, or re-open same spreadsheet
            If chkExistingSheet.Checked = True Then
                'check directory for the existing spreadsheet
                Try
                    ' Opening with FileShare.None succeeds only when no other process holds the
                    ' file. If it throws, for example because Excel already has the workbook open,
                    ' the Catch attaches to that running Excel and workbook and jumps to
                    ' WorksheetName, skipping AppActivate.
                    workbookFile = File.Open(txtExistingSheet.Text, FileMode.Open, FileAccess.Read, FileShare.None)
                    workbookFile.Close()
                    workbookFile = Nothing
                Catch ex
                    'open existing excel file; when Excel does not hold it, it is opened below
                    Try
                        xlsApp = GetObject(, "Excel.Application")
                        xlsWB = GetObject(txtExistingSheet.Text)
                        xlsSheet = xlsWB.Worksheets(1)
                        GoTo WorksheetName
                    Catch
                    End Try
                End Try
                'establish new xls handles, open/attach to existing spreadsheet
                Try
                    ' Any failure creating the instance or opening the workbook is reported as
                    ' Excel missing, and End stops the whole program.
                    xlsApp = CreateObject("Excel.Application")
                    xlsWB = xlsApp.Workbooks.Open(txtExistingSheet.Text)
                    xlsSheet = xlsWB.Worksheets(1)
                    xlsApp.Visible = True
                Catch
                    MessageBox.Show("Excel Not Found.  Microsoft Excel is required to use the Export to Excel feature.", "Excel Not Found", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End
                End Try
            Else
                'establish new xls handles and new spreadsheet
                Try
                    xlsApp = CreateObject("Excel.Application")
                    xlsWB = xlsApp.Workbooks.Add
                    xlsSheet = xlsWB.Worksheets(1)
                    xlsApp.Visible = True
                Catch
                    MessageBox.Show("Excel Not Found.  Microsoft Excel is required to use the Export to Excel feature.", "Excel Not Found", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End
                End Try
            End If
        Else
            ' The previous Excel reference is dropped, and a fresh instance and workbook are
            ' created.
            If optBackNewWS.Checked = True Then
                xlsApp = Nothing
                'establish new xls handles and new spreadsheet
                xlsApp = CreateObject("Excel.Application")
                xlsWB = xlsApp.Workbooks.Add
                xlsSheet = xlsWB.Worksheets(1)
                xlsApp.Visible = True
            Else
                If optNewWSinCurrentExcel.Checked = True Then
                    ' If the user closed every workbook, the old xlsWB is no longer usable, so a
                    ' new instance is started instead.
                    If (xlsApp.Workbooks.Count) = 0 Then
                        'establish new xls handles and new spreadsheet
                        xlsApp = CreateObject("Excel.Application")
                        xlsWB = xlsApp.Workbooks.Add
                        xlsSheet = xlsWB.Worksheets(1)
                        xlsApp.Visible = True
                    Else
                        'add new worksheet to end of current workbook.
                        xlsSheet = xlsWB.Worksheets.Add
                    End If
                Else
                    If (xlsApp.Workbooks.Count) = 0 Then
                        'establish new xls handles and new spreadsheet
                        xlsApp = CreateObject("Excel.Application")
                        xlsWB = xlsApp.Workbooks.Add
                        xlsSheet = xlsWB.Worksheets(1)
                        xlsApp.Visible = True
                    Else
                        ' This reuses the same sheet and wipes all of its cells and formats.
                        xlsSheet.Cells.Clear()
                    End If
                End If
            End If
        End If

        If (rdEntireFile.Checked = False) Then
            ' AppActivate brings the window titled Wnd_name to the front, but only when the whole
            ' file is not being imported.
            AppActivate(Wnd_name)
        End If

' This is also reached by the GoTo from the Catch above when the workbook was already open.
WorksheetName:

        'name the worksheet if chkWorksheetName has been checked
        If chkWorksheetName.Checked = True Then
            Try
                ' Excel throws on names it rejects, such as duplicates or invalid characters. The
                ' sheet then keeps its default name.
                xlsSheet.Name = txtWorksheetName.Text
            Catch
                'I don't want a syntax or other error stopping the program.  Skip the naming.
            End Try
        End If

        'establish the number of extra header rows and columns
        'these vary depending on what "extras" are checked
        extraColumns = 0
        extraRows = 0
        If chkComment1.Checked = True Then
            extraRows = extraRows + 1
        End If
        If chkComment2.Checked = True Then
            extraRows = extraRows + 1
        End If
        If chkFileName.Checked = True Then
            extraRows = extraRows + 1
        End If
        If chkAnnotation.Checked = True Then
            extraRows = extraRows + 1
        End If
        If chkSampleRate.Checked = True Then
            extraRows = extraRows + 1
        End If
        If chkEU.Checked = True Then
            extraRows = extraRows + 1
        End If
        If chkRelativeTimeStamp.Checked = True Then
            extraColumns = extraColumns + 1
        End If
        If chkDateTime.Checked = True Then
            extraColumns = extraColumns + 1
        End If
        If chkEventMarker.Checked = True Then
            extraColumns = extraColumns + 1
        End If
        ' optEMAll adds one event column per channel, while optEMChannel adds a single column.
        If optEMAll.Checked = True Then
            extraColumns = extraColumns + wdqReadFile.Header.Channels
        End If
        If optEMChannel.Checked = True Then
            extraColumns = extraColumns + 1
        End If
        If chkTimeOnly.Checked = True Then
            extraColumns = extraColumns + 1
        End If
        ' Without the units row, the column titles take a row of their own.
        If chkEU.Checked = False And extraColumns > 0 Then
            extraRows = extraRows + 1
        End If


        'get the first column letter, convert to number
        'get the second column letter, adjust
        'add the listed number of rows to the starting cell (worksheet to be read)
        scs = UCase(Microsoft.VisualBasic.Left(StartCell, 1))
        ' The start column may be one or two letters. Anything else falls back to A, and
        ' two-letter columns above "HZ" in string order also reset to A.
        If scs < "A" Or scs > "Z" Then
            scs = "A"
        End If
        Dim tempScs As Object = UCase(Mid(StartCell, 2, 1))
        If (tempScs >= "A") And (tempScs <= "Z") Then
            scs = scs + tempScs
            If scs > "HZ" Then
                'limit starting column to 230 columns for simplicity
                scs = "A"
            End If
        End If
        tempScs = scs
        scdif = Len(StartCell)
        If (scdif < 2) Then
            StartCell = "A1"
        End If
        sci = Val(Microsoft.VisualBasic.Right(StartCell, Len(StartCell) - Len(scs)))
        ' The start row is limited to 1 through 100. For example, "C5" gives scs "C", sci 5 and
        ' tempScs "C5".
        If (sci < 1) Or (sci > 100) Then
            sci = 1
        End If
        tempScs = tempScs + LTrim(Str(sci))

        'convert the starting column letter to a number, to determine more than 26 columns
        If Len(scs) = 1 Then
            'column from 'scs' to number of channels in .wwb file
            rwdif = (Asc(scs) - 65) + maxc + extraColumns
            ' rwdif is the last column's number from 1; past Z the letters are its quotient and
            ' remainder from 0, so 27 is AA.
            If rwdif > 26 Then
                Dim tempQ As Double
                tempQ = (rwdif - 1) / 26
                scolrem = (rwdif - 1) Mod 26
                rwdif = Int(tempQ)
                RangeStr = tempScs + ":" + Convert.ToChar(65 + rwdif - 1) + Convert.ToChar(65 + scolrem) +
                    LTrim(Str(maxr + sci + extraRows))
            Else
                ' For example, with start "B3", 4 channels and 2 extra columns, the end column is
                ' Chr(66 + 4 - 1 + 2), which is "G". The last row is maxr + 3 + extraRows.
                RangeStr = tempScs + ":" + Convert.ToChar(Asc(scs) + maxc - 1 + extraColumns) +
                    LTrim(Str(maxr + sci + extraRows))
            End If
        Else
            rwdif = (Asc(Microsoft.VisualBasic.Right(scs, 1)) - 65) + maxc + extraColumns
            If rwdif > 26 Then
                Dim tempQ As Double
                tempQ = (rwdif - 1) / 26
                scolrem = (rwdif - 1) Mod 26
                rwdif = Int(tempQ)
                RangeStr = tempScs + ":" + Convert.ToChar(Asc(Microsoft.VisualBasic.Left(scs, 1)) + rwdif) + Convert.ToChar(65 + scolrem) +
                    LTrim(Str(maxr + sci + extraRows))
            Else
                RangeStr = tempScs + ":" + Convert.ToChar(Asc(Microsoft.VisualBasic.Left(scs, 1))) + Convert.ToChar(Asc(Microsoft.VisualBasic.Right(scs, 1)) +
                    maxc - 1 + extraColumns) + LTrim(Str(maxr + sci + extraRows))
            End If
        End If

        'set the Wdq Range object to the worksheet range to be read, then clear it
        WdqRange = xlsSheet.Range(RangeStr)
        ' The target range is cleared before anything is written into it.
        WdqRange.Clear()

        'establish the temporary array values.
        ReDim tempArray(numSamples / wdqReadFile.Header.Channels + extraRows, maxc + extraColumns - 1)
        ReDim tempHeaderArray(extraRows - 1, maxc + extraColumns - 1)

        'transfer the file header information to the temp header array
        'through X extra rows at top of worksheet
        Row = 0
        col2 = 1
        ' col2 is 1-based, which is why each write uses col2 - 1.
        If (chkFileName.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = wdqReadFile.Filename.ToString + " - " + wdqReadFile.Header.TimeStarted.ToString
            Row = Row + 1
        End If
        If (chkComment1.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = txtComment1.Text
            Row = Row + 1
        End If
        If (chkComment2.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = txtComment2.Text
            Row = Row + 1
        End If
        If (chkSampleRate.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = "Sample Rate: " + wdqReadFile.Header.SampleRate.ToString
            Row = Row + 1
        End If
        ' Annotations are shifted right by tCol, the number of time columns, so each one sits
        ' above its channel's data column. For example, with relative time and time-only checked,
        ' tCol is 2 and channel 0's annotation goes in column index 2.
        If (chkAnnotation.Checked = True) Then
            Dim tCol As Short
            If (chkRelativeTimeStamp.Checked = True) Then
                tCol = tCol + 1
            End If
            If (chkDateTime.Checked = True) Then
                tCol = tCol + 1
            End If
            If (chkTimeOnly.Checked = True) Then
                tCol = tCol + 1
            End If
            For chn = 0 To maxc - 1
                tempHeaderArray(Row, col2 - 1 + chn + tCol) = wdqReadFile.Channels(chn).Annotation
            Next
            Row = Row + 1
            chn = 0
        End If
        ' The column titles share the last header row with the units, or have it to themselves
        ' without them. Their order must match the extraColumns count: relative time, date, time
        ' stamp, units per channel, event comments, then event columns.
        If (chkRelativeTimeStamp.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = "Relative Time"
            col2 = col2 + 1
        End If
        If (chkDateTime.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = "Date"
            col2 = col2 + 1
        End If
        If (chkTimeOnly.Checked = True) Then
            If optUTC.Checked = True Then
                tzString = "UTC"
            Else
                tzString = "Local"
            End If
            tempHeaderArray(Row, col2 - 1) = "Time Stamp " + tzString
            col2 = col2 + 1
        End If
        If (chkEU.Checked = True) Then
            For chn = 0 To maxc - 1
                tempHeaderArray(Row, col2 - 1) = wdqReadFile.Channels(chn).Units
                col2 = col2 + 1
            Next
        Else
            col2 = col2 + maxc
        End If
        If (chkEventMarker.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = "Event Marker Comments"
            col2 = col2 + 1
        End If
        If (optEMAll.Checked = True) Then
            Dim EventMarkerChannelNum As Short = 0
            For EventMarkerChannelNum = 0 To wdqReadFile.Header.Channels - 1
                tempHeaderArray(Row, col2 - 1) = "Chn " & EventMarkerChannelNum + 1 & " Events"
                col2 = col2 + 1
            Next EventMarkerChannelNum
        End If
        If (optEMChannel.Checked = True) Then
            tempHeaderArray(Row, col2 - 1) = "Chn " & EventMarkerChannelOnly & " Events"
            col2 = col2 + 1
        End If

        ' The import runs from here only for the entire-file option.
        If (rdEntireFile.Checked = True) Then
            ImportEntireFile()
        End If

    End Sub

End Class
