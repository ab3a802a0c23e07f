' Loads every sample of a WinDaq recording into the form's tempArray and writes that array to the
' Excel sheet in a single block. ImportEntireFile caps the row count at the worksheet's row limit
' and copies the prepared header rows to the top. It then rewinds the file, reads the values in
' engineering units with ReadEu, and spreads the interleaved values across rows, one row per
' sample time. Optional time columns come before the channel columns and event-marker columns come
' after them; marker cells can be coloured on WdqRange while the array is filled. Option Strict
' Off is what lets late-bound Excel calls such as Cells(...).interior.color compile.
Option Strict Off
Option Explicit On
Imports Pribero.Files
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class frmMainXL
    Inherits System.Windows.Forms.Form


    Private Sub ImportEntireFile()
        Dim i As Integer
        Dim j As Short
        Dim RelativeTimeStamp As Short
        Dim outputDateTime As Short
        Dim outputEventMarker As Short
        Dim outputTimeOnly As Short
        Dim outputEM1 As Short
        Dim i1 As Short
        Dim iSkip As Long
        Dim EMString As String
        Dim EMNumber As String
        Dim EMChannel As Double
        RelativeTimeStamp = 0
        outputDateTime = 0
        outputEventMarker = 0
        outputTimeOnly = 0
        i1 = 1
        outputEM1 = 0
        ' Each enabled option sets its flag to 1, and summing flags gives a column offset.
        ' Example: with the relative timestamp and date-time options checked and time-only
        ' unchecked, channel 0 lands in column 2 (0-based).
        If chkRelativeTimeStamp.Checked = True Then RelativeTimeStamp = 1
        If chkDateTime.Checked = True Then outputDateTime = 1
        If chkEventMarker.Checked = True Then outputEventMarker = 1
        If chkTimeOnly.Checked = True Then outputTimeOnly = 1
        ' outputEM1 shifts the resume and slope marker columns one place right, leaving room for
        ' the comment column before them.
        If optEMAll.Checked = True Then outputEM1 = 1
        Dim headerRows As Integer
        headerRows = UBound(tempHeaderArray, 1) + 1 'количество строк в заголовке

        Dim numRowsLimit As Integer = xlsSheet.Rows.Count  'лимит строк в эксель (разный для разных версий экселя)
        Dim numRows As Integer 'кол-во строк с данными в файле
        ' Compares rows per channel with the sheet's row limit. With a limit of 65,536, 4 channels
        ' and 400,000 samples give 100,000 rows, so the import is truncated. The same test is
        ' repeated below to choose how many values to read.
        If (numSamples / wdqReadFile.Header.Channels) > numRowsLimit Then ' проверка файла на превышение лимита
            MsgBox("Warning! File Size is greater than row limit in Excel.  Data import will stop at worksheet row limit. The row limit for your version of Excel is " & numRowsLimit & "." & vbNewLine & vbNewLine & "To export the entire file as a .csv file for Excel, in WWB go to File - Save As.", MsgBoxStyle.OkOnly, "WWB Export Error")
            ' The header rows take part of the sheet's limit, so only the remaining rows are used
            ' for data. numRows is the last data row's index, as below.
            numRows = numRowsLimit - headerRows - 1 'кол-во строк с данными, которое можно загрузить в ёкс
            ' ReDim without Preserve clears tempArray, so the header copy has to come after this.
            ReDim tempArray(numRowsLimit, (maxc + extraColumns - 1))
        Else
            ' Index of the last data row. For example, 1000 samples over 4 channels give rows 0 to
            ' 249.
            numRows = numSamples / maxc - 1 'если превышение не произошло, то импортируем весь файл в массив
        End If
        setProgressBarMax(numRows)
        ' Array.Copy treats both 2-D arrays as one flat row-major sequence, so the header rows
        ' fill the top rows only when both arrays have the same column count.
        Array.Copy(tempHeaderArray, tempArray, tempHeaderArray.Length) ' записываем в temp практически пустой массив, в котором только строки заголовка

        Try
            ' A failed seek only shows a message, and the read below still runs.
            wdqReadFile.Seek(0, IO.SeekOrigin.Begin) ' ставим указатель чтения в начало файла
        Catch
            MessageBox.Show("Error #104, Cannot seek file position.", "WWB Export Error", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, System.Windows.Forms.MessageBoxOptions.ServiceNotification, False)
        End Try

        If (numSamples / wdqReadFile.Header.Channels) > numRowsLimit Then ' проверка файла на превышение лимита
            ' numRows is the last row index, so (numRows + 1) rows times the channel count is the
            ' number of values requested.
            Try
                'numRows по умолчанию хранится в [количество отсчётов на канал]. Здесь в методе readEU мы явно указываем количество отсчётов для считывания. То есть в строку задаём количество отсчётов на канал (numRows), умноженным на количество каналов
                wdqReadFile.ReadEu(dt1, (numRows + 1) * wdqReadFile.Header.Channels) 'читаем из файла numRows * количество каналов
            Catch ex As Exception
                MsgBox("Error #103, Cannot read entire file. " & ex.Message, MsgBoxStyle.OkOnly, "WWB Export Error")
                Exit Sub
            End Try
        Else
            Try
                ' In the untruncated case the whole file, numSamples values, is read.
                wdqReadFile.ReadEu(dt1, numSamples)
            Catch ex As Exception
                MsgBox("Error #103, Cannot read entire file. " & ex.Message, MsgBoxStyle.OkOnly, "WWB Export Error")
                Exit Sub
            End Try
        End If

        Dim sampleRate As Double
        ' Per-channel rate. A header rate of 1000 over 4 channels gives 250 Hz, a step of 0.004 s
        ' per row.
        sampleRate = wdqReadFile.Header.SampleRate / wdqReadFile.Header.Channels

        ' VarType 0 means Empty. If ReadEu left dt1 unset, no data rows are filled and only the
        ' header reaches the sheet.
        If VarType(dt1) <> 0 Then ' проверка, чтобы массив dt1 в котором хранятся данные оказался не пустым
            iSkip = 0 ' ставим указатель в массиве dt1 на 0

            Dim dTimestamp As Double
            dTimestamp = 0
            Dim dt As Date
            ' Running wall-clock time for the date and time columns. It starts at the recording's
            ' start time and is converted to local time when that option is selected.
            dt = wdqReadFile.Header.TimeStarted
            If optLocalTime.Checked Then
                dt = dt.ToLocalTime
            End If 'конец проверки 

            For i = 0 To numRows 'в цикле проходим по строкам с данными
                setProgressBarValue(i) 'увеличиваем прогрессбар

                ' dt1 holds channel values interleaved, and iSkip advances once per value, so row
                ' i, channel j reads dt1(i * maxc + j).
                For j = 0 To maxc - 1 'maxc - количество каналов, соответственно в цикле проходим по каждому каналу
                    Try
                        ' End in these handlers terminates the whole application immediately
                        ' rather than just leaving this sub.
                        tempArray(i + extraRows, j + RelativeTimeStamp + outputDateTime + outputTimeOnly) = dt1(iSkip) 'в альтернативный массив записываем данные из основного массива по отдельным ячейкам 
                    Catch
                        MsgBox("Error #106, WWB Export error.  Do not use Excel during export.", MsgBoxStyle.OkOnly, "WWB Export Error")
                        End
                    End Try

                    'EVENT MARKER
                    'проверяем реальное количество маркеров (их количество записано в Marks.Length),
                    'если i1-ый маркер не выходит за это количество
                    If i1 <= UBound(wdqReadFile.Marks, 1) Then
                        ' i1 walks Marks from index 1. A mark is consumed only when iSkip reaches
                        ' its Sample, and at most one mark per value, so marks are taken in
                        ' ascending Sample order.
                        If wdqReadFile.Marks(i1).Sample = iSkip Then 'если i1-ый маркер равен тому кадру, который сейчас проверяется
                            ' A timestamp other than 1/1/1970 marks a resume point. dt is resynced
                            ' to it, and "Resume" is written only when that time differs from the
                            ' running dt.
                            If (wdqReadFile.Marks(i1).Timestamp <> CDate("1/1/1970")) Then
                                If wdqReadFile.Marks(i1).Timestamp <> dt Then 'если сдвинулось время
                                    dt = wdqReadFile.Marks(i1).Timestamp
                                    If optLocalTime.Checked Then
                                        dt = dt.ToLocalTime
                                    End If
                                    'EVENT MARKER
                                    EMString = "Resume"
                                    EMNumber = CStr(wdqReadFile.Marks(i1).Timestamp)
                                    If EMAll = True Then
                                        tempArray(i + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1 - 1) = EMString
                                        If EMHighlight = True Then
                                            ' Cells is 1-based, so its row and column are each one
                                            ' more than the 0-based tempArray indices. Colour is
                                            ' applied to the sheet at once, while the values
                                            ' arrive later in the block write.
                                            WdqRange.Cells(i + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1).interior.color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                        End If
                                    ElseIf EMOneChannel = True And EventMarkerChannelOnly = 1 Then
                                        tempArray(i + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1) = EMString
                                        If EMHighlight = True Then
                                            WdqRange.Cells(i + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + outputEM1 + 1).interior.color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                        End If
                                    End If
                                End If
                            Else
                                ' An epoch-stamped mark whose text compares greater than a space
                                ' is a comment. It goes in the column just left of the outputEM1
                                ' shift.
                                If wdqReadFile.Marks(i1).Comment > " " Then 'если пометка имеет комент, а не дату
                                    EMString = wdqReadFile.Marks(i1).Comment
                                    If EMComment = True Then
                                        tempArray(i + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly - 1) = EMString
                                        If EMHighlight = True Then
                                            WdqRange.Cells(i + 1 + extraRows, maxc + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly).interior.color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                        End If
                                    End If
                                Else
                                    'EVENT MARKER
                                    EMChannel = wdqReadFile.Marks(i1).Sample Mod wdqReadFile.Header.Channels
                                    ' Otherwise it is a channel edge mark. Its channel is Sample
                                    ' Mod Channels, so Sample 9 with 4 channels is channel 1. A
                                    ' slope of 1 gives "+" and any other slope gives "-".
                                    If wdqReadFile.Marks(i1).Slope = 1 Then
                                        EMNumber = "+"
                                    Else
                                        EMNumber = "-"
                                    End If
                                    EMString = EMNumber

                                    If EMAll = True Then
                                        ' In all-channel mode each channel has its own marker
                                        ' column, offset by EMChannel.
                                        tempArray(i + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + EMChannel - 1) = EMString
                                        If EMHighlight = True Then
                                            WdqRange.Cells(i + 1 + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + EMChannel).interior.color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                        End If
                                    ElseIf EMOneChannel = True And (EMChannel + 1) = EventMarkerChannelOnly Then
                                        ' In one-channel mode only marks whose 1-based channel
                                        ' (EMChannel + 1) equals EventMarkerChannelOnly are
                                        ' written, all into one column.
                                        tempArray(i + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly) = EMString
                                        If EMHighlight = True Then
                                            WdqRange.Cells(i + 1 + extraRows, maxc + outputEM1 + RelativeTimeStamp + outputDateTime + outputEventMarker + outputTimeOnly + 1).interior.color = RGB(ColorDialogEM.Color.R, ColorDialogEM.Color.G, ColorDialogEM.Color.B)
                                        End If
                                    End If
                                End If
                            End If
                            ' The index advances only after a match, so a mark is never applied
                            ' twice.
                            i1 = i1 + 1
                        End If
                    End If
                    iSkip = iSkip + 1
                Next j
                If chkRelativeTimeStamp.Checked = True Then
                    Try
                        ' The relative-time column is index 0 when enabled, written with six
                        ' decimals. At 250 Hz, row 3 shows 0.012000.
                        tempArray(i + extraRows, RelativeTimeStamp - 1) = Format(dTimestamp, "0.000000")
                    Catch
                        MsgBox("Error #110, WWB Export error.  Do not use Excel during export.", MsgBoxStyle.OkOnly, "WWB Export Error")
                        End
                    End Try
                    dTimestamp = dTimestamp + (1 / sampleRate)
                End If

                If chkDateTime.Checked = True Then
                    Try
                        ' The date-time column sits right after the relative-time column, or at
                        ' index 0 if that column is off.
                        tempArray(i + extraRows, RelativeTimeStamp + outputDateTime - 1) = dt.ToString(sDateTimeFormat)
                    Catch
                        MsgBox("Error #110, WWB Export error.  Do not use Excel during export.", MsgBoxStyle.OkOnly, "WWB Export Error")
                        End
                    End Try
                End If
                If chkTimeOnly.Checked = True Then
                    Try
                        ' Time-only follows both of the columns above and uses the same running
                        ' dt.
                        tempArray(i + extraRows, RelativeTimeStamp + outputDateTime + outputTimeOnly - 1) = dt.ToString(sTimeOnly)
                    Catch
                        MsgBox("Error #110, WWB Export error.  Do not use Excel during export.", MsgBoxStyle.OkOnly, "WWB Export Error")
                        End
                    End Try
                End If
                If chkDateTime.Checked = True Or chkTimeOnly.Checked = True Then
                    ' dt advances one sample period per row. Resume marks inside the channel loop
                    ' can reset it.
                    dt = dt.AddSeconds(1 / sampleRate)
                End If
            Next i
        End If
        ' Me.numRows is the form's field, not the local row counter above. It is set from
        ' tempArray's upper bound.
        Me.numRows = UBound(tempArray, 1)
        numColumns = UBound(tempArray, 2) + 1

        Try
            ' The whole 2-D array is assigned to a range anchored at A1 in one Value write instead
            ' of writing cell by cell.
            WdqRange.Cells.Range("A1").Resize(Me.numRows, numColumns).Value = tempArray
            WdqRange.Columns.AutoFit()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, "WWB Export Error")
        End Try

        ' This flag is set even when the sheet write failed, because that handler only shows the
        ' error.
        EntireFileDone = True
    End Sub
End Class
