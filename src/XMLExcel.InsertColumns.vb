' Inserts copies of whole columns, or of a column slice of some rows, into an Open XML worksheet,
' and rewrites merged-cell ranges when rows, a row-bound block or columns are deleted. The
' whole-column insert first rewrites the cols element: it splits and shifts existing Column width
' records and adds clones for each repetition. It then shifts and fills each row's cells and hands
' the sheet to the helper routines for formulas, tables, merges, references, images and page
' breaks. The range insert runs the same cell and helper sequence but only on rows inside the
' source row span, and leaves Column records alone. The delete routines rewrite each mergeCell
' reference in place, drop merges the deletion consumes, and remove the mergeCells element once
' its Count reaches zero.
Option Explicit On
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel


    ''' <summary>
    ''' Inserts count back-to-back copies of columns sourceBegin..sourceEnd starting at
    ''' destBeginColumnIndex. Everything from destBeginColumnIndex rightward moves right by
    ''' Width*count. The copy flag is only forwarded to the cell, table, merge and image helpers.
    ''' </summary>
    Friend Sub XLInsertColumnsFrom(ByRef wsPart As WorksheetPart, _
                                   ByVal sourceBeginColumnIndex As UInteger, _
                                   ByVal sourceEndColumnIndex As UInteger, _
                                   ByVal destBeginColumnIndex As UInteger, _
                                   Optional ByVal count As Integer = 1, _
                                   Optional ByVal copy As Boolean = False)

        ' A zero or negative count is a silent no-op, not an error.
        If count <= 0 Then
            Return
        End If

        If sourceBeginColumnIndex > sourceEndColumnIndex Or sourceBeginColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild column index.")
        End If

        ' Rows are 0 because only the column span matters here; Width is the number of source
        ' columns and drives every shift below.
        Dim sourceRange As RangeStruct = New RangeStruct("", 0, sourceBeginColumnIndex, 0, sourceEndColumnIndex)

        ' The last column of the first copy; for source 3..5 and dest 8 this is 10.
        Dim firstCopyEndColumnIndex As UInteger = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
        ' The last column of the final copy; with Width 3, count 2 and dest 8 this is 13.
        Dim newEndColumnIndex As UInteger = destBeginColumnIndex + sourceRange.Width * count - 1

        ' Check the columns index is valid or not.
        If destBeginColumnIndex <= 0 Or (sourceBeginColumnIndex < destBeginColumnIndex And destBeginColumnIndex <= sourceEndColumnIndex) _
            Or (destBeginColumnIndex < sourceBeginColumnIndex And sourceBeginColumnIndex <= firstCopyEndColumnIndex) Then
            ' Rejects a destination strictly inside (sourceBegin, sourceEnd], or a first copy that
            ' would cover sourceBegin. For source 3..5, dest 4 fails the first test and dest 1
            ' fails the second (firstCopyEnd 3). dest equal to sourceBegin passes both tests.
            Throw New ArgumentException("Invaild column index.")
        End If

        ' The column index of A to XFD is A=1 to XFD=16384.
        If sourceEndColumnIndex > XLMaxColumnNumber _
            Or (destBeginColumnIndex + sourceRange.Width * count - 1) > XLMaxColumnNumber _
            Then
            Throw New ArgumentException("The column index can not be greater than " & XLMaxColumnNumber & ".")
        End If


        ' Step 1.
        ' Get the column elements which need to clone.
        Dim sourceColumns As New List(Of Column)

        ' Step 1 clones Column records lying wholly inside the source span. A record that only
        ' partly overlaps it is not collected.
        For Each colElem As Column In wsPart.Worksheet.Descendants(Of Column)().Where( _
                                            (Function(element)
                                                 Return sourceBeginColumnIndex <= element.Min.Value And element.Max.Value <= sourceEndColumnIndex
                                             End Function)
                                        )

            ' The clone keeps the pre-shift Min/Max. Step 2 may move the live source records when
            ' they sit at or after the destination, and step 3 relies on these original positions.
            sourceColumns.Add(colElem.Clone())

        Next
        ' When the sheet has no cols element there are no Column descendants either, so neither
        ' the split nor the clone insertion ever reaches this Nothing.
        Dim columnsElem As Columns = wsPart.Worksheet.Descendants(Of Columns)().FirstOrDefault()


        ' Step 2.
        ' Split the column at the destination and shift the columns behind it.
        Dim newMaxColumnIndex As UInteger
        Dim newMinColumnIndex As UInteger

        ' ToArray snapshots the matches before the loop inserts and removes siblings; records
        ' ending before the destination are left untouched.
        For Each colElem As Column In wsPart.Worksheet.Descendants(Of Column)().Where( _
                                              (Function(element)
                                                   Return destBeginColumnIndex <= element.Max.Value
                                               End Function)
                                          ).ToArray()

            ' The record straddles the destination, so it becomes a left part ending at dest-1 and
            ' a right part moved past the inserted block.
            If colElem.Min.Value < destBeginColumnIndex And destBeginColumnIndex <= colElem.Max.Value Then

                ' Split a column into two columns.
                Dim newColumn1 As Column = colElem.Clone()
                newColumn1.Max = destBeginColumnIndex - 1
                columnsElem.InsertBefore(newColumn1, colElem)

                ' For Min 3, Max 6, dest 5, Width 2 and count 1, newEnd is 6. The left part
                ' becomes 3..4 and the right part 7..8. If the right part would start beyond
                ' XLMaxColumnNumber it is dropped instead.
                If newEndColumnIndex + 1 <= XLMaxColumnNumber Then
                    colElem.Min = newEndColumnIndex + 1
                    ' Column.Max must be less than XFD

                    Dim newColIndex As UInteger
                    ' Max is shifted by the same Width*count but capped at XLMaxColumnNumber, so a
                    ' record can be squeezed rather than pushed off the sheet.
                    newColIndex = IIf(colElem.Max.Value + sourceRange.Width * count < XLMaxColumnNumber, _
                                      colElem.Max.Value + sourceRange.Width * count, _
                                      XLMaxColumnNumber)
                    colElem.Max = newColIndex
                Else
                    colElem.Remove()
                End If

            ElseIf colElem.Min.Value >= destBeginColumnIndex Then

                ' Records starting at or after the destination move right by Width*count, with
                ' each bound capped at XLMaxColumnNumber. Min 7, Max 9 with a shift of 4 becomes
                ' 11..13.
                newMinColumnIndex = IIf(colElem.Min.Value + sourceRange.Width * count < XLMaxColumnNumber, _
                                            colElem.Min.Value + sourceRange.Width * count, _
                                            XLMaxColumnNumber)
                newMaxColumnIndex = IIf(colElem.Max.Value + sourceRange.Width * count < XLMaxColumnNumber, _
                                         colElem.Max.Value + sourceRange.Width * count, _
                                         XLMaxColumnNumber)

                ' Max is written first, so Min never rises above the current Max in between.
                colElem.Max = newMaxColumnIndex
                colElem.Min = newMinColumnIndex

            End If

        Next

        ' Searched after the shift, so this is the first record now at or beyond the destination,
        ' normally the first shifted or split-right record. The clones are inserted ahead of it to
        ' keep cols in ascending order.
        Dim insertBeforeColumn As Column = wsPart.Worksheet.Descendants(Of Column)().Where( _
                        (Function(element)
                             Return destBeginColumnIndex <= element.Min.Value
                         End Function)
                    ).FirstOrDefault()


        ' Step 3.
        ' Update and shift the columns which cloned in the step 1.
        For i = 0 To count - 1

            ' Each repetition i walks the clones in document order, so the copies of one block
            ' keep their relative order.
            For Each colElem In sourceColumns

                ' Every collected clone satisfies this test, because step 1 only kept records with
                ' Min and Max inside the source span.
                If colElem.Min.Value >= sourceBeginColumnIndex And colElem.Max.Value <= sourceEndColumnIndex Then

                    Dim newColumnElem As Column = colElem.Clone()
                    ' The offset is (dest - sourceBegin) + Width*i. Min is added to dest before
                    ' sourceBegin is subtracted, and Min >= sourceBegin, so the unsigned
                    ' intermediate never goes negative. For source 2..3, dest 6 and a clone at
                    ' 2..2, the copies land at 6..6 and 8..8.
                    newColumnElem.Min = CUInt(IIf(colElem.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i < XLMaxColumnNumber, _
                                                  colElem.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i, _
                                                  XLMaxColumnNumber))
                    newColumnElem.Max = CUInt(IIf(colElem.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i < XLMaxColumnNumber, _
                                                  colElem.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i, _
                                                  XLMaxColumnNumber))
                    columnsElem.InsertBefore(newColumnElem, insertBeforeColumn)

                ElseIf colElem.Min.Value < sourceBeginColumnIndex And sourceBeginColumnIndex <= colElem.Max.Value And colElem.Max.Value <= sourceEndColumnIndex Then

                    Dim newColumnElem As Column = colElem.Clone()
                    newColumnElem.Min = destBeginColumnIndex + sourceRange.Width * i
                    newColumnElem.Max = CUInt(IIf(colElem.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i < XLMaxColumnNumber, _
                                                  colElem.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i, _
                                                  XLMaxColumnNumber))
                    columnsElem.InsertBefore(newColumnElem, insertBeforeColumn)

                ElseIf colElem.Min.Value >= sourceBeginColumnIndex And colElem.Min.Value <= sourceEndColumnIndex And colElem.Max.Value > sourceEndColumnIndex Then

                    Dim newColumnElem As Column = colElem.Clone()
                    newColumnElem.Min = CUInt(IIf(colElem.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i < XLMaxColumnNumber, _
                                                  colElem.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + sourceRange.Width * i, _
                                                  XLMaxColumnNumber))
                    newColumnElem.Max = firstCopyEndColumnIndex + sourceRange.Width * i
                    columnsElem.InsertBefore(newColumnElem, insertBeforeColumn)

                ElseIf (colElem.Min.Value >= sourceBeginColumnIndex And colElem.Max.Value < sourceEndColumnIndex) _
                    Or (colElem.Min.Value > sourceBeginColumnIndex And colElem.Max.Value <= sourceEndColumnIndex) Then

                    Dim newColumnElem As Column = colElem.Clone()
                    newColumnElem.Min = destBeginColumnIndex + sourceRange.Width * i
                    newColumnElem.Max = firstCopyEndColumnIndex + sourceRange.Width * i
                    columnsElem.InsertBefore(newColumnElem, insertBeforeColumn)

                End If

            Next

        Next


        ' The formula helper receives the inserted block as a full-height rectangle from row 1 to
        ' XLMaxRowNumber over columns dest..newEnd. It runs before any cell moves.
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.InsertRange, 1, destBeginColumnIndex, XMLExcel.XLMaxRowNumber, destBeginColumnIndex + sourceRange.Width * count - 1, ShiftDirectionValues.ByColumn)


        ' The first parent of a worksheet part is the workbook part, which GetSheetName needs to
        ' look up this sheet's name.
        Dim workbookPart As WorkbookPart = wsPart.GetParentParts().First()
        Dim sheetName As String = GetSheetName(workbookPart, wsPart)

        ' Doubled apostrophes are collapsed to single ones before the name is handed to
        ' InsertSourceCellsInRow.
        Dim sourceSheetName As String = sheetName.Replace("''", "'")

        ' Step 4.
        ' Clone, move and insert the cells of each row.
        For Each rowElem As Row In wsPart.Worksheet.Descendants(Of Row)()

            Dim sourceCells As New List(Of Cell)

            ' Step 4 fills sourceCells from the row before the shift, mirroring steps 1–2, so the
            ' list holds the cells as they stood at their original columns.
            CloneCells(rowElem, sourceRange, copy, sourceCells)
            ' Makes room of Width*count columns at the destination in this row before the clones
            ' are placed.
            MoveEndCellsToRight(rowElem, destBeginColumnIndex, sourceRange.Width * count)
            InsertSourceCellsInRow(sourceSheetName, rowElem, sourceCells, sourceBeginColumnIndex, destBeginColumnIndex, sourceRange.Width, count)

        Next


        ' Tables, merges and images get the source rectangle plus destination and count, whereas
        ' formulas and references get the already computed destination block.
        UpdateTablesWhenInsertRangeByColumn(wsPart, 1, sourceBeginColumnIndex, XMLExcel.XLMaxRowNumber, sourceEndColumnIndex, 1, destBeginColumnIndex, count, copy)

        UpdateMergeCellsWhenInsertColumns(wsPart, sourceBeginColumnIndex, sourceEndColumnIndex, destBeginColumnIndex, count, copy)

        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.InsertRange, 1, destBeginColumnIndex, XMLExcel.XLMaxRowNumber, destBeginColumnIndex + sourceRange.Width * count - 1, ShiftDirectionValues.ByColumn)

        UpdateImagesWhenInsertColumnRange(wsPart, 1, sourceBeginColumnIndex, XMLExcel.XLMaxRowNumber, sourceEndColumnIndex, 1, destBeginColumnIndex, count, copy)

        'Update page breaks.
        UpdateColumnBreaksWhenInsertColumns(wsPart, destBeginColumnIndex, sourceRange.Width * count)

    End Sub

    ''' <summary>
    ''' Inserts count copies of the rectangle sourceRange at column beginColumnIndex, shifting cells
    ''' right only in rows inside the source row span. Unlike XLInsertColumnsFrom, it does not touch
    ''' Column records or column page breaks.
    ''' </summary>
    Friend Sub XLInsertRangeByColumnFrom(ByRef wsPart As WorksheetPart, _
                                         ByVal sourceRange As RangeStruct, _
                                         ByVal beginColumnIndex As UInteger, _
                                         Optional ByVal count As Integer = 1, _
                                         Optional ByVal copy As Boolean = False)

        If count <= 0 Then
            Return
        End If

        ' A rectangle is valid only when begin ≤ end on both axes and both begin indexes are at
        ' least 1.
        If sourceRange.BeginCell.RowIndex > sourceRange.EndCell.RowIndex _
            Or sourceRange.BeginCell.RowIndex <= 0 _
            Or sourceRange.BeginCell.ColumnIndex > sourceRange.EndCell.ColumnIndex _
            Or sourceRange.BeginCell.ColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild range.")
        End If

        If beginColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild column index.")
        End If

        ' Only the far end of the last copy is range-checked; for Width 3, count 2 and begin 16380
        ' the end is 16385 and the call is rejected.
        If beginColumnIndex + sourceRange.Width * count - 1 > XLMaxColumnNumber Then
            Throw New ArgumentException("The column index can not be greater than " & XLMaxColumnNumber & ".")
        End If


        ' The formula update is limited to the source row span rather than every row.
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.InsertRange, sourceRange.BeginCell.RowIndex, beginColumnIndex, sourceRange.EndCell.RowIndex, _
                                      beginColumnIndex + sourceRange.Width * count - 1, ShiftDirectionValues.ByColumn)


        Dim workbookPart As WorkbookPart = wsPart.GetParentParts().First()
        Dim sheetName As String = GetSheetName(workbookPart, wsPart)

        Dim sourceSheetName As String = sheetName.Replace("''", "'")


        ' Rows outside the source row span are not enumerated, so their cells keep their columns.
        For Each rowElem As Row In wsPart.Worksheet.Descendants(Of Row)().Where( _
                                            (Function(element)
                                                 Return sourceRange.BeginCell.RowIndex <= element.RowIndex.Value And element.RowIndex.Value <= sourceRange.EndCell.RowIndex
                                             End Function)
                                        )

            Dim sourceCells As New List(Of Cell)

            ' The per-row sequence of clone, shift and insert matches the whole-column insert;
            ' only the row filter differs.
            CloneCells(rowElem, sourceRange, copy, sourceCells)
            MoveEndCellsToRight(rowElem, beginColumnIndex, sourceRange.Width * count)
            InsertSourceCellsInRow(sourceSheetName, rowElem, sourceCells, sourceRange.BeginCell.ColumnIndex, beginColumnIndex, sourceRange.Width, count)

        Next

        UpdateTablesWhenInsertRangeByColumn(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, _
                                            sourceRange.BeginCell.RowIndex, beginColumnIndex, count, copy)

        UpdateMergeCellsWhenInsertRangeByColumn(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, _
                                            sourceRange.BeginCell.RowIndex, beginColumnIndex, count, copy)

        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.InsertRange, sourceRange.BeginCell.RowIndex, beginColumnIndex, sourceRange.EndCell.RowIndex, _
                                        beginColumnIndex + sourceRange.Width * count - 1, ShiftDirectionValues.ByColumn)

        UpdateImagesWhenInsertColumnRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, _
                            sourceRange.BeginCell.RowIndex, beginColumnIndex, count, copy)

    End Sub

    ''' <summary>
    ''' Rewrites merge ranges after rows beginRowIndex..endRowIndex are deleted and the rows below
    ''' move up. Merges entirely above the deletion match no branch and stay as they are.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenDeleteRows(ByVal wsPart As WorksheetPart, ByVal beginRowIndex As UInteger, ByVal endRowIndex As UInteger)
        Dim mergeCells As MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If mergeCells Is Nothing Then
            Return
        End If

        ' The number of deleted rows, which is the upward shift for anything below; deleting 3..5
        ' gives 3.
        Dim deleteRowsCount As UInteger = endRowIndex - beginRowIndex + 1
        Dim oldCellRange As RangeStruct
        Dim newCellRange As RangeStruct

        For Each mergeCell As MergeCell In mergeCells.Elements(Of MergeCell)().ToArray()

            oldCellRange = XLGetRange(mergeCell.Reference)
            newCellRange = oldCellRange.Clone()

            ' A merge lying wholly within the deleted rows disappears, and Count is kept in step
            ' by hand.
            If beginRowIndex <= oldCellRange.BeginCell.RowIndex And oldCellRange.EndCell.RowIndex <= endRowIndex Then

                mergeCell.Remove()
                mergeCells.Count.Value = mergeCells.Count.Value - 1

            ElseIf beginRowIndex < oldCellRange.BeginCell.RowIndex And oldCellRange.BeginCell.RowIndex <= endRowIndex _
                    And endRowIndex < oldCellRange.EndCell.RowIndex Then

                ' The merge starts inside the deletion and runs past it, so its surviving tail
                ' moves up to beginRowIndex. With rows 3..5 deleted, merge 4..8 becomes 3..5.
                newCellRange.BeginCell.RowIndex = beginRowIndex
                newCellRange.EndCell.RowIndex = oldCellRange.EndCell.RowIndex - deleteRowsCount
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            ElseIf oldCellRange.BeginCell.RowIndex < beginRowIndex And beginRowIndex <= oldCellRange.EndCell.RowIndex _
                    And oldCellRange.EndCell.RowIndex <= endRowIndex Then

                ' The merge starts above and ends inside the deletion, so it is cut at the row
                ' before beginRowIndex. Merge 2..4 with 3..5 deleted becomes 2..2.
                newCellRange.EndCell.RowIndex = beginRowIndex - 1
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            ElseIf (oldCellRange.BeginCell.RowIndex <= beginRowIndex And endRowIndex < oldCellRange.EndCell.RowIndex) _
                    Or (oldCellRange.BeginCell.RowIndex < beginRowIndex And endRowIndex <= oldCellRange.EndCell.RowIndex) Then

                ' The merge spans the whole deletion and only its end moves up. Merge 2..8 becomes
                ' 2..5, and merge 3..8 (sharing the first deleted row) becomes 3..5.
                newCellRange.EndCell.RowIndex = oldCellRange.EndCell.RowIndex - deleteRowsCount
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            ElseIf oldCellRange.EndCell.RowIndex > endRowIndex Then

                ' Only merges wholly below the deletion reach here; both ends move up. Merge 7..9
                ' becomes 4..6.
                newCellRange.BeginCell.RowIndex = oldCellRange.BeginCell.RowIndex - deleteRowsCount
                newCellRange.EndCell.RowIndex = oldCellRange.EndCell.RowIndex - deleteRowsCount
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            End If

        Next

        ' An empty mergeCells element is removed rather than left with Count 0.
        If mergeCells.Count.Value <= 0 Then
            mergeCells.Remove()
        End If

    End Sub

    ''' <summary>
    ''' Rewrites merge ranges after the block rows beginRowIndex..endRowIndex by columns
    ''' beginColumnIndex..endColumnIndex is deleted and the cells beneath it move up.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenDeleteRangeByRow(ByVal wsPart As WorksheetPart, ByVal beginRowIndex As UInteger, ByVal beginColumnIndex As UInteger, ByVal endRowIndex As UInteger, ByVal endColumnIndex As UInteger)
        Dim mergeCells As MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If mergeCells Is Nothing Then
            Return
        End If

        Dim oldCellRange As RangeStruct
        Dim newCellRange As RangeStruct

        For Each mergeCell As MergeCell In mergeCells.Elements(Of MergeCell)().ToArray()

            oldCellRange = XLGetRange(mergeCell.Reference)
            newCellRange = oldCellRange.Clone()

            ' A merge below the block whose columns lie inside the block's column span moves up by
            ' the block height. Deleting B2:D3 turns C5:D6 into C3:D4.
            If endRowIndex < oldCellRange.BeginCell.RowIndex _
                    And beginColumnIndex <= oldCellRange.BeginCell.ColumnIndex _
                    And oldCellRange.EndCell.ColumnIndex <= endColumnIndex Then

                newCellRange.BeginCell.RowIndex = oldCellRange.BeginCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                newCellRange.EndCell.RowIndex = oldCellRange.EndCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            ElseIf IsRectangleIntersecting(beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, _
                                           oldCellRange.BeginCell.RowIndex, oldCellRange.BeginCell.ColumnIndex, _
                                           oldCellRange.EndCell.RowIndex, oldCellRange.EndCell.ColumnIndex) _
                    Or (endRowIndex < oldCellRange.BeginCell.RowIndex And oldCellRange.BeginCell.ColumnIndex < beginColumnIndex And beginColumnIndex <= oldCellRange.EndCell.ColumnIndex) _
                    Or (endRowIndex < oldCellRange.BeginCell.RowIndex And oldCellRange.BeginCell.ColumnIndex <= endColumnIndex And endColumnIndex < oldCellRange.EndCell.ColumnIndex) Then

                ' The merge is removed when it overlaps the block, or when it lies below the block
                ' across its left or right column edge, where only part of it would move. Deleting
                ' B2:D3 removes A5:C6. Merges that are beside or above the block are left alone.
                mergeCell.Remove()
                mergeCells.Count.Value = mergeCells.Count.Value - 1

            End If

        Next

        ' An empty mergeCells element is removed rather than left with Count 0.
        If mergeCells.Count.Value <= 0 Then
            mergeCells.Remove()
        End If

    End Sub

    ''' <summary>
    ''' Column counterpart of UpdateMergeCellsWhenDeleteRows: it handles deleting columns
    ''' beginColumnIndex..endColumnIndex with the columns to the right moving left, using the same
    ''' five cases.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenDeleteColumns(ByVal wsPart As WorksheetPart, ByVal beginColumnIndex As UInteger, ByVal endColumnIndex As UInteger)
        Dim mergeCells As MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If mergeCells Is Nothing Then
            Return
        End If

        Dim deleteColumnsCount As UInteger = endColumnIndex - beginColumnIndex + 1
        Dim oldCellRange As RangeStruct
        Dim newCellRange As RangeStruct

        For Each mergeCell As MergeCell In mergeCells.Elements(Of MergeCell)().ToArray()

            oldCellRange = XLGetRange(mergeCell.Reference)
            newCellRange = oldCellRange.Clone()

            ' A merge wholly within the deleted columns is removed and Count is decremented to
            ' match.
            If beginColumnIndex <= oldCellRange.BeginCell.ColumnIndex And oldCellRange.EndCell.ColumnIndex <= endColumnIndex Then

                mergeCell.Remove()
                mergeCells.Count.Value = mergeCells.Count.Value - 1

            ElseIf beginColumnIndex < oldCellRange.BeginCell.ColumnIndex And oldCellRange.BeginCell.ColumnIndex <= endColumnIndex _
                    And endColumnIndex < oldCellRange.EndCell.ColumnIndex Then

                ' The merge starts inside the deletion and extends past it. With C..D deleted,
                ' merge D..G becomes C..E.
                newCellRange.BeginCell.ColumnIndex = beginColumnIndex
                newCellRange.EndCell.ColumnIndex = oldCellRange.EndCell.ColumnIndex - deleteColumnsCount
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            ElseIf oldCellRange.BeginCell.ColumnIndex < beginColumnIndex And beginColumnIndex <= oldCellRange.EndCell.ColumnIndex _
                    And oldCellRange.EndCell.ColumnIndex <= endColumnIndex Then

                ' The merge ends inside the deletion, so it is trimmed to the column before
                ' beginColumnIndex. B..D becomes B..B.
                newCellRange.EndCell.ColumnIndex = beginColumnIndex - 1
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            ElseIf (oldCellRange.BeginCell.ColumnIndex <= beginColumnIndex And endColumnIndex < oldCellRange.EndCell.ColumnIndex) _
                    Or (oldCellRange.BeginCell.ColumnIndex < beginColumnIndex And endColumnIndex <= oldCellRange.EndCell.ColumnIndex) Then

                ' The merge covers the whole deletion, so only its end shifts left. B..F with C..D
                ' deleted becomes B..D.
                newCellRange.EndCell.ColumnIndex = oldCellRange.EndCell.ColumnIndex - deleteColumnsCount
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            ElseIf oldCellRange.EndCell.ColumnIndex > endColumnIndex Then

                ' A merge wholly to the right moves left by the deleted count. F..H becomes D..F.
                newCellRange.BeginCell.ColumnIndex = oldCellRange.BeginCell.ColumnIndex - deleteColumnsCount
                newCellRange.EndCell.ColumnIndex = oldCellRange.EndCell.ColumnIndex - deleteColumnsCount
                mergeCell.Reference.Value = XLRangeToString(newCellRange)

            End If

        Next

        ' An empty mergeCells element is removed rather than left with Count 0.
        If mergeCells.Count.Value <= 0 Then
            mergeCells.Remove()
        End If

    End Sub

End Module
