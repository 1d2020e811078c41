' Reads and writes cell values and defined names in an Open XML spreadsheet through the SDK's
' element tree. Reads run XLGetCellValue → GetCellValueInRow → GetCellValue, which turns
' shared-string indexes and boolean codes into display text. Writes call InsertCellInWorksheet to
' find or create the row and cell in sorted position, then set CellValue and DataType; strings are
' stored as indexes into the workbook's shared string table via InsertSharedStringItem. Because
' cells hold positions in that shared table, RemoveSharedStringItem must renumber every later
' reference after deleting an item. XLUpdateName rewrites a defined name's text as a formula
' literal.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml


Partial Module XMLExcel
    ''' <summary>
    ''' Returns "" when the cell or its value is absent. Shared strings are resolved to their text,
    ''' booleans become FALSE or TRUE, and every other type returns the stored text unchanged, so a
    ''' date cell yields its serial number.
    ''' </summary>
    Private Function GetCellValue(ByRef wsPart As WorksheetPart, ByVal cell As Cell) As String
        If cell Is Nothing Then
            Return ""
        End If
        If cell.CellValue Is Nothing Then
            Return ""
        End If

        Dim cellValue As String = Nothing

        cellValue = cell.CellValue.Text
        If Not cell.DataType Is Nothing Then
            Select Case cell.DataType.Value
                Case CellValues.SharedString
                    ' The worksheet's first parent part is taken as the workbook; with no shared
                    ' string table the raw index text is returned unchanged.
                    Dim stPart = DirectCast(wsPart.GetParentParts().First(), WorkbookPart).GetPartsOfType(Of SharedStringTablePart)().FirstOrDefault()
                    If stPart Is Nothing Then
                        Return cellValue
                    End If
                    ' The index is zero-based, so stored text "3" yields the fourth item;
                    ' InnerText joins the text of every run in a rich-text item.
                    cellValue = stPart.SharedStringTable.ElementAt(Integer.Parse(cellValue)).InnerText
                Case CellValues.Boolean
                    Select Case cellValue
                        Case "0"
                            cellValue = "FALSE"
                        ' Anything other than "0", including "1", reads as TRUE.
                        Case Else
                            cellValue = "TRUE"
                    End Select
            End Select
        End If
        Return cellValue
    End Function

    Private Function GetCellValueInRow(ByRef wsPart As WorksheetPart, ByVal row As Row, ByVal columnIndex As Integer) As String
        If row Is Nothing Then
            Return ""
        End If
        ' A row with no cell in that column gives Nothing, which GetCellValue turns into "".
        Dim cell As Cell = row.Elements(Of Cell).Where(Function(c) GetColumnIndex(c.CellReference) = columnIndex).FirstOrDefault()
        Return GetCellValue(wsPart, cell)
    End Function

    Public Function XLGetCellValue(ByRef wsPart As WorksheetPart, ByVal rowIndex As Integer, ByVal columnIndex As Integer) As String
        ' Rows are matched by their RowIndex attribute, not by position, so gaps in the sheet are
        ' fine; a missing row reads as "".
        Dim row As Row = wsPart.Worksheet.Descendants(Of Row)().Where(Function(r) r.RowIndex.Value = rowIndex).FirstOrDefault()
        Return GetCellValueInRow(wsPart, row, columnIndex)
    End Function

    Public Function XLInsertDateIntoCell(wsPart As WorksheetPart, address As CellStruct, value As Date) As Boolean
        Dim result As Boolean = False
        Dim cell As Cell = InsertCellInWorksheet(wsPart, address)
        ' The date is stored as an OLE Automation serial: whole days plus the time of day as a
        ' fraction, so noon adds 0.5. Invariant culture keeps "." as the decimal separator.
        cell.CellValue = New CellValue(Convert.ToString(value.ToOADate(), Globalization.CultureInfo.InvariantCulture))
        cell.DataType = New EnumValue(Of CellValues)(CellValues.Number)
        result = True
        Return result
    End Function

    Public Function XLInsertOtherIntoCell(wsPart As WorksheetPart, address As CellStruct, value As Object) As Boolean
        Dim result As Boolean = False
        ' The cell keeps any existing style, or else inherits the row or column style (see
        ' InsertCellInWorksheet).
        Dim cell As Cell = InsertCellInWorksheet(wsPart, address)
        ' Invariant culture makes 1.5 write as "1.5" on every thread culture; the type is Number
        ' whatever the object is.
        cell.CellValue = New CellValue(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        cell.DataType = New EnumValue(Of CellValues)(CellValues.Number)
        result = True
        Return result
    End Function

    Public Function XLInsertStringIntoCell(wsPart As WorksheetPart, address As CellStruct, value As String) As Boolean
        Dim result As Boolean = False
        ' The worksheet's first parent part is used as the workbook that owns the shared string
        ' table.
        Dim wbPart As WorkbookPart = wsPart.GetParentParts().FirstOrDefault()
        Dim cell As Cell = InsertCellInWorksheet(wsPart, address)
        ' Reuses the index of an equal string or appends one; a table of 3 items without the value
        ' gives 3.
        Dim idx As Integer = InsertSharedStringItem(wbPart, value)
        cell.CellValue = New CellValue(idx.ToString)
        cell.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)
        result = True
        Return result
    End Function

    Public Function XLUpdateName(ByVal document As SpreadsheetDocument, name As String, ByVal value As Object, ByVal dataType As DataTypeValues) As Boolean
        Dim result As Boolean = False
        Dim wbPart As WorkbookPart = document.WorkbookPart
        ' The first name with exactly this text is used, whatever its scope; with none, nothing
        ' changes and False is returned.
        Dim definedName As DocumentFormat.OpenXml.Spreadsheet.DefinedName = wbPart.Workbook.Descendants(Of DefinedName).Where(Function(d) d.Name = name).FirstOrDefault()
        If definedName Is Nothing Then
            Return result
        End If
        ' A NULL of any type is written as the empty string "", as REPORT leaves its cell empty.
        If value Is DBNull.Value Then dataType = DataTypeValues.StringType
        Select Case dataType
            Case DataTypeValues.StringType
                ' Defined name text is a formula, so a string must be quoted: ABC is stored as
                ' "ABC", and A"B as "A""B".
                definedName.Text = """" & value.ToString().Replace("""", """""") & """"
            Case DataTypeValues.DateType
                ' Late-bound call, so value must be a Date at run time; it is stored as its OLE
                ' Automation serial.
                definedName.Text = Convert.ToString(value.ToOADate(), Globalization.CultureInfo.InvariantCulture)
            Case Else
                ' Numbers and other values are written with invariant formatting, so 2.5 becomes
                ' 2.5.
                definedName.Text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Select
        result = True
        Return result
    End Function

    ''' <summary>
    ''' Same search-or-append as InsertSharedStringItem, but requires the table to exist already.
    ''' </summary>
    Private Function InsertSharedStringItemSimply(ByVal stPart As SharedStringTablePart, ByVal value As String) As Integer
        Dim i As Integer = 0
        Dim found As Boolean = False
        Dim stringTable As SharedStringTable = stPart.SharedStringTable

        For Each item As SharedStringItem In stringTable.Elements(Of SharedStringItem)()
            ' Items compare by plain text, so a rich-text item with the same characters counts as
            ' a match; with duplicates the first wins.
            If item.InnerText = value Then
                found = True
                Exit For
            End If
            i += 1
        Next

        If Not found Then
            stringTable.AppendChild(New SharedStringItem(New Text(value)))
        End If
        ' When nothing matched, i equals the old item count, which is the appended item's index.
        Return i
    End Function

    Private Function InsertSharedStringItem(ByVal wbPart As WorkbookPart, ByVal value As String) As Integer
        Dim i As Integer = 0
        Dim found As Boolean = False
        ' The table part and its root are created when missing, so the first string in a new
        ' workbook gets index 0.
        Dim stPart As SharedStringTablePart = wbPart.GetPartsOfType(Of SharedStringTablePart).FirstOrDefault
        If stPart Is Nothing Then
            stPart = wbPart.AddNewPart(Of SharedStringTablePart)()
        End If
        Dim stringTable As SharedStringTable = stPart.SharedStringTable
        If stringTable Is Nothing Then
            stringTable = New SharedStringTable()
            stPart.SharedStringTable = stringTable
        End If

        For Each item As SharedStringItem In stringTable.Elements(Of SharedStringItem)()
            If item.InnerText = value Then
                found = True
                Exit For
            End If
            i += 1
        Next

        If Not found Then
            stringTable.AppendChild(New SharedStringItem(New Text(value)))
        End If
        Return i
    End Function

    ''' <summary>
    ''' Deletes the item only when no cell in any worksheet still points at sharedStringIndex.
    ''' </summary>
    Private Sub RemoveSharedStringItem(ByVal sharedStringIndex As Integer, ByVal wbPart As WorkbookPart)
        ' It becomes False as soon as one referencing cell is seen.
        Dim isUnused As Boolean = True
        If wbPart Is Nothing Then
            Return
        End If
        ' Scans every cell on every worksheet for a shared-string reference to this index.
        For Each wsPart In wbPart.GetPartsOfType(Of WorksheetPart)()
            For Each cell In wsPart.Worksheet.GetFirstChild(Of SheetData).Descendants(Of Cell)()
                If Not cell.DataType Is Nothing And Not cell.CellValue Is Nothing Then
                    If cell.DataType.Value = CellValues.SharedString Then
                        If cell.CellValue.Text = sharedStringIndex.ToString Then
                            isUnused = False
                            Exit For
                        End If
                    End If
                End If
            Next
            ' One reference anywhere is enough, so the outer loop stops too.
            If Not isUnused Then
                Exit For
            End If
        Next

        If isUnused = True Then
            ' Uses the workbook's SharedStringTablePart property rather than the GetPartsOfType
            ' lookup used for inserting.
            Dim stPart = wbPart.SharedStringTablePart
            If stPart Is Nothing Then
                Return
            End If

            ' An out-of-range index gives Nothing, and then nothing is removed or renumbered.
            Dim item As SharedStringItem = stPart.SharedStringTable.Elements(Of SharedStringItem)().ElementAtOrDefault(sharedStringIndex)
            If Not item Is Nothing Then
                item.Remove()
                ' Items after the removed one shift down, so every higher reference drops by one:
                ' removing 2 turns a cell holding 5 into 4.
                For Each wsPart In wbPart.GetPartsOfType(Of WorksheetPart)()
                    For Each cell In wsPart.Worksheet.GetFirstChild(Of SheetData).Descendants(Of Cell)()
                        If Not cell.DataType Is Nothing And Not cell.CellValue Is Nothing Then
                            If cell.DataType.Value = CellValues.SharedString Then
                                Dim val As Integer = Integer.Parse(cell.CellValue.Text)
                                If val > sharedStringIndex Then
                                    cell.CellValue.Text = (val - 1).ToString
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the cell half of InsertCellInWorksheet for a row the caller already has; with no row it
    ''' returns Nothing.
    ''' </summary>
    Private Function InsertCellInRow(ByVal wsPart As WorksheetPart, ByVal row As Row, ByVal columnIndex As Integer) As Cell
        If row Is Nothing Then
            Return Nothing
        End If
        Dim refCell As Cell = Nothing
        Dim newCell As Cell = Nothing

        ' The first cell whose column is at or after the target is either the target itself or
        ' the insert point. That keeps cells in order within the row.
        refCell = row.Elements(Of Cell).Where(Function(c) GetColumnIndex(c.CellReference.Value) >= columnIndex).FirstOrDefault()
        If Not refCell Is Nothing Then
            If GetColumnIndex(refCell.CellReference) = columnIndex Then
                newCell = refCell
            End If
        End If

        If newCell Is Nothing Then
            newCell = New Cell()
            newCell.CellReference = CellIndexToAddress(row.RowIndex.Value, CUInt(columnIndex))

            If newCell.StyleIndex Is Nothing Then
                ' A new cell takes the row's style first, and only without one falls back to the
                ' column's style.
                If Not row.StyleIndex Is Nothing Then
                    newCell.StyleIndex = row.StyleIndex
                Else
                    Dim xlCol As Column = XLGetColumn(wsPart, CUInt(columnIndex))
                    If Not xlCol Is Nothing Then
                        newCell.StyleIndex = xlCol.Style
                    End If
                End If
            End If

            ' With no later cell, refCell is Nothing and the SDK appends the cell at the end of
            ' the row.
            row.InsertBefore(newCell, refCell)
        End If
        Return newCell
    End Function

    ''' <summary>
    ''' Finds or creates the row and then the cell, keeping both in ascending order, and returns the
    ''' cell for the caller to fill.
    ''' </summary>
    Private Function InsertCellInWorksheet(ByVal wsPart As WorksheetPart, ByVal address As CellStruct) As Cell
        Dim wsData As SheetData = wsPart.Worksheet.GetFirstChild(Of SheetData)()
        Dim cellReference As String = CellIndexToAddress(CUInt(address.RowIndex), CUInt(address.ColumnIndex))
        Dim refCell As Cell = Nothing
        Dim newCell As Cell = Nothing
        Dim refRow As Row = Nothing
        Dim newRow As Row = Nothing

        ' Rows 2 and 5 with target 3 give refRow 5, so the new row 3 goes before it; target 7
        ' finds no row and is appended.
        refRow = wsData.Elements(Of Row)().Where(Function(r) r.RowIndex.Value >= address.RowIndex).FirstOrDefault()
        If Not refRow Is Nothing Then
            If refRow.RowIndex.Value = address.RowIndex Then
                newRow = refRow
            End If
        End If

        If newRow Is Nothing Then
            newRow = New Row()
            newRow.RowIndex = CUInt(address.RowIndex)
            ' A Nothing refRow appends the new row after all others.
            wsData.InsertBefore(newRow, refRow)
        End If

        ' Same ordering rule as rows: reuse the matching cell, or insert before the first cell
        ' whose column comes after it.
        refCell = newRow.Elements(Of Cell).Where(Function(c) GetColumnIndex(c.CellReference.Value) >= address.ColumnIndex).FirstOrDefault()
        If Not refCell Is Nothing Then
            If GetColumnIndex(refCell.CellReference) = address.ColumnIndex Then
                newCell = refCell
            End If
        End If

        If newCell Is Nothing Then
            newCell = New Cell()
            newCell.CellReference = cellReference

            ' Style comes from the row when set, otherwise from the column definition, so written
            ' values keep the formatting around them.
            If newCell.StyleIndex Is Nothing Then
                If Not newRow.StyleIndex Is Nothing Then
                    newCell.StyleIndex = newRow.StyleIndex
                Else
                    Dim xlCol As Column = XLGetColumn(wsPart, CUInt(address.ColumnIndex))
                    If Not xlCol Is Nothing Then
                        newCell.StyleIndex = xlCol.Style
                    End If
                End If
            End If

            ' A Nothing refCell appends, which is right when every existing cell lies in an
            ' earlier column.
            newRow.InsertBefore(newCell, refCell)
        End If
        Return newCell
    End Function

End Module
