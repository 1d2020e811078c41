Imports System.Reflection
Imports System.IO
Imports System.Xml
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel

#Region "MODIFY CONTENT IN EXCEL USING OPEN XML"

    ''' <summary>
    ''' Shift the column definitions from the column index to the right by the width
    ''' </summary>
    ''' <param name="wsPart"></param>
    ''' <param name="columnIndex">First column which is shifted</param>
    ''' <param name="width">Number of columns shifted</param>
    ''' <remarks></remarks>
    Private Sub MoveEndColumnsToRight(ByRef wsPart As WorksheetPart, ByVal columnIndex As UInteger, ByVal width As Integer)
        Dim columnsElement As Columns = wsPart.Worksheet.Descendants(Of Columns)().FirstOrDefault()
        ' ToArray takes a snapshot because the loop inserts and removes Column elements.
        Dim matchedColumns As Column() = wsPart.Worksheet.Descendants(Of Column)() _
                                         .Where(Function(c) c.Max.Value >= columnIndex).ToArray()
        For Each column As Column In matchedColumns
            If column.Min.Value < columnIndex And columnIndex <= column.Max.Value Then
                'Split the column definition, the left side stays at its position
                Dim leftColumn As Column = CType(column.Clone(), Column)
                ' Example: Min 2, Max 5, columnIndex 4 and width 3 give a left part 2..3 and a
                ' right part 7..8.
                leftColumn.Max = New UInt32Value(CUInt(columnIndex - 1))
                columnsElement.InsertBefore(leftColumn, column)
                ' When the shifted part would start beyond the last column, it is dropped and only
                ' the left part remains.
                If columnIndex + width <= XLMaxColumnNumber Then
                    column.Min = New UInt32Value(CUInt(columnIndex + width))
                    Dim maxIndex As UInteger = CUInt(IIf(column.Max.Value + width < XLMaxColumnNumber, column.Max.Value + width, XLMaxColumnNumber))
                    column.Max = New UInt32Value(maxIndex)
                Else
                    column.Remove()
                End If
            ElseIf column.Min.Value >= columnIndex Then
                ' The sums are widened to Long, so they do not wrap; results are clamped to the
                ' last column, so definitions pushed past it collapse onto 16384.
                Dim minIndex As UInteger = CUInt(IIf(column.Min.Value + width < XLMaxColumnNumber, column.Min.Value + width, XLMaxColumnNumber))
                Dim maxIndex As UInteger = CUInt(IIf(column.Max.Value + width < XLMaxColumnNumber, column.Max.Value + width, XLMaxColumnNumber))
                column.Max = New UInt32Value(maxIndex)
                column.Min = New UInt32Value(minIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Move the cells from the row index down by the height, only the cells between the begin and end column
    ''' </summary>
    ''' <param name="wsPart"></param>
    ''' <param name="rowIndex">First row which is moved</param>
    ''' <param name="height">Number of rows shifted</param>
    ''' <param name="beginColumnIndex"></param>
    ''' <param name="endColumnIndex"></param>
    ''' <remarks></remarks>
    Private Sub MoveEndRangeDown(ByRef wsPart As WorksheetPart, ByVal rowIndex As UInteger, ByVal height As Integer, _
                                 ByVal beginColumnIndex As UInteger, ByVal endColumnIndex As UInteger)
        Dim sheetData As SheetData = wsPart.Worksheet.GetFirstChild(Of SheetData)()
        Dim searchRow As Row = Nothing
        Dim rows As Row() = wsPart.Worksheet.Descendants(Of Row)() _
                            .Where(Function(r) r.RowIndex.Value >= rowIndex) _
                            .OrderByDescending(Function(r) r.RowIndex.Value).ToArray()
        Dim lastRow As Row = rows.FirstOrDefault()
        ' Only the highest row needs checking because every row moves by the same height; the
        ' check runs before anything is changed.
        If lastRow IsNot Nothing AndAlso lastRow.RowIndex.Value + height > XLMaxRowNumber Then
            Throw New ArgumentException("The row index can not be greater than " & XLMaxRowNumber & ".")
        End If

        'Loop from the last row to avoid overlapping the rows which are not moved yet
        For Each sourceRow As Row In rows
            Dim destRowIndex As UInteger = CUInt(sourceRow.RowIndex.Value + height)
            If searchRow Is Nothing Then
                searchRow = sourceRow
            End If
            Dim destRow As Row = Nothing
            Dim nextRow As Row = Nothing
            Dim referenceCell As Cell = Nothing
            FindDestinationRowAndReferenceRow(destRowIndex, searchRow, destRow, nextRow)
            ' Rows are handled from the bottom, so a destination row at or below rowIndex has
            ' already given up its own cells in the column range, and no cell reference is
            ' duplicated.
            If destRow Is Nothing Then
                destRow = New Row()
                destRow.RowIndex = New UInt32Value(destRowIndex)
                sheetData.InsertBefore(destRow, nextRow)
            Else
                ' Moved cells go in front of the first cell to the right of the range, which keeps
                ' cells in column order; when there is none, InsertBefore with Nothing appends
                ' them at the end.
                referenceCell = destRow.Elements(Of Cell)() _
                                .Where(Function(c) GetColumnIndex(c.CellReference.Value) > endColumnIndex).FirstOrDefault()
            End If

            Dim movedCells As Cell() = sourceRow.Elements(Of Cell)() _
                                       .Where(Function(c) GetColumnIndex(c.CellReference.Value) >= beginColumnIndex _
                                                  AndAlso GetColumnIndex(c.CellReference.Value) <= endColumnIndex).ToArray()
            For Each movedCell As Cell In movedCells
                ' The cell is detached first because an Open XML element can have only one parent.
                movedCell.Remove()
                movedCell.CellReference = New StringValue(CellIndexToAddress(destRowIndex, GetColumnIndex(movedCell.CellReference.Value)))
                destRow.InsertBefore(movedCell, referenceCell)
            Next
            ' The next source row has a lower index, so the search for its destination starts from
            ' the row just before this destination rather than from the end of the sheet.
            searchRow = CType(destRow.PreviousSibling(), Row)
        Next
    End Sub

    ''' <summary>
    ''' Shift the cells in row from the column index to the right by the width
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="columnIndex">First column which is shifted</param>
    ''' <param name="width">Number of columns shifted</param>
    ''' <remarks></remarks>
    Private Sub MoveEndCellsToRight(ByRef row As Row, ByVal columnIndex As UInteger, ByVal width As Integer)
        Dim newColumnIndex As UInteger
        ' Element order stays valid because every shifted cell moves by the same width.
        For Each movedCell As Cell In row.Elements(Of Cell)().Where(Function(c) GetColumnIndex(c.CellReference.Value) >= columnIndex)
            newColumnIndex = CUInt(GetColumnIndex(movedCell.CellReference.Value) + width)
            ' A throw here leaves the earlier cells of this row already renumbered.
            If newColumnIndex > XLMaxColumnNumber Then
                Throw New ArgumentException("The column index can not be greater than " & XLMaxColumnNumber & ".")
            End If
            movedCell.CellReference = New StringValue(CellIndexToAddress(row.RowIndex.Value, newColumnIndex))
        Next
    End Sub

    ''' <summary>
    ''' Remove the rows from the begining row to the ending row
    ''' </summary>
    ''' <param name="wsPart"></param>
    ''' <param name="beginRowIndex"></param>
    ''' <param name="endRowIndex"></param>
    ''' <remarks></remarks>
    Private Sub RemoveRows(ByRef wsPart As WorksheetPart, ByVal beginRowIndex As UInteger, ByVal endRowIndex As UInteger)
        ' Rows after the range keep their RowIndex and nothing is shifted up. ToArray fixes the
        ' list before any row is detached.
        Dim removedRows As Row() = wsPart.Worksheet.Descendants(Of Row)() _
                                   .Where(Function(r) r.RowIndex.Value >= beginRowIndex _
                                              AndAlso r.RowIndex.Value <= endRowIndex).ToArray()
        For Each removedRow As Row In removedRows
            removedRow.Remove()
        Next

        For Each removedRow As Row In removedRows
            If removedRow IsNot Nothing Then
                For Each index As Integer In From cell In removedRow.Elements(Of Cell)() _
                                             Where cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString _
                                             Select Integer.Parse(cell.CellValue.InnerText)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Remove the column definitions from the begining column to the ending column
    ''' </summary>
    ''' <param name="wsPart"></param>
    ''' <param name="beginColumnIndex"></param>
    ''' <param name="endColumnIndex"></param>
    ''' <remarks></remarks>
    Private Sub RemoveColumns(ByRef wsPart As WorksheetPart, ByVal beginColumnIndex As UInteger, ByVal endColumnIndex As UInteger)
        ' Definitions entirely to the right of the removed range are not matched, so nothing after
        ' the range is renumbered.
        Dim matchedColumns As Column() = wsPart.Worksheet.Descendants(Of Column)() _
                                         .Where(Function(c) c.Max.Value >= beginColumnIndex _
                                                    AndAlso c.Min.Value <= endColumnIndex).ToArray()
        For Each column As Column In matchedColumns
            If column.Min.Value >= beginColumnIndex And column.Max.Value <= endColumnIndex Then
                'The column definition is inside the removed range
                column.Remove()
            ElseIf column.Min.Value < beginColumnIndex And column.Max.Value > endColumnIndex Then
                'The column definition covers the removed range, it is split around it
                Dim leftColumn As Column = CType(column.Clone(), Column)
                leftColumn.Max = New UInt32Value(CUInt(beginColumnIndex - 1))
                column.InsertBeforeSelf(leftColumn)
                column.Min = New UInt32Value(CUInt(endColumnIndex + 1))
            ElseIf column.Min.Value < beginColumnIndex And beginColumnIndex <= column.Max.Value And column.Max.Value <= endColumnIndex Then
                'The column definition ends inside the removed range
                column.Max = New UInt32Value(CUInt(IIf(beginColumnIndex - 1 >= 1, beginColumnIndex - 1, 1)))
            ElseIf column.Min.Value >= beginColumnIndex And column.Min.Value <= endColumnIndex And column.Max.Value > endColumnIndex Then
                'The column definition begins inside the removed range
                column.Min = New UInt32Value(CUInt(endColumnIndex + 1))
            End If
        Next

        If matchedColumns.Count() > 0 Then
            Dim columnsElement As Columns = wsPart.Worksheet.Descendants(Of Columns)().FirstOrDefault()
            ' A cols element with no col children is not valid in the spreadsheet schema, so the
            ' empty container is dropped.
            If columnsElement IsNot Nothing AndAlso columnsElement.Descendants(Of Column)().Count() <= 0 Then
                columnsElement.Remove()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delete large size of data, fast performance
    ''' </summary>
    ''' <param name="wsPart"></param>
    ''' <param name="beginRowIndex"></param>
    ''' <param name="beginColumnIndex"></param>
    ''' <param name="endRowIndex"></param>
    ''' <param name="endColumnIndex"></param>
    ''' <remarks></remarks>
    Private Sub RemoveRange(ByRef wsPart As WorksheetPart, ByVal beginRowIndex As UInteger, _
                            ByVal beginColumnIndex As UInteger, ByVal endRowIndex As UInteger, ByVal endColumnIndex As UInteger)
        ' Enumerating this lazy query while editing works because only cells, never rows, are
        ' detached inside the loop.
        Dim rows = From row In wsPart.Worksheet.Descendants(Of Row)() _
                    Where row.RowIndex.Value >= beginRowIndex _
                    AndAlso row.RowIndex.Value <= endRowIndex
        For Each row As Row In rows
            'Remove cell in row
            Dim cells = (From cell In row.Elements(Of Cell)() _
                        Where GetColumnIndex(cell.CellReference.Value) >= beginColumnIndex _
                        AndAlso GetColumnIndex(cell.CellReference.Value) <= endColumnIndex).ToArray()
            For Each cell As Cell In cells
                cell.Remove()
                'If the CellType is in shared string, I will deal with it
                If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString Then
                End If
            Next

            '###############################################################
            'I prefer don't remove the row here, because this action make me spend long time to calculate
            'I will remove all rows in cache file at End Procedure
        Next
    End Sub



    ''' <summary>
    ''' Remove cells in row from the begining column to the ending column
    ''' </summary>
    ''' <param name="beginColumnIndex"></param>
    ''' <param name="endColumnIndex"></param>
    ''' <remarks>
    ''' If the block range has only a section in one row, I just loop the 
    ''' cells in that row to remove from the begin to end column
    ''' </remarks>
    Private Sub RemoveCellsInRow(ByRef wbPart As WorkbookPart, ByRef row As Row, ByVal beginColumnIndex As UInteger, ByVal endColumnIndex As UInteger)
        Dim cells = (From cell In row.Elements(Of Cell)() _
                            Where GetColumnIndex(cell.CellReference.Value) >= beginColumnIndex _
                            AndAlso GetColumnIndex(cell.CellReference.Value) <= endColumnIndex).ToArray()
        For Each cell As Cell In cells
            'If the CellType is in shared string, I will deal with it
            cell.Remove()
            If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString Then
            End If
        Next
    End Sub


    ''' <summary>
    ''' Insert the source rows to the destination position (destBeginRowIndex) and insert many times until the count
    ''' </summary>
    ''' <param name="sourceRows">Row source will be inserted to the destination position</param>
    ''' <param name="sourceBeginRowIndex">Beginning source row index</param>
    ''' <param name="destBeginRowIndex">Beginning destination row index</param>
    ''' <param name="height">Number of height shifted to avoid overlapping cells when inserting each time</param>
    ''' <param name="count">Number of time inserting a block range range to worksheet</param>
    Private Sub InsertSourceRows(ByRef wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), ByVal sourceBeginRowIndex As Integer, _
                                  ByVal destBeginRowIndex As Integer, ByVal height As Integer, ByVal count As Integer)
        Dim wbPart As WorkbookPart = wsPart.GetParentParts().First()
        ' Every clone is inserted before this row, so copies keep the order of sourceRows and of
        ' the loop; with no later row they are appended. A row whose index equals
        ' destBeginRowIndex stays in front of them.
        Dim firstRowInDestination As Row = wsPart.Worksheet.Descendants(Of Row)().FirstOrDefault(Function(r) r.RowIndex.Value > destBeginRowIndex)

        Dim sheetName As String = GetSheetName(wbPart, wsPart)
        Dim excelSheetName As String = sheetName.Replace("''", "'")

        Dim sheetData As SheetData = wsPart.Worksheet.GetFirstChild(Of SheetData)()

        For copyIndex As Integer = 0 To count - 1
            For Each sourceRow As Row In sourceRows
                ' Each copy is cloned from the unchanged source row, so every repetition starts
                ' from the same template.
                Dim newRow As Row = CType(sourceRow.Clone(), Row)
                Dim sourceRowIndex As UInteger = newRow.RowIndex.Value
                ' Example: source rows 5..6 with sourceBegin 5, destBegin 10, height 2 and count 3
                ' go to rows 10..11, 12..13 and 14..15.
                Dim destRowIndex As UInteger = sourceRowIndex + destBeginRowIndex - sourceBeginRowIndex + height * copyIndex

                'Change the cell references on the new row 
                For Each cell As Cell In newRow.Elements(Of Cell)()
                    'Change the cell reference on the new cell
                    cell.CellReference = New StringValue(CellIndexToAddress(destRowIndex, GetColumnIndex(cell.CellReference.Value)))
                    'Change the formula inside the new cell since it is referring the wrong cell (all formulae were relative)
                    If cell.CellFormula IsNot Nothing Then
                        ' The formula is always rebased from the clone's own source row to its
                        ' destination, so repetitions do not compound.
                        cell.CellFormula.Text = ReplaceFormulaTextWhenChangeRange(cell.CellFormula.Text, RangeActionValues.CopyRange, excelSheetName, True, CInt(sourceRowIndex), 1, CInt(destRowIndex), 1, ShiftDirectionValues.ByRow)
                    End If
                Next

                'Update the new row' index and insert it at the correct location in the Sheet
                newRow.RowIndex = New UInt32Value(destRowIndex)
                ' No check is made for an existing row with the same index.
                sheetData.InsertBefore(newRow, firstRowInDestination)
            Next
        Next
    End Sub

#End Region

End Module
