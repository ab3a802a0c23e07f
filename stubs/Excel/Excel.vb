' Stand-in for Microsoft Excel (a host program; no interop package is served), with only the
' members WinDaqXL2 calls. Workbooks keep cell values and colours, and after every change each
' worksheet is written as "<workbook> - <worksheet>.csv", with its coloured cells as
' "<workbook> - <worksheet>.colors.csv" (address,colour), into the folder named by
' EXCEL_STANDIN_DIR (default: the current folder), so that a run can be read.

<ProgId("Excel.Application")>
Public Class Application
    Public Property Visible As Boolean
    Public ReadOnly Property Workbooks As New Workbooks()
End Class

Public Class Workbooks
    Private Shared _made As Integer
    Private ReadOnly _books As New List(Of Workbook)

    Public ReadOnly Property Count As Integer
        Get
            Return _books.Count
        End Get
    End Property

    Public Function Add() As Workbook
        _made += 1
        Return Keep(New Workbook("Book" & _made))
    End Function

    ' The workbook file itself is not read: it opens with one empty worksheet.
    Public Function Open(fileName As String) As Workbook
        Return Keep(New Workbook(Path.GetFileNameWithoutExtension(fileName)))
    End Function

    Private Function Keep(book As Workbook) As Workbook
        _books.Add(book)
        Return book
    End Function
End Class

Public Class Workbook
    Friend ReadOnly Name As String
    Public ReadOnly Property Worksheets As Sheets

    Friend Sub New(name As String)
        Me.Name = name
        Worksheets = New Sheets(Me)
        Worksheets.Add()
    End Sub
End Class

Public Class Sheets
    Private ReadOnly _book As Workbook
    Private ReadOnly _sheets As New List(Of Worksheet)

    Friend Sub New(book As Workbook)
        _book = book
    End Sub

    ' By position from 1.
    Default Public ReadOnly Property Item(index As Object) As Object
        Get
            ' A string such as a sheet name goes through CInt here and fails or picks a position,
            ' unlike Excel, which also looks worksheets up by name.
            Return _sheets(CInt(index) - 1)
        End Get
    End Property

    Public Function Add() As Object
        Dim number = _sheets.Count + 1
        While _sheets.Any(Function(s) s.Name = "Sheet" & number)
            number += 1
        End While
        Dim sheet As New Worksheet(_book, "Sheet" & number)
        _sheets.Add(sheet)
        sheet.Save()
        Return sheet
    End Function

    Friend Function Named(name As String) As Boolean
        Return _sheets.Any(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Class Worksheet
    Friend Const MaxRows As Integer = 1048576
    Friend Const MaxColumns As Integer = 16384
    Private ReadOnly _book As Workbook
    Private _name As String
    Private _file As String
    Friend ReadOnly Values As New Dictionary(Of Long, Object)
    Friend ReadOnly Colors As New Dictionary(Of Long, Integer)

    Friend Sub New(book As Workbook, name As String)
        _book = book
        _name = name
    End Sub

    ' Like Excel, refuses an empty, too long, duplicate or ill-formed name.
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If value = _name Then Return
            If value = "" OrElse value.Length > 31 OrElse value.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 OrElse _book.Worksheets.Named(value) Then
                Throw New COMException("That name is not valid for a worksheet.")
            End If
            If _file IsNot Nothing Then
                File.Delete(_file & ".csv")
                File.Delete(_file & ".colors.csv")
            End If
            _name = value
            Save()
        End Set
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, 1, 1, MaxRows, MaxColumns)
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(Me, 1, 1, MaxRows, MaxColumns, True)
        End Get
    End Property

    ' An address such as "C5", "B3:G102" or "3:102".
    Public Function Range(address As String) As Range
        Return Cells.Range(address)
    End Function

    Friend Shared Function Key(row As Integer, column As Integer) As Long
        Return CLng(row) * (MaxColumns + 1) + column
    End Function

    Friend Shared Function Address(key As Long) As String
        Dim column = CInt(key Mod (MaxColumns + 1))
        Dim letters = ""
        While column > 0
            letters = ChrW(AscW("A"c) + (column - 1) Mod 26) & letters
            column = (column - 1) \ 26
        End While
        Return letters & (key \ (MaxColumns + 1))
    End Function

    Private Shared Function Csv(value As Object) As String
        Dim text = Convert.ToString(value, CultureInfo.InvariantCulture)
        If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return text
        Return """" & text.Replace("""", """""") & """"
    End Function

    Friend Sub Save()
        Dim folder = Environment.GetEnvironmentVariable("EXCEL_STANDIN_DIR")
        _file = Path.Combine(If(String.IsNullOrEmpty(folder), Directory.GetCurrentDirectory(), folder), _book.Name & " - " & _name)
        Dim lastRow = If(Values.Count = 0, 0, CInt(Values.Keys.Max() \ (MaxColumns + 1)))
        Dim lastColumn = If(Values.Count = 0, 0, Values.Keys.Max(Function(k) CInt(k Mod (MaxColumns + 1))))
        Using csvFile As New StreamWriter(_file & ".csv")
            For row = 1 To lastRow
                Dim cells(lastColumn - 1) As String
                For column = 1 To lastColumn
                    Dim value As Object = Nothing
                    Values.TryGetValue(Key(row, column), value)
                    cells(column - 1) = Csv(value)
                Next
                csvFile.WriteLine(String.Join(",", cells))
            Next
        End Using
        File.WriteAllLines(_file & ".colors.csv", Colors.OrderBy(Function(c) c.Key).Select(Function(c) Address(c.Key) & "," & c.Value))
    End Sub
End Class

