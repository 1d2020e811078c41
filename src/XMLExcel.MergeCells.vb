' Keeps a worksheet's merged-cell list consistent when cell blocks are deleted, copied or
' inserted. Each routine finds the worksheet's MergeCells element and reads each MergeCell
' reference into a range with XLGetRange. It then does one of three things: rewrites the reference
' with shifted indexes, appends cloned merges for copied blocks, or removes merges that the
' operation would split or overwrite. Every loop walks a snapshot array, so clones appended during
' a pass are not revisited. The Count attribute is adjusted on each append and removal, and all
' routines except the two whole-row and whole-column insert routines drop the MergeCells element
' once that count reaches zero.
Imports System.Reflection
Imports System.Windows.Forms
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel

    ''' <summary>
    ''' Adjusts merges when a block is deleted and the cells to its right move left. A merge wholly
    ''' right of the deleted columns and wholly within the deleted rows slides left by the deleted
    ''' width. A merge that touches the block, or sits right of it but crosses its top or bottom row
    ''' edge, is removed because only part of it would move.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenDeleteRangeByColumn(ByVal wsPart As WorksheetPart, ByVal beginRowIndex As UInt32, ByVal beginColumnIndex As UInt32, ByVal endRowIndex As UInt32, ByVal endColumnIndex As UInt32)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub

        ' Inclusive width, so deleting columns 3 to 4 gives 2.
        Dim deleteColumnsCount = endColumnIndex - beginColumnIndex + 1

        ' ToArray takes a snapshot, so removing elements inside the loop does not disturb the
        ' enumeration.
        For Each mergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(mergeCell.Reference)
            Dim newRange = xlRange.Clone()
            ' Example: deleting columns 3-4 over rows 1-10 moves merge E2:F3 to C2:D3, since
            ' column 5 > 4 and rows 2-3 fall inside 1-10.
            If endColumnIndex < xlRange.BeginCell.ColumnIndex And
               beginRowIndex <= xlRange.BeginCell.RowIndex And
               xlRange.EndCell.RowIndex <= endRowIndex Then
                newRange.BeginCell.ColumnIndex = xlRange.BeginCell.ColumnIndex - deleteColumnsCount
                newRange.EndCell.ColumnIndex = xlRange.EndCell.ColumnIndex - deleteColumnsCount
                mergeCell.Reference.Value = XLRangeToString(newRange)
            ElseIf IsRectangleIntersecting(beginRowIndex,
                                           beginColumnIndex,
                                           endRowIndex,
                                           endColumnIndex,
                                           xlRange.BeginCell.RowIndex,
                                           xlRange.BeginCell.ColumnIndex,
                                           xlRange.EndCell.RowIndex,
                                           xlRange.EndCell.ColumnIndex) Or
                   ((endColumnIndex < xlRange.BeginCell.ColumnIndex) And (xlRange.BeginCell.RowIndex < beginRowIndex) And (beginRowIndex <= xlRange.EndCell.RowIndex)) Or
                   ((endColumnIndex < xlRange.BeginCell.ColumnIndex) And (xlRange.BeginCell.RowIndex <= endRowIndex) And (endRowIndex < xlRange.EndCell.RowIndex)) Then
                ' Reached for merges overlapping the deleted block, or lying to its right with the
                ' block's first or last row cutting through them; E5:E12 against rows 1-10 is
                ' dropped because row 10 falls inside it and above its bottom.
                mergeCell.Remove()
                ' Keeps the count attribute equal to the number of MergeCell children.
                MergeCells.Count.Value -= 1
            End If
        Next

        ' An emptied MergeCells element is removed rather than left with a count of zero.
        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

    ''' <summary>
    ''' Handles a block copied count times downward. Each merge lying wholly inside the source block
    ''' is cloned once per repetition at the matching offset, and merges already present that
    ''' collide with the pasted area are dropped.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenCopyRowRange(ByVal wsPart As WorksheetPart,
                                                 ByVal sourceBeginRowIndex As UInt32, ByVal sourceBeginColumnIndex As UInt32,
                                                 ByVal sourceEndRowIndex As UInt32, ByVal sourceEndColumnIndex As UInt32,
                                                 ByVal destBeginRowIndex As UInt32, ByVal destBeginColumnIndex As UInt32,
                                                 Optional ByVal count As Integer = 1)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim sourceRangeHeight = sourceEndRowIndex - sourceBeginRowIndex + 1
        Dim destEndColumnIndex = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
        ' Example: source rows 2-3 (height 2) pasted at row 10 three times covers rows 10 through
        ' 10 + 2*3 - 1 = 15.
        Dim endDestRowIndex = destBeginRowIndex + sourceRangeHeight * count - 1
        Dim newBeginRowIndex As UInt32
        Dim newEndRowIndex As UInt32

        For Each mergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(mergeCell.Reference)
            ' Only merges fully contained in the source block are duplicated; a merge that sticks
            ' out of it is not copied.
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) And
               (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                For i = 0 To count - 1
                    Dim cloneMergeCell = CType(mergeCell.CloneNode(True), MergeCell)
                    ' Repetition i moves a further i source heights down, so merge A2:B3 yields
                    ' A10:B11, A12:B13 and A14:B15 in the example above; the clone's columns are
                    ' taken unchanged from the source merge.
                    newBeginRowIndex = xlRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                    newEndRowIndex = xlRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                    cloneMergeCell.Reference.Value = CellIndexToAddress(newBeginRowIndex, xlRange.BeginCell.ColumnIndex) + ":" + CellIndexToAddress(newEndRowIndex, xlRange.EndCell.ColumnIndex)
                    ' Appended clones are not in the snapshot array, so the removal checks below
                    ' never see them.
                    MergeCells.Append(New OpenXmlElement() {cloneMergeCell})
                    MergeCells.Count.Value += 1
                Next
            End If

            ' When the source reaches the last column the copy spans whole rows, so any merge
            ' whose rows fit inside the destination rows is removed whatever its columns.
            If sourceEndColumnIndex = XLMaxColumnNumber Then ' Fix vertical merge does not disappear
                If destBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= endDestRowIndex Then
                    mergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            ElseIf IsRectangleIntersecting(destBeginRowIndex, destBeginColumnIndex, endDestRowIndex, destEndColumnIndex,
                                           xlRange.BeginCell.RowIndex, xlRange.BeginCell.ColumnIndex, xlRange.EndCell.RowIndex, xlRange.EndCell.ColumnIndex) Then
                ' Otherwise a merge is removed when IsRectangleIntersecting reports it overlapping
                ' the destination block; a source merge that also lies in the destination is
                ' cloned first and then removed here.
                mergeCell.Remove()
                MergeCells.Count.Value -= 1
            End If
        Next

        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

    ''' <summary>
    ''' Same scheme as the row copy, turned sideways: repetitions are laid out to the right, each
    ''' one source width further along, and the clones keep the source merge's rows.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenCopyColumnRange(ByVal wsPart As WorksheetPart,
                                                    ByVal sourceBeginRowIndex As UInt32, ByVal sourceBeginColumnIndex As UInt32,
                                                    ByVal sourceEndRowIndex As UInt32, ByVal sourceEndColumnIndex As UInt32,
                                                    ByVal destBeginRowIndex As UInt32, ByVal destBeginColumnIndex As UInt32,
                                                    Optional ByVal count As Integer = 1)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim sourceRangeWidth = sourceEndColumnIndex - sourceBeginColumnIndex + 1
        Dim destEndRowIndex = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
        Dim newBeginColumnIndex As UInt32
        Dim newEndColumnIndex As UInt32
        ' Example: source columns 2-4 (width 3) pasted at column 8 twice ends at column 8 + 3*2 -
        ' 1 = 13.
        Dim endDestColumnIndex = destBeginColumnIndex + sourceRangeWidth * count - 1

        For Each mergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(mergeCell.Reference)
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) And
               (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                For i = 0 To count - 1
                    Dim cloneMergeCell = CType(mergeCell.CloneNode(True), MergeCell)
                    ' In that example merge B1:C1 becomes H1:I1 for i = 0 and K1:L1 for i = 1.
                    newBeginColumnIndex = xlRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + sourceRangeWidth * i
                    newEndColumnIndex = xlRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + sourceRangeWidth * i
                    cloneMergeCell.Reference.Value = CellIndexToAddress(xlRange.BeginCell.RowIndex, newBeginColumnIndex) + ":" + CellIndexToAddress(xlRange.EndCell.RowIndex, newEndColumnIndex)
                    MergeCells.Append(New OpenXmlElement() {cloneMergeCell})
                    MergeCells.Count.Value += 1
                Next
            End If

            ' When the source ends on the last row the copy spans whole columns, so removal looks
            ' only at whether a merge's columns fall inside the destination columns.
            If sourceEndRowIndex = XLMaxRowNumber Then ' Fix horizontal merge does not disappear
                If destBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= endDestColumnIndex Then
                    mergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            ElseIf IsRectangleIntersecting(destBeginRowIndex, destBeginColumnIndex, destEndRowIndex, endDestColumnIndex,
                                           xlRange.BeginCell.RowIndex, xlRange.BeginCell.ColumnIndex, xlRange.EndCell.RowIndex, xlRange.EndCell.ColumnIndex) Then
                ' Otherwise any merge that IsRectangleIntersecting reports overlapping the
                ' destination rectangle is dropped.
                mergeCell.Remove()
                MergeCells.Count.Value -= 1
            End If
        Next

        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

    ''' <summary>
    ''' Adjusts merges after source height times count rows are inserted at destBeginRowIndex, and
    ''' when copy is True clones merges found within the source rows into the new rows. This routine
    ''' never removes a merge.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenInsertRows(ByVal wsPart As WorksheetPart, ByVal sourceBeginRowIndex As UInt32, ByVal sourceEndRowIndex As UInt32, ByVal destBeginRowIndex As UInt32, Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = False)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub

        Dim sourceRangeHeight = sourceEndRowIndex - sourceBeginRowIndex + 1
        ' endDestRowIndex marks the last row of a single inserted copy, not of all count copies.
        Dim endDestRowIndex = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
        Dim newBeginRowIndex As UInt32
        Dim newEndRowIndex As UInt32

        For Each mergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(mergeCell.Reference)
            Dim newRange = xlRange.Clone()
            ' Only row containment is checked, so a merge's columns do not affect whether it is
            ' cloned.
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) Then
                If copy Then
                    For i = 0 To count - 1
                        Dim cloneMergeCell = CType(mergeCell.CloneNode(True), MergeCell)
                        ' Clone positions are computed from the merge's position before this call
                        ' shifts anything, offset by i source heights.
                        newBeginRowIndex = xlRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        newEndRowIndex = xlRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        cloneMergeCell.Reference.Value = CellIndexToAddress(newBeginRowIndex, xlRange.BeginCell.ColumnIndex) + ":" + CellIndexToAddress(newEndRowIndex, xlRange.EndCell.ColumnIndex)
                        MergeCells.Append(New OpenXmlElement() {cloneMergeCell})
                        MergeCells.Count.Value += 1
                    Next
                End If
            End If

            ' Example: source rows 2-3 inserted at row 5 with count 2 shifts by 4 and gives
            ' endDestRowIndex 6; merge A4:A8 starts above 5 and reaches row 6, so it grows to
            ' A4:A12.
            If xlRange.BeginCell.RowIndex < destBeginRowIndex And endDestRowIndex <= xlRange.EndCell.RowIndex Then
                newRange.EndCell.RowIndex = xlRange.EndCell.RowIndex + sourceRangeHeight * count
                mergeCell.Reference.Value = XLRangeToString(newRange)
            ElseIf xlRange.BeginCell.RowIndex >= destBeginRowIndex Then
                ' A merge starting at or below the insertion row moves down whole, so A5:B5
                ' becomes A9:B9. A merge that starts above the insertion row and ends before
                ' endDestRowIndex, such as A1:A5, keeps its reference.
                newRange.BeginCell.RowIndex = xlRange.BeginCell.RowIndex + sourceRangeHeight * count
                newRange.EndCell.RowIndex = xlRange.EndCell.RowIndex + sourceRangeHeight * count
                mergeCell.Reference.Value = XLRangeToString(newRange)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column counterpart of UpdateMergeCellsWhenInsertRows. Here endDestColumnIndex -
    ''' destBeginColumnIndex + 1 is the source width.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenInsertColumns(ByVal wsPart As WorksheetPart, ByVal sourceBeginColumnIndex As UInt32, ByVal sourceEndColumnIndex As UInt32, ByVal destBeginColumnIndex As UInt32, Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = False)
        Dim endDestColumnIndex = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim newBeginColumnIndex As UInt32
        Dim newEndColumnIndex As UInt32

        For Each mergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(mergeCell.Reference)
            Dim newRange = xlRange.Clone()
            If (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                If copy Then
                    For i = 0 To count - 1
                        Dim cloneMergeCell = CType(mergeCell.CloneNode(True), MergeCell)
                        ' Each repetition moves one source width further right, and the clone's
                        ' rows come from the source merge unchanged.
                        newBeginColumnIndex = xlRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + (endDestColumnIndex - destBeginColumnIndex + 1) * i
                        newEndColumnIndex = xlRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + (endDestColumnIndex - destBeginColumnIndex + 1) * i
                        cloneMergeCell.Reference.Value = CellIndexToAddress(xlRange.BeginCell.RowIndex, newBeginColumnIndex) + ":" + CellIndexToAddress(xlRange.EndCell.RowIndex, newEndColumnIndex)
                        MergeCells.Append(New OpenXmlElement() {cloneMergeCell})
                        MergeCells.Count.Value += 1
                    Next
                End If
            End If

            ' A merge starting left of the insertion column and reaching at least
            ' endDestColumnIndex is widened; one starting at or after the insertion column moves
            ' right whole.
            If xlRange.BeginCell.ColumnIndex < destBeginColumnIndex And endDestColumnIndex <= xlRange.EndCell.ColumnIndex Then
                newRange.EndCell.ColumnIndex = xlRange.EndCell.ColumnIndex + (endDestColumnIndex - destBeginColumnIndex + 1) * count
                mergeCell.Reference.Value = XLRangeToString(newRange)
            ElseIf xlRange.BeginCell.ColumnIndex >= destBeginColumnIndex Then
                ' Example: columns 2-3 inserted at column 5 with count 1 gives endDestColumnIndex
                ' 6 and a shift of 2, so E1:F1 becomes G1:H1 and D1:G1 becomes D1:I1.
                newRange.BeginCell.ColumnIndex = xlRange.BeginCell.ColumnIndex + (endDestColumnIndex - destBeginColumnIndex + 1) * count
                newRange.EndCell.ColumnIndex = xlRange.EndCell.ColumnIndex + (endDestColumnIndex - destBeginColumnIndex + 1) * count
                mergeCell.Reference.Value = XLRangeToString(newRange)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles an inserted block in which only the cells under the destination columns shift down,
    ''' not entire rows. Merges below the insertion point inside those columns move down, and merges
    ''' the shift would cut are removed.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenInsertRangeByRow(ByVal wsPart As WorksheetPart,
                                                     ByVal sourceBeginRowIndex As UInt32, ByVal sourceBeginColumnIndex As UInt32,
                                                     ByVal sourceEndRowIndex As UInt32, ByVal sourceEndColumnIndex As UInt32,
                                                     ByVal destBeginRowIndex As UInt32, ByVal destBeginColumnIndex As UInt32,
                                                     Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = False)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim sourceRangeHeight = sourceEndRowIndex - sourceBeginRowIndex + 1
        ' Example: source B2:D2 (height 1) inserted at row 6, column 2 gives destEndColumnIndex 4
        ' and a downward shift of count rows.
        Dim destEndColumnIndex = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex

        For Each mergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(mergeCell.Reference)
            Dim newRange = xlRange.Clone()
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) And
               (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                If copy Then
                    For i = 0 To count - 1
                        Dim cloneMergeCell = CType(mergeCell.CloneNode(True), MergeCell)
                        Dim newBeginRowIndex As UInt32 = xlRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        ' Columns get the fixed source-to-destination offset with no
                        ' per-repetition term, because repetitions stack vertically.
                        Dim newBeginColumnIndex As UInt32 = xlRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex
                        Dim newEndRowIndex As UInt32 = xlRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        Dim newEndColumnIndex As UInt32 = xlRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex
                        cloneMergeCell.Reference.Value = CellIndexToAddress(newBeginRowIndex, newBeginColumnIndex) + ":" + CellIndexToAddress(newEndRowIndex, newEndColumnIndex)
                        MergeCells.Append(New OpenXmlElement() {cloneMergeCell})
                        MergeCells.Count.Value += 1
                    Next
                End If
            End If

            ' Merges starting at or below the insertion row are shifted or removed according to
            ' how their columns relate to the destination column band.
            If destBeginRowIndex <= xlRange.BeginCell.RowIndex Then
                If destBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= destEndColumnIndex Then
                    ' With the example above and count 1, B7:D8 lies within columns 2-4 and
                    ' becomes B8:D9.
                    newRange.BeginCell.RowIndex = xlRange.BeginCell.RowIndex + sourceRangeHeight * count
                    newRange.EndCell.RowIndex = xlRange.EndCell.RowIndex + sourceRangeHeight * count
                    mergeCell.Reference.Value = XLRangeToString(newRange)
                ElseIf (destEndColumnIndex >= xlRange.BeginCell.ColumnIndex And destEndColumnIndex < xlRange.EndCell.ColumnIndex) Or
                       (destBeginColumnIndex > xlRange.BeginCell.ColumnIndex And destBeginColumnIndex <= xlRange.EndCell.ColumnIndex) Then
                    ' A merge straddling either edge of the column band, such as A7:C7, would be
                    ' split between moved and unmoved cells, so it is removed; merges entirely
                    ' outside the band stay where they are.
                    mergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            ElseIf (destBeginRowIndex > xlRange.BeginCell.RowIndex And destBeginRowIndex <= xlRange.EndCell.RowIndex) Then
                ' A merge that starts above the insertion row and extends to it or beyond, such as
                ' B4:B6, is removed if its columns overlap the band at all; otherwise it is left
                ' unchanged.
                If (destBeginColumnIndex <= xlRange.EndCell.ColumnIndex And destEndColumnIndex >= xlRange.BeginCell.ColumnIndex) Then
                    mergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            End If
        Next

        ' Same cleanup of an emptied MergeCells element as in the delete and copy routines.
        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

End Module
