' Keeps a worksheet's tables, formulas and calculation chain consistent when a block of cells is
' deleted, shifted or cleared, and keeps table column names in step with the header cells. The
' formula update rewrites the changed sheet's formulas and those on other sheets that mention it,
' then passes the same block and direction to the calculation-chain update. The two table updates
' act on each table in one of three ways: they delete a table the block covers, move or shrink its
' reference and column list, or throw ArgumentException when the block would cut the header or
' split the table. Header validation turns each header cell into a unique, non-empty shared
' string, and the refresh copies those texts into the table's column names.
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel

    ''' <summary>
    ''' Drops or rewrites calculation-chain entries that belong to the changed sheet, so the chain
    ''' keeps only cells that still exist. It returns at once when the workbook has no chain part.
    ''' </summary>
    Private Sub UpdateCalculationChainWhenChangeRange(ByVal wsPart As WorksheetPart, ByVal action As Short, ByVal beginRowIndex As UInt32, ByVal beginColumnIndex As UInt32, ByVal endRowIndex As UInt32, ByVal endColumnIndex As UInt32, ByVal shiftDirection As Short)
        Dim wbPart = CType(wsPart.GetParentParts.First, WorkbookPart)
        Dim calcChainPart = wbPart.CalculationChainPart
        If calcChainPart Is Nothing Then Return

        Dim sheetId As Integer = GetSheetId(wbPart, wsPart)
        Dim currentSheetId As Integer = -1

        Dim columnIndex As Integer
        Dim rowIndex As Integer

        ' The entries are copied with ToArray because elements are removed inside the loop, which
        ' would disturb enumeration of the live descendants.
        For Each element In calcChainPart.CalculationChain.Descendants(Of CalculationCell)().ToArray
            ' In SpreadsheetML an entry without a sheet id belongs to the same sheet as the entry
            ' before it. The id is therefore carried across iterations and written into each
            ' entry, so removing an earlier entry cannot make a later one inherit the wrong sheet.
            If element.SheetId IsNot Nothing Then
                currentSheetId = CInt(element.SheetId)
            Else
                element.SheetId = New Int32Value(currentSheetId)
            End If

            If currentSheetId = sheetId Then
                ' With ClearRange, entries inside the block are dropped instead of having their
                ' references rewritten.
                If action = RangeActionValues.ClearRange Then
                    rowIndex = GetRowIndex(element.CellReference.Value)
                    columnIndex = GetColumnIndex(element.CellReference.Value)
                    ' The block bounds are inclusive. For example, clearing B2:C3 drops the
                    ' entries for B2 and C3 but keeps the one for D2.
                    If beginRowIndex <= rowIndex And rowIndex <= endRowIndex _
                    And beginColumnIndex <= columnIndex And columnIndex <= endColumnIndex Then
                        element.Remove()
                    End If
                Else
                    ' The sheet name is passed empty because chain entries identify their sheet by
                    ' id, not by text. An entry whose reference comes back as XLErrorReference is
                    ' removed rather than kept.
                    element.CellReference = ReplaceRangeStringWhenChangeRange(element.CellReference.Value, action, "", CInt(beginRowIndex), CInt(beginColumnIndex), CInt(endRowIndex), CInt(endColumnIndex), shiftDirection)
                    If element.CellReference.Value = XLErrorReference Then element.Remove()
                End If
            End If
        Next

        ' Try to delete unnecessary calculation chain
        If calcChainPart.CalculationChain.Count = 0 Then
            ' The part is deleted only when no entries remain after the loop.
            wbPart.DeletePart(calcChainPart)
        End If

    End Sub

    ''' <summary>
    ''' Rewrites each formula in the workbook that may refer to the changed sheet, then updates the
    ''' calculation chain with the same block and direction.
    ''' </summary>
    Private Sub UpdateFormulasWhenChangeRange(ByVal wsPart As WorksheetPart, ByVal action As Short, ByVal beginRowIndex As UInt32, ByVal beginColumnIndex As UInt32, ByVal endRowIndex As UInt32, ByVal endColumnIndex As UInt32, ByVal shiftDirection As Short)
        Dim wbPart = CType(wsPart.GetParentParts.First, WorkbookPart)
        ' Doubled apostrophes, which escape an apostrophe inside a quoted sheet name, are turned
        ' back into single ones before the name is matched against formula text.
        Dim sheetName = GetSheetName(wbPart, wsPart).Replace("''", "'")
        Dim quotedSheetNameFormat = "'{0}'!"

        For Each otherWsPart In wbPart.WorksheetParts
            ' Parts are compared by relationship id to find the changed sheet itself. All of its
            ' formulas are rewritten, with the flag set to True to mark them as that sheet's own
            ' formulas.
            If wbPart.GetIdOfPart(wsPart) = wbPart.GetIdOfPart(otherWsPart) Then
                For Each element In otherWsPart.Worksheet.Descendants(Of CellFormula)()
                    element.Text = ReplaceFormulaTextWhenChangeRange(element.Text, action, sheetName, True, CInt(beginRowIndex), CInt(beginColumnIndex), CInt(endRowIndex), CInt(endColumnIndex), shiftDirection)
                Next
            Else
                ' On other sheets, only formulas whose text contains the sheet name are rewritten.
                ' The matches are copied with ToArray before their text is changed.
                For Each element In otherWsPart.Worksheet.Descendants(Of CellFormula)().Where(Function(b) b.Text.Contains(String.Format(quotedSheetNameFormat, Regex.Replace(sheetName, "[ ]", "[ ]"))) OrElse b.Text.Contains(sheetName)).ToArray
                    element.Text = ReplaceFormulaTextWhenChangeRange(element.Text, action, sheetName, False, CInt(beginRowIndex), CInt(beginColumnIndex), CInt(endRowIndex), CInt(endColumnIndex), shiftDirection)
                Next
            End If
        Next

        ' The chain is updated only after all formulas, using the same arguments.
        UpdateCalculationChainWhenChangeRange(wsPart, action, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)

    End Sub

    ''' <summary>
    ''' Adjusts each table on the sheet for a deletion of rows within the block. It throws
    ''' ArgumentException when the deletion would remove header cells or only some of a table's
    ''' columns.
    ''' </summary>
    Private Sub UpdateTablesWhenDeleteRangeByRow(ByVal wsPart As WorksheetPart, ByVal beginRowIndex As UInt32, ByVal beginColumnIndex As UInt32, ByVal endRowIndex As UInt32, ByVal endColumnIndex As UInt32)
        Dim range As RangeStruct, newRange As RangeStruct
        Dim tbl As Table
        ' ToArray is used because a table part may be deleted during the loop.
        For Each tableDefPart In wsPart.TableDefinitionParts.ToArray
            tbl = tableDefPart.Table
            range = XLGetRange(tbl.Reference.Value)
            ' The clone keeps the original bounds in range for the tests below, while newRange is
            ' edited.
            newRange = range.Clone

            If beginRowIndex <= range.BeginCell.RowIndex And range.EndCell.RowIndex <= endRowIndex _
            And beginColumnIndex <= range.BeginCell.ColumnIndex And range.EndCell.ColumnIndex <= endColumnIndex Then
                wsPart.DeletePart(tableDefPart)
            ElseIf endRowIndex < range.BeginCell.RowIndex Then
                If (beginColumnIndex <= range.BeginCell.ColumnIndex And range.EndCell.ColumnIndex <= endColumnIndex) Then
                    newRange.BeginCell.RowIndex = range.BeginCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                    newRange.EndCell.RowIndex = range.EndCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                    tbl.Reference.Value = XLRangeToString(newRange)
                ElseIf (range.BeginCell.ColumnIndex < beginColumnIndex And beginColumnIndex < range.EndCell.ColumnIndex) Or (range.BeginCell.ColumnIndex < endColumnIndex And endColumnIndex < range.EndCell.ColumnIndex) Then
                    Throw New ArgumentException("Unable to shift cells in a table.")
                End If
            Else
                ' Here the block ends at or below the table's first row. Any overlap with the
                ' header row fails.
                If IsRectangleIntersecting(beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex,
                                           range.BeginCell.RowIndex, range.BeginCell.ColumnIndex, range.BeginCell.RowIndex, range.EndCell.ColumnIndex) Then
                    Throw New ArgumentException("Unable to remove the first row of a table.")
                End If

                ' Overlap with the data rows shrinks the table only when the block spans all its
                ' columns, and fails otherwise. A block below or beside the table changes nothing.
                If IsRectangleIntersecting(beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex,
                                          range.BeginCell.RowIndex + 1, range.BeginCell.ColumnIndex, range.EndCell.RowIndex, range.EndCell.ColumnIndex) Then
                    If (beginColumnIndex <= range.BeginCell.ColumnIndex And range.EndCell.ColumnIndex <= endColumnIndex) Then
                        ' Only the deleted rows inside the table shrink it. Deleting rows 7 to 12
                        ' from a table at rows 5 to 10 leaves it at rows 5 to 6.
                        newRange.EndCell.RowIndex = range.EndCell.RowIndex - (System.Math.Min(endRowIndex, range.EndCell.RowIndex) - beginRowIndex + 1)
                        ' At least the header and one data row are kept. For example, a table at
                        ' rows 5 to 8 with rows 6 to 9 deleted would end at row 5, so it ends at
                        ' row 6 instead.
                        If newRange.EndCell.RowIndex <= newRange.BeginCell.RowIndex Then newRange.EndCell.RowIndex = newRange.BeginCell.RowIndex + 1
                        tbl.Reference.Value = XLRangeToString(newRange)
                    Else
                        Throw New ArgumentException("Unable to shift cells in a table.")
                    End If
                End If
            End If

            ' The auto filter reference is set to the table reference, so it follows any move or
            ' shrink made above.
            If tbl.AutoFilter IsNot Nothing AndAlso tbl.AutoFilter.Reference IsNot Nothing Then
                tbl.AutoFilter.Reference = tbl.Reference
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adjusts each table for a deletion of columns within the block, removing and renumbering
    ''' table columns to match. It throws ArgumentException in some cases where the block covers
    ''' only part of a table's rows.
    ''' </summary>
    Private Sub UpdateTablesWhenDeleteRangeByColumn(ByVal wsPart As WorksheetPart, ByVal beginRowIndex As UInt32, ByVal beginColumnIndex As UInt32, ByVal endRowIndex As UInt32, ByVal endColumnIndex As UInt32)
        Dim range As RangeStruct, newRange As RangeStruct
        Dim tbl As Table
        For Each tableDefPart In wsPart.TableDefinitionParts.ToArray
            tbl = tableDefPart.Table
            range = XLGetRange(tbl.Reference.Value)
            newRange = range.Clone

            ' A table changes only when the block spans all its rows. The branches below then
            ' depend on where the block's columns fall.
            If (beginRowIndex <= range.BeginCell.RowIndex _
                And range.EndCell.RowIndex <= endRowIndex) Then
                If (beginColumnIndex <= range.BeginCell.ColumnIndex _
                    And range.EndCell.ColumnIndex <= endColumnIndex) Then
                    wsPart.DeletePart(tableDefPart)
                ElseIf (beginColumnIndex < range.BeginCell.ColumnIndex _
                    And range.BeginCell.ColumnIndex <= endColumnIndex) _
                    And (endColumnIndex < range.EndCell.ColumnIndex) Then
                    Dim beginNumber As Integer, endNumber As Integer
                    beginNumber = 1
                    ' Table columns are matched by Id, which the code treats as the 1-based
                    ' position within the table. For example, table C:G with block B:D gives
                    ' endNumber 2: Ids 1 and 2 are removed, Ids 3 to 5 become 1 to 3, and the
                    ' table ends at B:D.
                    endNumber = endColumnIndex - range.BeginCell.ColumnIndex + 1

                    For Each col As TableColumn In tbl.TableColumns.ToArray
                        If col.Id.Value >= beginNumber Then
                            If col.Id.Value >= beginNumber And col.Id.Value <= endNumber Then
                                col.Remove()
                            ElseIf col.Id.Value > endNumber Then
                                ' Columns after the removed run are renumbered down, so the Ids
                                ' stay contiguous from 1.
                                col.Id.Value = col.Id.Value - (endNumber - beginNumber + 1)
                            End If
                        End If
                    Next
                    ' The Count attribute is lowered by the number of columns removed, so it
                    ' matches the remaining list.
                    tbl.TableColumns.Count.Value = tbl.TableColumns.Count.Value - (endNumber - beginNumber + 1)
                    newRange.BeginCell.ColumnIndex = CInt(beginColumnIndex)
                    newRange.EndCell.ColumnIndex = range.EndCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    tbl.Reference.Value = XLRangeToString(newRange)
                ElseIf (range.BeginCell.ColumnIndex < beginColumnIndex And beginColumnIndex <= range.EndCell.ColumnIndex) And _
                    (range.EndCell.ColumnIndex <= endColumnIndex) Then
                    Dim beginNumber As Integer, endNumber As Integer
                    beginNumber = beginColumnIndex - range.BeginCell.ColumnIndex + 1
                    endNumber = range.EndCell.ColumnIndex - range.BeginCell.ColumnIndex + 1

                    For Each col As TableColumn In tbl.TableColumns.ToArray
                        If col.Id.Value >= beginNumber Then
                            If col.Id.Value >= beginNumber And col.Id.Value <= endNumber Then
                                col.Remove()
                            ElseIf col.Id.Value > endNumber Then
                                col.Id.Value = col.Id.Value - (endNumber - beginNumber + 1)
                            End If
                        End If
                    Next
                    tbl.TableColumns.Count.Value = tbl.TableColumns.Count.Value - (endNumber - beginNumber + 1)
                    newRange.EndCell.ColumnIndex = beginColumnIndex - 1
                    tbl.Reference.Value = XLRangeToString(newRange)

                ElseIf (range.BeginCell.ColumnIndex <= beginColumnIndex And endColumnIndex < range.EndCell.ColumnIndex) Or
                    (range.BeginCell.ColumnIndex < beginColumnIndex And endColumnIndex <= range.EndCell.ColumnIndex) Then
                    Dim beginNumber As Integer, endNumber As Integer
                    beginNumber = beginColumnIndex - range.BeginCell.ColumnIndex + 1
                    endNumber = endColumnIndex - range.BeginCell.ColumnIndex + 1

                    For Each col As TableColumn In tbl.TableColumns.ToArray
                        If col.Id.Value >= beginNumber Then
                            If col.Id.Value >= beginNumber And col.Id.Value <= endNumber Then
                                col.Remove()
                            ElseIf col.Id.Value > endNumber Then
                                col.Id.Value = col.Id.Value - (endNumber - beginNumber + 1)
                            End If
                        End If
                    Next
                    tbl.TableColumns.Count.Value = tbl.TableColumns.Count.Value - (endNumber - beginNumber + 1)
                    newRange.EndCell.ColumnIndex = range.EndCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    tbl.Reference.Value = XLRangeToString(newRange)
                ElseIf (endColumnIndex < range.BeginCell.ColumnIndex) Then
                    newRange.BeginCell.ColumnIndex = range.BeginCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    newRange.EndCell.ColumnIndex = range.EndCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    tbl.Reference.Value = XLRangeToString(newRange)
                End If
            ElseIf (endColumnIndex <= range.EndCell.ColumnIndex) _
                AndAlso ((beginRowIndex <= range.BeginCell.RowIndex And range.BeginCell.RowIndex <= endRowIndex) Or _
                (beginRowIndex <= range.EndCell.RowIndex And range.EndCell.RowIndex <= endRowIndex)) Then
                Throw New ArgumentException("Unable to shift cells in a table.")
            End If

            If tbl.AutoFilter IsNot Nothing AndAlso tbl.AutoFilter.Reference IsNot Nothing Then
                tbl.AutoFilter.Reference = tbl.Reference
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False when an earlier cell in the array, compared by reference, holds the same text
    ''' ignoring case, with both cells stored as shared strings. The scan stops at the cell itself,
    ''' so the first of a set of duplicates counts as unique and each later one does not.
    ''' </summary>
    Private Function IsUniqueCellValue(ByVal wsPart As WorksheetPart, ByVal cell As Cell, ByVal cells As Cell()) As Boolean
        IsUniqueCellValue = True
        For Each otherCell In cells
            If otherCell Is cell Then Exit For
            If GetCellValue(wsPart, otherCell).ToUpper = GetCellValue(wsPart, cell).ToUpper _
                And (otherCell.DataType IsNot Nothing AndAlso otherCell.DataType.Value = CellValues.SharedString) _
                And (cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString) Then
                IsUniqueCellValue = False
            End If
        Next
    End Function

    ''' <summary>
    ''' Appends startNumber, then startNumber+1 and so on to baseName, and returns the first
    ''' candidate that no cell's text matches, ignoring case. For example, base Column with start 1
    ''' and header texts Column1 and empty gives Column2. With no cells, baseName comes back
    ''' unchanged; if every candidate clashes, the last one tried is returned.
    ''' </summary>
    Private Function GetUniqueTableColumnName(ByVal wsPart As WorksheetPart, ByVal cells As Cell(), ByVal baseName As String, ByVal startNumber As Short) As String
        GetUniqueTableColumnName = baseName
        For i As Integer = 0 To cells.Count - 1
            GetUniqueTableColumnName = baseName & (startNumber + i)
            Dim isConflict = False
            For Each otherCell In cells
                ' Values are read afresh on each call, so names given to earlier cells in the
                ' caller's loop count as conflicts.
                If GetCellValue(wsPart, otherCell).ToUpper = GetUniqueTableColumnName.ToUpper Then isConflict = True
            Next
            If Not isConflict Then Exit For
        Next
    End Function

    ''' <summary>
    ''' Makes the table's header row hold a non-empty, unique shared string in each table column,
    ''' creating the row and any missing header cells as needed.
    ''' </summary>
    Private Sub ValidateCellForTableColumnName(ByVal wsPart As WorksheetPart, ByVal table As Table)
        Dim range = XLGetRange(table.Reference.Value)

        Dim wbPart = CType(wsPart.GetParentParts.First, WorkbookPart)
        Dim sheetDataElement = wsPart.Worksheet.GetFirstChild(Of SheetData)()
        Dim headerRow As Row = Nothing
        ' The first row at or below the header row; a missing header row goes in before it.
        Dim targetRow = (From sheetRow In sheetDataElement.Elements(Of Row)() Where (sheetRow.RowIndex.Value >= range.BeginCell.RowIndex)).FirstOrDefault

        If targetRow IsNot Nothing AndAlso targetRow.RowIndex.Value = range.BeginCell.RowIndex Then
            headerRow = targetRow
        Else
            headerRow = New Row
            headerRow.RowIndex = CUInt(range.BeginCell.RowIndex)
            sheetDataElement.InsertBefore(headerRow, targetRow)
        End If

        Dim headerCell As Cell
        For colIndex = range.BeginCell.ColumnIndex To range.EndCell.ColumnIndex
            headerCell = InsertCellInRow(wsPart, headerRow, colIndex)
            ' A header cell not stored as a shared string, including a newly inserted one, has its
            ' current text added to the shared string table and is pointed at that item. After
            ' this loop each header cell in range is a shared string, which IsUniqueCellValue's
            ' type test needs.
            If headerCell.DataType Is Nothing OrElse headerCell.DataType.Value <> CellValues.SharedString Then
                Dim currentValue = GetCellValue(wsPart, headerCell)
                Dim id = InsertSharedStringItem(wbPart, currentValue)
                headerCell.CellValue = New CellValue(id.ToString)
                headerCell.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)
            End If
        Next

        ' The cells are gathered after the conversion, so the array includes any cells just
        ' inserted.
        Dim cells = (From cell In headerRow.Elements(Of Cell)() Where GetColumnIndex(cell.CellReference.Value) >= range.BeginCell.ColumnIndex AndAlso GetColumnIndex(cell.CellReference.Value) <= range.EndCell.ColumnIndex).ToArray
        For Each cell In cells
            Dim value = GetCellValue(wsPart, cell)
            ' An empty header gets a name of the form ColumnN, numbered from 1. A repeated text
            ' keeps its text with a number appended from 2, so a second Amount becomes Amount2.
            If value = "" Then
                Dim newValue = GetUniqueTableColumnName(wsPart, cells, "Column", 1)
                Dim id = InsertSharedStringItem(wbPart, newValue)
                cell.CellValue = New CellValue(id.ToString)
                cell.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)
            ElseIf Not IsUniqueCellValue(wsPart, cell, cells) Then
                Dim newValue = GetUniqueTableColumnName(wsPart, cells, value, 2)
                Dim id = InsertSharedStringItem(wbPart, newValue)
                cell.CellValue = New CellValue(id.ToString)
                cell.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies each header cell's text into the matching TableColumn name. Columns are taken in
    ''' document order and paired with header cells from the table's first column rightwards.
    ''' </summary>
    Private Sub RefreshTableColumnName(ByVal wsPart As WorksheetPart, ByVal table As Table)
        Dim range = XLGetRange(table.Reference.Value)
        Dim columnOffset As Integer = 0
        For Each col In table.Descendants(Of TableColumn)()
            ' The header row is the sheet row whose index equals the table's first row.
            Dim headerRow = (From sheetRow In wsPart.Worksheet.Descendants(Of Row)() Where (sheetRow.RowIndex.Value = range.BeginCell.RowIndex)).FirstOrDefault
            col.Name.Value = GetCellValueInRow(wsPart, headerRow, range.BeginCell.ColumnIndex + columnOffset)
            columnOffset += 1
        Next
    End Sub

End Module
