' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel). Excel is a host program that
' can't run here, so this keeps a sheet's cells in memory with the members that the add-in calls,
' plus what the host example (stubs/ExcelHost) needs: a sheet opened from a CSV file, and events
' that tell it when the selection, a value or a fill changes. The sheet hides no rows or columns,
' so every cell is visible.
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlCellType
        xlCellTypeVisible = 12
    End Enum

    Public Enum XlDirection
        xlUp = -4162
    End Enum

    Public Class _Application
        Private _selection As Object

        Public Event SheetSelectionChange(ByVal Sh As Object, ByVal Target As Range)
        ' Raised when a value or a fill changes, so that the host's grid stays current.
        Public Event SheetChange(ByVal Sh As Object, ByVal Target As Range)

        Public Property ActiveSheet As Worksheet

        Public Property Selection As Object
            Get
                Return _selection
            End Get
            Set(ByVal value As Object)
                _selection = value
                RaiseEvent SheetSelectionChange(ActiveSheet, CType(value, Range))
            End Set
        End Property

        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Return ActiveSheet.Range(Cell1, Cell2)
            End Get
        End Property

        Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Get
                Return ActiveSheet.Cells(RowIndex, ColumnIndex)
            End Get
        End Property

        Friend Sub OnSheetChange(ByVal target As Range)
            RaiseEvent SheetChange(target.Worksheet, target)
        End Sub
    End Class

    Public Class Worksheet
        Public Const RowCount As Integer = 1048576
        Public Const ColumnCount As Integer = 16384

        Friend ReadOnly Application As _Application
        ' Cells that hold a value, and cells that have a fill (an Excel colour number), by Key(row, column).
        Friend ReadOnly Values As New Dictionary(Of Long, Object)
        Friend ReadOnly Fills As New Dictionary(Of Long, Integer)

        Public Property Name As String

        Public Sub New(ByVal application As _Application, ByVal name As String)
            Me.Application = application
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Opens a CSV file as Excel does: the sheet takes the file's name, numbers become Doubles,
        ''' it becomes the active sheet and A1 is selected.
        ''' </summary>
        Public Shared Function Open(ByVal application As _Application, ByVal path As String) As Worksheet
            Dim sheet As New Worksheet(application, IO.Path.GetFileNameWithoutExtension(path))
            Using parser As New TextFieldParser(path)
                parser.SetDelimiters(",")
                While Not parser.EndOfData
                    Dim row As Long = parser.LineNumber
                    Dim fields() As String = parser.ReadFields()
                    For column As Integer = 1 To fields.Length
                        Dim number As Double
                        If Double.TryParse(fields(column - 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                            sheet.Cells(CInt(row), column).Value = number
                        Else
                            sheet.Cells(CInt(row), column).Value = fields(column - 1)
                        End If
                    Next
                End While
            End Using
            application.ActiveSheet = sheet
            application.Selection = sheet.Cells(1, 1)
            Return sheet
        End Function

        Friend Shared Function Key(ByVal row As Integer, ByVal column As Integer) As Long
            Return CLng(row - 1) * ColumnCount + column - 1
        End Function

        Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Get
                Return New Range(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
            End Get
        End Property

        ''' <summary>
        ''' A range by its address ("$A$1", "A1:B3", "B:B") or by its corner cells, which may be
        ''' addresses or ranges.
        ''' </summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Dim first As Range = ToRange(Cell1)
                If Cell2 Is Nothing Then Return first
                Dim last As Range = ToRange(Cell2)
                Return New Range(Me, Math.Min(first.Row, last.Row), Math.Min(first.Column, last.Column),
                                 Math.Max(first.LastRow, last.LastRow), Math.Max(first.LastColumn, last.LastColumn))
            End Get
        End Property

        Private Function ToRange(ByVal cell As Object) As Range
            If TypeOf cell Is Range Then Return CType(cell, Range)
            Dim top As Integer = RowCount, left As Integer = ColumnCount, bottom As Integer = 1, right As Integer = 1
            For Each part As String In CStr(cell).Split(":"c)
                Dim m As Match = Regex.Match(part.Trim(), "^\$?([A-Za-z]{1,3})\$?([0-9]*)$")
                If Not m.Success Then Throw New ArgumentException("Not a cell address: " & CStr(cell))
                Dim column As Integer = 0
                For Each letter As Char In m.Groups(1).Value.ToUpperInvariant()
                    column = column * 26 + AscW(letter) - AscW("A"c) + 1
                Next
                ' A column without a row number ("B:B") spans the whole column.
                Dim rowFrom As Integer = If(m.Groups(2).Value = "", 1, CInt(m.Groups(2).Value))
                Dim rowTo As Integer = If(m.Groups(2).Value = "", RowCount, rowFrom)
                top = Math.Min(top, rowFrom) : bottom = Math.Max(bottom, rowTo)
                left = Math.Min(left, column) : right = Math.Max(right, column)
            Next
            Return New Range(Me, top, left, bottom, right)
        End Function

        ''' <summary>The block from the first to the last cell that holds a value; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If Values.Count = 0 Then Return Cells(1, 1)
                Dim rows = Values.Keys.Select(Function(k) CInt(k \ ColumnCount) + 1)
                Dim columns = Values.Keys.Select(Function(k) CInt(k Mod ColumnCount) + 1)
                Return New Range(Me, rows.Min(), columns.Min(), rows.Max(), columns.Max())
            End Get
        End Property
    End Class

    Public Class Range
        Implements IEnumerable

        Private Enum CountOf
            Cells
            Rows
            Columns
        End Enum

        Private ReadOnly _countOf As CountOf
        Public ReadOnly Property Worksheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Friend ReadOnly LastRow As Integer
        Friend ReadOnly LastColumn As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer)
            Me.New(sheet, top, left, bottom, right, CountOf.Cells)
        End Sub

        Private Sub New(ByVal sheet As Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer, ByVal countOf As CountOf)
            Worksheet = sheet
            Row = top
            Column = left
            LastRow = bottom
            LastColumn = right
            _countOf = countOf
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Worksheet, Row, Column, LastRow, LastColumn, CountOf.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Worksheet, Row, Column, LastRow, LastColumn, CountOf.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Worksheet, Row, Column, LastRow, LastColumn, CountOf.Columns)
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                Dim rowCount As Long = LastRow - Row + 1, columnCount As Long = LastColumn - Column + 1
                Select Case _countOf
                    Case CountOf.Rows : Return rowCount
                    Case CountOf.Columns : Return columnCount
                    Case Else : Return rowCount * columnCount
                End Select
            End Get
        End Property

        ''' <summary>"$A$1", "$A$1:$B$3", or "$B:$C" for whole columns.</summary>
        Public ReadOnly Property Address As String
            Get
                If Row = 1 AndAlso LastRow = Worksheet.RowCount Then Return "$" & ColumnName(Column) & ":$" & ColumnName(LastColumn)
                Dim first As String = "$" & ColumnName(Column) & "$" & Row
                If Row = LastRow AndAlso Column = LastColumn Then Return first
                Return first & ":$" & ColumnName(LastColumn) & "$" & LastRow
            End Get
        End Property

        Private Shared Function ColumnName(ByVal column As Integer) As String
            Dim name As String = ""
            While column > 0
                name = ChrW(AscW("A"c) + (column - 1) Mod 26) & name
                column = (column - 1) \ 26
            End While
            Return name
        End Function

        ''' <summary>The first cell's value: Nothing when empty, a Double for a number, else a String.</summary>
        Public Property Value As Object
            Get
                Dim found As Object = Nothing
                Worksheet.Values.TryGetValue(Worksheet.Key(Row, Column), found)
                Return found
            End Get
            Set(ByVal value As Object)
                For Each cell As Range In Me
                    Dim key As Long = Worksheet.Key(cell.Row, cell.Column)
                    If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                        Worksheet.Values.Remove(key)
                    Else
                        Worksheet.Values(key) = value
                    End If
                Next
                Worksheet.Application.OnSheetChange(Me)
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        ''' <summary>No cell of this sheet is hidden, so the visible cells are the whole range.</summary>
        Public Function SpecialCells(ByVal Type As XlCellType) As Range
            Return Cells
        End Function

        ''' <summary>
        ''' Ctrl+Up: from a cell with a value and one above it, the top of that block; otherwise the
        ''' next cell above with a value, or row 1.
        ''' </summary>
        Public Function [End](ByVal Direction As XlDirection) As Range
            Dim r As Integer = Row
            If r > 1 AndAlso HasValue(r) AndAlso HasValue(r - 1) Then
                While r > 1 AndAlso HasValue(r - 1)
                    r -= 1
                End While
            ElseIf r > 1 Then
                r -= 1
                While r > 1 AndAlso Not HasValue(r)
                    r -= 1
                End While
            End If
            Return Worksheet.Cells(r, Column)
        End Function

        Private Function HasValue(ByVal r As Integer) As Boolean
            Return Worksheet.Values.ContainsKey(Worksheet.Key(r, Column))
        End Function

        Public Sub [Select]()
            Worksheet.Application.Selection = Me
        End Sub

        ''' <summary>The range's cells one by one, row by row.</summary>
        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For r As Integer = Row To LastRow
                For c As Integer = Column To LastColumn
                    Yield Worksheet.Cells(r, c)
                Next
            Next
        End Function
    End Class

    Public Class Interior
        Private Const NoFill As Integer = -4142
        Private Const White As Integer = 16777215
        ' Excel's first sixteen palette colours, as Excel colour numbers (red + green * 256 + blue * 65536).
        Private Shared ReadOnly Palette() As Integer = {&H0, &HFFFFFF, &HFF, &HFF00, &HFF0000, &HFFFF, &HFF00FF, &HFFFF00,
                                                       &H80, &H8000, &H800000, &H8080, &H800080, &H808000, &HC0C0C0, &H808080}
        Private ReadOnly _range As Range

        Friend Sub New(ByVal range As Range)
            _range = range
        End Sub

        ''' <summary>The first cell's fill as an Excel colour number; white when it has none.</summary>
        Public Property Color As Object
            Get
                Dim fill As Integer
                If _range.Worksheet.Fills.TryGetValue(Worksheet.Key(_range.Row, _range.Column), fill) Then Return CDbl(fill)
                Return CDbl(White)
            End Get
            Set(ByVal value As Object)
                SetFill(CInt(value))
            End Set
        End Property

        ''' <summary>-4142 (none) without a fill, else the nearest of the palette's first sixteen colours.</summary>
        Public Property ColorIndex As Object
            Get
                Dim fill As Integer
                If Not _range.Worksheet.Fills.TryGetValue(Worksheet.Key(_range.Row, _range.Column), fill) Then Return NoFill
                Dim distance = Function(c As Integer) Enumerable.Range(0, 3).Sum(Function(i) ((c >> (8 * i) And 255) - (fill >> (8 * i) And 255)) ^ 2)
                Return Array.IndexOf(Palette, Palette.OrderBy(distance).First()) + 1
            End Get
            Set(ByVal value As Object)
                SetFill(If(CInt(value) = NoFill, NoFill, Palette(CInt(value) - 1)))
            End Set
        End Property

        Private Sub SetFill(ByVal fill As Integer)
            For Each cell As Range In _range
                Dim key As Long = Worksheet.Key(cell.Row, cell.Column)
                If fill = NoFill Then
                    _range.Worksheet.Fills.Remove(key)
                Else
                    _range.Worksheet.Fills(key) = fill
                End If
            Next
            _range.Worksheet.Application.OnSheetChange(_range)
        End Sub
    End Class

End Namespace