' A block of cells, or with byRows set the rows of the block (as Range.Rows gives them).
Public Class Range
    Private ReadOnly _sheet As Worksheet
    Private ReadOnly _top, _left, _rows, _columns As Integer
    Private ReadOnly _byRows As Boolean

    Friend Sub New(sheet As Worksheet, top As Integer, left As Integer, rows As Integer, columns As Integer, Optional byRows As Boolean = False)
        _sheet = sheet
        _top = top
        _left = left
        _rows = rows
        _columns = columns
        _byRows = byRows
    End Sub

    Private Iterator Function Keys() As IEnumerable(Of Long)
        For row = _top To _top + _rows - 1
            For column = _left To _left + _columns - 1
                Yield Worksheet.Key(row, column)
            Next
        Next
    End Function

    Private Sub Remove(Of T)(store As Dictionary(Of Long, T))
        Dim inside = New List(Of Long)(store.Keys.Where(
            Function(k) k \ (Worksheet.MaxColumns + 1) >= _top AndAlso k \ (Worksheet.MaxColumns + 1) < _top + _rows AndAlso
                        k Mod (Worksheet.MaxColumns + 1) >= _left AndAlso k Mod (Worksheet.MaxColumns + 1) < _left + _columns))
        For Each k In inside
            store.Remove(k)
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return If(_byRows, _rows, _rows * _columns)
        End Get
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(_sheet, _top, _left, _rows, _columns)
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(_sheet, _top, _left, _rows, _columns, True)
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            ' Gives the same block as Cells, so Columns.Count is rows times columns, unlike Excel,
            ' where it is the number of columns.
            Return Cells
        End Get
    End Property

    ' Cells(row, column) from 1 at the top left; on rows, Rows(n) or Rows("a:b").
    Default Public ReadOnly Property Item(row As Object, Optional column As Object = Nothing) As Range
        Get
            If _byRows Then
                Dim span = CStr(row).Split(":"c)
                Dim first = CInt(span(0))
                Return New Range(_sheet, _top + first - 1, _left, CInt(span(span.Length - 1)) - first + 1, _columns)
            End If
            Return New Range(_sheet, _top + CInt(row) - 1, _left + CInt(column) - 1, 1, 1)
        End Get
    End Property

    ' An address relative to the top left of this block, as Excel reads Range.Range.
    Public Function Range(address As String) As Range
        Dim corners = address.ToUpperInvariant().Split(":"c)
        If corners(0).All(AddressOf Char.IsDigit) Then Return Rows(address)
        Dim first = Corner(corners(0))
        Dim last = Corner(corners(corners.Length - 1))
        Return New Range(_sheet, _top + first.Item1 - 1, _left + first.Item2 - 1, last.Item1 - first.Item1 + 1, last.Item2 - first.Item2 + 1)
    End Function

    Private Shared Function Corner(cell As String) As Tuple(Of Integer, Integer)
        Dim letters = cell.TakeWhile(AddressOf Char.IsLetter).ToArray()
        Dim column = 0
        For Each letter In letters
            column = column * 26 + AscW(letter) - AscW("A"c) + 1
        Next
        Return Tuple.Create(CInt(cell.Substring(letters.Length)), column)
    End Function

    Public Function Resize(rows As Object, columns As Object) As Range
        Return New Range(_sheet, _top, _left, CInt(rows), CInt(columns))
    End Function

    ' A 2-D array fills the block from its top left; a single value fills every cell.
    Public WriteOnly Property Value As Object
        Set(v As Object)
            ' The stub's Value can only be set, unlike Excel's, which also reads a cell's value
            ' back.
            Dim grid = TryCast(v, Array)
            For row = 0 To _rows - 1
                For column = 0 To _columns - 1
                    Dim cell = If(grid Is Nothing, v, If(row <= grid.GetUpperBound(0) AndAlso column <= grid.GetUpperBound(1), grid.GetValue(row, column), Nothing))
                    Dim k = Worksheet.Key(_top + row, _left + column)
                    If cell Is Nothing OrElse TypeOf cell Is String AndAlso CStr(cell) = "" Then
                        _sheet.Values.Remove(k)
                    Else
                        _sheet.Values(k) = cell
                    End If
                Next
            Next
            _sheet.Save()
        End Set
    End Property

    Public ReadOnly Property Interior As New Interior(Me)

    Friend Sub Paint(color As Integer?)
        If color.HasValue Then
            For Each k In Keys()
                _sheet.Colors(k) = color.Value
            Next
        Else
            Remove(_sheet.Colors)
        End If
        _sheet.Save()
    End Sub

    Public Sub Clear()
        Remove(_sheet.Values)
        Paint(Nothing)
    End Sub

    Public Sub ClearContents()
        Remove(_sheet.Values)
        _sheet.Save()
    End Sub

    ''' <summary>
    ''' Does nothing in this stub, unlike Excel, which fits the column widths or row heights to
    ''' their contents.
    ''' </summary>
    Public Sub AutoFit()
    End Sub

    ''' <summary>
    ''' Does nothing in this stub, unlike Excel, which selects the range on the active sheet.
    ''' </summary>
    Public Sub [Select]()
    End Sub
End Class

Public Class Interior
    Private ReadOnly _range As Range

    Friend Sub New(range As Range)
        _range = range
    End Sub

    ' Colour as RGB() gives it.
    Public WriteOnly Property Color As Object
        Set(value As Object)
            _range.Paint(CInt(value))
        End Set
    End Property

    ' Only xlNone, which removes the colour, is used.
    Public WriteOnly Property ColorIndex As Object
        Set(value As Object)
            ' Ignores the value given and always removes the colour, unlike Excel, where any index
            ' other than xlNone sets a colour from the palette.
            _range.Paint(Nothing)
        End Set
    End Property
End Class

Public Enum Constants
    xlNone = -4142
End Enum
