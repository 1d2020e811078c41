' Copies, inserts and deletes blocks of worksheet rows, columns or rectangular ranges in an Open
' XML spreadsheet. Each public routine validates its 1-based bounds against
' XLMaxRowNumber/XLMaxColumnNumber. It then follows the same pattern: clone the source rows, cells
' or column definitions, clear or shift the destination area, and place the clones. Afterwards it
' asks companion routines to adjust the calculation chain, formulas, tables, merged cells, images
' and other references. The clone step always runs before the destination is cleared or shifted,
' so the copies reflect the sheet as it stood when the call began.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel


    ''' <summary>
    ''' Removes the rectangle of cells between the given rows and columns and shifts the cells to
    ''' its right, within those rows only, left by the rectangle's width. Rows outside the band keep
    ''' their columns unchanged.
    ''' </summary>
    Friend Sub XLDeleteRangeByColumn(ByRef wsPart As WorksheetPart,
                                     ByVal beginRowIndex As UInt32, ByVal beginColumnIndex As UInt32, ByVal endRowIndex As UInt32, ByVal endColumnIndex As UInt32)
        ' The indexes are unsigned, so the "<= 0" tests only reject zero, which makes every index
        ' 1-based.
        If beginRowIndex > endRowIndex Or beginRowIndex <= 0 Or beginColumnIndex > endColumnIndex Or beginColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild range.")
        End If

        ' For example, deleting columns 3 to 5 gives a width of 3, so a cell at column 7 in an
        ' affected row ends up at column 4.
        Dim width As UInt32 = endColumnIndex - beginColumnIndex + 1

        ' Images and tables are adjusted first, while the cells still sit at their original
        ' positions.
        UpdateImagesWhenDeleteRangeByColumn(wsPart, beginColumnIndex, endColumnIndex, beginRowIndex, endRowIndex)
        UpdateTablesWhenDeleteRangeByColumn(wsPart, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)

        Dim wbPart As WorkbookPart = CType(wsPart.GetParentParts.First, WorkbookPart)
        ' The query is lazy and runs in the For Each below. It sees only rows actually present in
        ' the sheet XML, so missing rows are skipped.
        Dim rows = From row In wsPart.Worksheet.Descendants(Of Row)() Where row.RowIndex.Value >= beginRowIndex And row.RowIndex.Value <= endRowIndex

        For Each row In rows
            ' The deleted columns are emptied first, so renaming the cells on their right cannot
            ' collide with cells that are still in the gap.
            RemoveCellsInRow(wbPart, row, beginColumnIndex, endColumnIndex)

            ' Cells without a CellReference cannot be placed by column and are left untouched.
            Dim cells = From cell In row.Elements(Of Cell)() Where cell.CellReference IsNot Nothing AndAlso
                GetColumnIndex(cell.CellReference.Value) > endColumnIndex
            For Each cell In cells
                Dim columnIndex As UInt32 = GetColumnIndex(cell.CellReference.Value) - width
                cell.CellReference = New StringValue(CellIndexToAddress(row.RowIndex.Value, columnIndex))
            Next
        Next

        ' Formulas, merged areas and other references are updated only after the cells have
        ' reached their new addresses.
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.DeleteRange, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, ShiftDirectionValues.ByColumn)
        UpdateMergeCellsWhenDeleteRangeByColumn(wsPart, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.DeleteRange, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, ShiftDirectionValues.ByColumn)
    End Sub

    ''' <summary>
    ''' Overwrites whole rows starting at destBeginRowIndex with count consecutive copies of the
    ''' source rows. This is a copy over existing rows, not an insert, so rows below the destination
    ''' band do not move.
    ''' </summary>
    Friend Sub XLCopyRows(ByRef wsPart As WorksheetPart,
                          ByVal sourceBeginRowIndex As UInt32, ByVal sourceEndRowIndex As UInt32, ByVal destBeginRowIndex As UInt32, Optional ByVal count As Integer = 1)
        If count <= 0 Then Exit Sub
        ' A single copy onto its own position would change nothing, so it returns early.
        If sourceBeginRowIndex = destBeginRowIndex And count = 1 Then Exit Sub

        If sourceBeginRowIndex > sourceEndRowIndex Or sourceBeginRowIndex <= 0 Then
            Throw New ArgumentException("Invaild source row index.")
        End If
        If destBeginRowIndex <= 0 Then
            Throw New ArgumentException("Invaild destination row index.")
        End If

        ' Only row bounds are given here, and the range's Height decides how many rows each copy
        ' occupies.
        Dim sourceRange As New RangeStruct("", sourceBeginRowIndex, 0, sourceEndRowIndex, 0)
        ' For example, source rows 2 to 4 (Height 3) copied to row 10 with count 2 fill rows 10 to
        ' 15.
        Dim newEndRowIndex As UInt32 = destBeginRowIndex + sourceRange.Height * count - 1
        If sourceEndRowIndex > XLMaxRowNumber Or newEndRowIndex > XLMaxRowNumber Then
            Throw New ArgumentException("The row index can not be greater than " & XLMaxRowNumber & ".")
        End If

        Dim sourceRows As New List(Of Row)
        ' The source rows are cloned before the destination is cleared, so overlapping source and
        ' destination bands still copy the original content.
        CloneRows(wsPart, sourceRange, True, sourceRows)
        RemoveRows(wsPart, destBeginRowIndex, newEndRowIndex)
        ' The calculation chain is updated for every column of the overwritten rows.
        UpdateCalculationChainWhenChangeRange(wsPart, RangeActionValues.CopyRange, destBeginRowIndex, 1, newEndRowIndex, XLMaxColumnNumber, ShiftDirectionValues.ByRow)
        InsertSourceRows(wsPart, sourceRows, sourceBeginRowIndex, destBeginRowIndex, sourceRange.Height, count)

        ' Tables, merges and images are given the source band across all columns, 1 to
        ' XLMaxColumnNumber, to match the whole-row copy.
        UpdateTablesWhenCopyRowRange(wsPart, sourceBeginRowIndex, 1, sourceEndRowIndex, XLMaxColumnNumber, destBeginRowIndex, 1, count)
        UpdateMergeCellsWhenCopyRowRange(wsPart, sourceBeginRowIndex, 1, sourceEndRowIndex, XLMaxColumnNumber, destBeginRowIndex, 1, count)
        UpdateImagesWhenCopyRowRange(wsPart, sourceBeginRowIndex, 1, sourceEndRowIndex, XLMaxColumnNumber, destBeginRowIndex, 1, count)
    End Sub

    ''' <summary>
    ''' Works like XLCopyRows but limits the copy to the source range's columns. Each copy lands in
    ''' the same columns, stacked vertically from beginRowIndex, and cells outside those columns in
    ''' the destination rows are kept.
    ''' </summary>
    Friend Sub XLCopyRangeByRow(ByRef wsPart As WorksheetPart,
                                ByVal sourceRange As RangeStruct, ByVal beginRowIndex As UInt32, Optional ByVal count As Integer = 1)
        If count <= 0 Then Exit Sub
        If sourceRange.BeginCell.RowIndex = beginRowIndex And count = 1 Then Exit Sub

        If sourceRange.BeginCell.RowIndex > sourceRange.EndCell.RowIndex Or sourceRange.BeginCell.RowIndex <= 0 _
        Or sourceRange.BeginCell.ColumnIndex > sourceRange.EndCell.ColumnIndex Or sourceRange.BeginCell.ColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild source range.")
        End If
        If beginRowIndex <= 0 Then
            Throw New ArgumentException("Invaild destination row index.")
        End If

        ' For example, a 2-row source copied to row 20 with count 3 occupies rows 20 to 25.
        Dim newEndRowIndex As UInt32 = CType(beginRowIndex + sourceRange.Height * count - 1, UInt32)
        If sourceRange.EndCell.RowIndex > XLMaxRowNumber Or newEndRowIndex > XLMaxRowNumber Then
            Throw New ArgumentException("The row index can not be greater than " & XLMaxRowNumber & ".")
        End If
        If sourceRange.EndCell.ColumnIndex > XLMaxColumnNumber Or sourceRange.EndCell.ColumnIndex > XLMaxColumnNumber Then
            Throw New ArgumentException("The column index can not be greater than " & XLMaxColumnNumber & ".")
        End If

        Dim sourceRows As New List(Of Row)
        CloneRows(wsPart, sourceRange, True, sourceRows)
        ' Only the destination rectangle is cleared, bounded by the source's own column span.
        RemoveRange(wsPart, beginRowIndex, sourceRange.BeginCell.ColumnIndex, newEndRowIndex, sourceRange.EndCell.ColumnIndex)
        UpdateCalculationChainWhenChangeRange(wsPart, RangeActionValues.CopyRange, beginRowIndex, sourceRange.BeginCell.ColumnIndex, newEndRowIndex, sourceRange.EndCell.ColumnIndex, ShiftDirectionValues.ByRow)
        InsertSourceRangeByRow(wsPart, sourceRows, sourceRange, beginRowIndex, count)

        UpdateTablesWhenCopyRowRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, beginRowIndex, sourceRange.BeginCell.ColumnIndex, count)
        UpdateMergeCellsWhenCopyRowRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, beginRowIndex, sourceRange.BeginCell.ColumnIndex, count)
        UpdateImagesWhenCopyRowRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, beginRowIndex, sourceRange.BeginCell.ColumnIndex, count)
    End Sub

    ''' <summary>
    ''' Overwrites whole columns starting at destBeginColumnIndex with count copies of the source
    ''' columns. Both the column definitions and the cells of every existing row are copied.
    ''' </summary>
    Friend Sub XLCopyColumns(ByVal wsPart As WorksheetPart,
                             ByVal sourceBeginColumnIndex As UInt32, ByVal sourceEndColumnIndex As UInt32, ByVal destBeginColumnIndex As UInt32, Optional ByVal count As Integer = 1)
        If count <= 0 Then Exit Sub
        If sourceBeginColumnIndex = destBeginColumnIndex And count = 1 Then Exit Sub

        If sourceBeginColumnIndex > sourceEndColumnIndex Or sourceBeginColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild source column index.")
        End If
        If destBeginColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild destination column index.")
        End If

        ' Only column bounds are given here, and Width decides how many columns each copy spans.
        Dim sourceRange As New RangeStruct("", 0, sourceBeginColumnIndex, 0, sourceEndColumnIndex)
        ' For example, source columns 2 to 3 (Width 2) copied to column 8 with count 2 fill
        ' columns 8 to 11.
        Dim newEndColumnIndex As UInt32 = CType(destBeginColumnIndex + sourceRange.Width * count - 1, UInt32)
        If sourceEndColumnIndex > XLMaxColumnNumber Or newEndColumnIndex > XLMaxColumnNumber Then
            Throw New ArgumentException("The column index can not be greater than " & XLMaxColumnNumber & ".")
        End If

        Dim sourceColumns As New List(Of Column)
        ' Column definitions are cloned and replaced first. Cell contents are handled row by row
        ' further down.
        XLCloneColumns(wsPart, sourceRange, sourceColumns)
        RemoveColumns(wsPart, destBeginColumnIndex, newEndColumnIndex)
        InsertSourceColumns(wsPart, sourceColumns, sourceBeginColumnIndex, destBeginColumnIndex, sourceRange.Width, count)

        Dim wbPart As WorkbookPart = CType(wsPart.GetParentParts.First, WorkbookPart)
        Dim sheetName As String = GetSheetName(wbPart, wsPart)
        ' Collapses doubled apostrophes in the sheet name before it is handed to
        ' InsertSourceCellsInRow for formula handling.
        Dim sheetNameForFormula As String = sheetName.Replace("''", "'")

        ' Every row is processed, because a whole-column copy can touch any row that has cells.
        For Each row In wsPart.Worksheet.Descendants(Of Row)()
            Dim sourceCells As New List(Of Cell)
            ' Each row's source cells are cloned before that row's destination cells are removed,
            ' which keeps overlapping copies correct.
            CloneCells(row, sourceRange, True, sourceCells)

            RemoveCellsInRow(wbPart, row, destBeginColumnIndex, newEndColumnIndex)

            InsertSourceCellsInRow(sheetNameForFormula, row, sourceCells, sourceBeginColumnIndex, destBeginColumnIndex, sourceRange.Width, count)
        Next

        ' The calculation chain update covers every row, from 1 to XLMaxRowNumber, within the
        ' destination columns.
        UpdateCalculationChainWhenChangeRange(wsPart, RangeActionValues.CopyRange, 1, destBeginColumnIndex, XLMaxRowNumber, newEndColumnIndex, ShiftDirectionValues.ByColumn)

        UpdateTablesWhenCopyColumnRange(wsPart, 1, sourceBeginColumnIndex, XLMaxRowNumber, sourceEndColumnIndex, 1, destBeginColumnIndex, count)
        UpdateMergeCellsWhenCopyColumnRange(wsPart, 1, sourceBeginColumnIndex, XLMaxRowNumber, sourceEndColumnIndex, 1, destBeginColumnIndex, count)
        UpdateImagesWhenCopyColumnRange(wsPart, 1, sourceBeginColumnIndex, XLMaxRowNumber, sourceEndColumnIndex, 1, destBeginColumnIndex, count)
    End Sub

    ''' <summary>
    ''' Copies a rectangular range sideways: count copies are laid side by side from
    ''' beginColumnIndex in the same rows as the source. Column definitions are not touched, and
    ''' only rows present in the sheet within the source row span are processed.
    ''' </summary>
    Friend Sub XLCopyRangeByColumn(ByRef wsPart As WorksheetPart,
                             ByVal sourceRange As RangeStruct, ByVal beginColumnIndex As Integer, Optional ByVal count As Integer = 1)
        If count <= 0 Then Exit Sub
        If sourceRange.BeginCell.ColumnIndex = beginColumnIndex And count = 1 Then Exit Sub

        If sourceRange.BeginCell.RowIndex > sourceRange.EndCell.RowIndex Or sourceRange.BeginCell.RowIndex <= 0 _
        Or sourceRange.BeginCell.ColumnIndex > sourceRange.EndCell.ColumnIndex Or sourceRange.BeginCell.ColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild source range.")
        End If

        If sourceRange.EndCell.RowIndex > XLMaxRowNumber Then
            Throw New ArgumentException("The row index can not be greater than " & XLMaxRowNumber & ".")
        End If

        ' For example, source columns 2 to 3 (Width 2) copied to column 6 with count 3 fill
        ' columns 6 to 11.
        Dim newEndColumnIndex As UInt32 = beginColumnIndex + sourceRange.Width * count - 1
        If sourceRange.EndCell.ColumnIndex > XLMaxColumnNumber Or newEndColumnIndex > XLMaxColumnNumber Then
            Throw New ArgumentException("The column index can not be greater than " & XLMaxColumnNumber & ".")
        End If

        Dim wbPart As WorkbookPart = CType(wsPart.GetParentParts.First, WorkbookPart)
        Dim sheetName As String = GetSheetName(wbPart, wsPart)
        Dim sheetNameForFormula As String = sheetName.Replace("''", "'")

        ' Only rows inside the source's row span are visited, so cells above and below the range
        ' keep their places.
        Dim rows = wsPart.Worksheet.Descendants(Of Row)().Where(Function(row) row.RowIndex.Value >= sourceRange.BeginCell.RowIndex AndAlso row.RowIndex.Value <= sourceRange.EndCell.RowIndex)

        For Each row In rows
            Dim sourceCells As New List(Of Cell)
            CloneCells(row, sourceRange, True, sourceCells)

            RemoveCellsInRow(wbPart, row, beginColumnIndex, newEndColumnIndex)

            InsertSourceCellsInRow(sheetNameForFormula, row, sourceCells, sourceRange.BeginCell.ColumnIndex, beginColumnIndex, sourceRange.Width, count)
        Next

        ' The calculation chain, tables, merges and images are restricted to the source rows and
        ' the destination columns.
        UpdateCalculationChainWhenChangeRange(wsPart, RangeActionValues.CopyRange, sourceRange.BeginCell.RowIndex, beginColumnIndex,
                                              sourceRange.EndCell.RowIndex, newEndColumnIndex, ShiftDirectionValues.ByColumn)

        UpdateTablesWhenCopyColumnRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex,
                                              sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, sourceRange.BeginCell.RowIndex, beginColumnIndex, count)
        UpdateMergeCellsWhenCopyColumnRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex,
                                            sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, sourceRange.BeginCell.RowIndex, beginColumnIndex, count)
        UpdateImagesWhenCopyColumnRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex,
                                              sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, sourceRange.BeginCell.RowIndex, beginColumnIndex, count)
    End Sub

    ''' <summary>
    ''' Inserts count copies of the source rows at destBeginRowIndex and pushes the existing rows
    ''' there and below further down. When copy is False, the flag is passed unchanged to CloneRows
    ''' and to the table, merge and image updates.
    ''' </summary>
    Friend Sub XLInsertRowsFrom(ByVal wsPart As WorksheetPart, ByVal sourceBeginRowIndex As UInt32, ByVal sourceEndRowIndex As UInt32,
    ByVal destBeginRowIndex As UInt32, Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = False)
        If count <= 0 Then Exit Sub
        If sourceBeginRowIndex > sourceEndRowIndex Or sourceBeginRowIndex <= 0 Then
            Throw New ArgumentException("Invaild row index.")
        End If

        Dim sourceRange As New RangeStruct("", sourceBeginRowIndex, 0, sourceEndRowIndex, 0)
        ' The last inserted row is destBeginRowIndex + Height * count - 1. For example, inserting
        ' rows 5 to 6 twice at row 10 ends at row 13, and that value must stay within
        ' XLMaxRowNumber.
        If sourceRange.EndCell.RowIndex > XLMaxRowNumber Or destBeginRowIndex + sourceRange.Height * count - 1 > XLMaxRowNumber Then
            Throw New ArgumentException("The row index can not be greater than " & XLMaxRowNumber & ".")
        End If

        Dim sourceRows As New List(Of Row)
        ' The rows are cloned before anything moves, so a source band lying below the insertion
        ' point is captured before it shifts.
        CloneRows(wsPart, sourceRange, copy, sourceRows)

        ' This opens a gap of Height * count rows starting at destBeginRowIndex for the clones to
        ' fill.
        MoveEndRowsDown(wsPart, destBeginRowIndex, sourceRange.Height * count)

        ' Formulas are adjusted for the newly opened band after the shift and before the clones
        ' are placed into it.
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.InsertRange, destBeginRowIndex, 1,
                                      destBeginRowIndex + sourceRange.Height * count - 1, XLMaxColumnNumber, ShiftDirectionValues.ByRow)
        InsertSourceRows(wsPart, sourceRows, sourceBeginRowIndex, destBeginRowIndex, sourceRange.Height, count)
        UpdateTablesWhenInsertRangeByRow(wsPart, sourceBeginRowIndex, 1,
        sourceEndRowIndex, XLMaxColumnNumber, destBeginRowIndex, 1, count, copy)
        UpdateMergeCellsWhenInsertRows(wsPart, sourceBeginRowIndex, sourceEndRowIndex, destBeginRowIndex, count, copy)
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.InsertRange, destBeginRowIndex, 1,
                                      destBeginRowIndex + sourceRange.Height * count - 1, XLMaxColumnNumber, ShiftDirectionValues.ByRow)
        UpdateImagesWhenInsertRowRange(wsPart, sourceBeginRowIndex, 1,
        sourceEndRowIndex, XLMaxColumnNumber, destBeginRowIndex, 1, count, copy)
        ' Manual row breaks at or below the insertion point are shifted by the number of inserted
        ' rows.
        UpdateRowBreaksWhenInsertRows(wsPart, destBeginRowIndex, sourceRange.Height * count)
    End Sub

    ''' <summary>
    ''' Inserts count copies of a rectangular range at beginRowIndex. Only cells in the source's
    ''' columns move down, so columns outside that span keep their rows.
    ''' </summary>
    Friend Sub XLInsertRangeByRowFrom(ByRef wsPart As WorksheetPart, ByVal sourceRange As RangeStruct, ByVal beginRowIndex As UInt32,
                               Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = False)
        If count <= 0 Then Exit Sub
        If sourceRange.BeginCell.RowIndex > sourceRange.EndCell.RowIndex Or sourceRange.BeginCell.RowIndex <= 0 _
            Or sourceRange.BeginCell.ColumnIndex > sourceRange.EndCell.ColumnIndex Or sourceRange.BeginCell.ColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild range.")
        End If

        If beginRowIndex + sourceRange.Height * count > XLMaxRowNumber Then
            Throw New ArgumentException("The row index can not be greater than " & XLMaxRowNumber & ".")
        End If

        Dim sourceRows As New List(Of Row)
        CloneRows(wsPart, sourceRange, copy, sourceRows)

        ' The shift is limited to the source's column span, so other columns keep their rows.
        MoveEndRangeDown(wsPart, beginRowIndex, sourceRange.Height * count, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.ColumnIndex)

        ' Formulas and references are adjusted only for the inserted rectangle, from beginRowIndex
        ' down Height * count rows and across the source's columns.
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.InsertRange, beginRowIndex, sourceRange.BeginCell.ColumnIndex,
                                      CUInt(beginRowIndex + sourceRange.Height * count - 1), sourceRange.EndCell.ColumnIndex, ShiftDirectionValues.ByRow)

        InsertSourceRangeByRow(wsPart, sourceRows, sourceRange, beginRowIndex, count)

        UpdateTablesWhenInsertRangeByRow(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex,
        sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, beginRowIndex, sourceRange.BeginCell.ColumnIndex, count, copy)
        ' The merged-cell and image updates receive the copy flag together with the original
        ' source position, which the shift has already moved past.
        UpdateMergeCellsWhenInsertRangeByRow(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, beginRowIndex, sourceRange.BeginCell.ColumnIndex, count, copy)
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.InsertRange, beginRowIndex, sourceRange.BeginCell.ColumnIndex,
                                        CUInt(beginRowIndex + sourceRange.Height * count - 1), sourceRange.EndCell.ColumnIndex, ShiftDirectionValues.ByRow)

        UpdateImagesWhenInsertRowRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex,
        sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, beginRowIndex, sourceRange.BeginCell.ColumnIndex, count, copy)
    End Sub

End Module
