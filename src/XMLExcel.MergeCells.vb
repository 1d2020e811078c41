Imports System.Reflection
Imports System.Windows.Forms
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel

    ''' <summary>
    ''' A source range ending at one of these limits marks a whole-row or whole-column copy. That
    ''' switches the copy routines to a looser removal rule.
    ''' </summary>

    ''' <summary>
    ''' Deletes the cells in the given rectangle and shifts the cells to their right leftwards.
    ''' Merges in the same rows to the right move left; merges the shift would tear apart are
    ''' dropped.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenDeleteRangeByColumn(ByVal wsPart As WorksheetPart, ByVal beginRowIndex As UInt32, ByVal beginColumnIndex As UInt32, ByVal endRowIndex As UInt32, ByVal endColumnIndex As UInt32)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub

        ' This is the width of the deleted block, not a column index. E.g. deleting C:E (3..5)
        ' gives 3, so a merge at G2:H3 becomes D2:E3.
        Dim beginColumnIndex2 = endColumnIndex - beginColumnIndex + 1

        ' ToArray takes a snapshot of the list, so removing or appending merge elements inside the
        ' loop does not disturb the enumeration.
        For Each _MergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(_MergeCell.Reference)
            Dim xlRange2 = xlRange.Clone()
            ' Only a merge wholly inside the deleted row band can move as one piece. Its start
            ' column is past endColumnIndex, so after subtracting the width it lands at or after
            ' beginColumnIndex and cannot go below zero.
            If endColumnIndex < xlRange.BeginCell.ColumnIndex And
               beginRowIndex <= xlRange.BeginCell.RowIndex And
               xlRange.EndCell.RowIndex <= endRowIndex Then
                xlRange2.BeginCell.ColumnIndex = xlRange.BeginCell.ColumnIndex - beginColumnIndex2
                xlRange2.EndCell.ColumnIndex = xlRange.EndCell.ColumnIndex - beginColumnIndex2
                _MergeCell.Reference.Value = XLRangeToString(xlRange2)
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
                _MergeCell.Remove()
                MergeCells.Count.Value -= 1
            End If
        Next

        ' The schema requires at least one mergeCell inside mergeCells, so the container is
        ' removed once its count reaches zero.
        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

    ''' <summary>
    ''' Copies the source rectangle count times, stacked downward from the destination. Each merge
    ''' lying wholly inside the source is cloned into every copy, and merges overwritten by the
    ''' destination are removed.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenCopyRowRange(ByVal wsPart As WorksheetPart,
                                                 ByVal sourceBeginRowIndex As UInt32, ByVal sourceBeginColumnIndex As UInt32,
                                                 ByVal sourceEndRowIndex As UInt32, ByVal sourceEndColumnIndex As UInt32,
                                                 ByVal destBeginRowIndex As UInt32, ByVal destBeginColumnIndex As UInt32,
                                                 Optional ByVal count As Integer = 1)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim sourceRangeHeight = sourceEndRowIndex - sourceBeginRowIndex + 1
        Dim endRowIndex2 = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
        Dim beginColumnIndex2 = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
        ' Last row covered by all copies. E.g. source rows 2..4 (height 3), destination row 10 and
        ' count 2 give 15.
        Dim endDestRowIndex = destBeginRowIndex + sourceRangeHeight * count - 1
        Dim beginRowIndex3 As UInt32
        Dim endRowIndex3 As UInt32

        ' Clones appended below are not in the snapshot, so the removal test never sees them.
        For Each _MergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(_MergeCell.Reference)
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) And
               (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                For i = 0 To count - 1
                    Dim _MergeCell2 = CType(_MergeCell.CloneNode(True), MergeCell)
                    ' Each copy sits one source height below the previous one. With the numbers
                    ' above, a merge at B3:C4 becomes B11:C12 and B14:C15. The clone keeps the
                    ' source merge's columns.
                    beginRowIndex3 = xlRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                    endRowIndex3 = xlRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                    _MergeCell2.Reference.Value = CellIndexToAddress(beginRowIndex3, xlRange.BeginCell.ColumnIndex) + ":" + CellIndexToAddress(endRowIndex3, xlRange.EndCell.ColumnIndex)
                    MergeCells.Append(New OpenXmlElement() {_MergeCell2})
                    MergeCells.Count.Value += 1
                Next
            End If

            ' Cloning runs before this removal test, so a source merge that the destination
            ' overwrites is still copied first. For whole-row copies, only merges lying entirely
            ' within the destination rows are removed, whatever their columns.
            If sourceEndColumnIndex = XLMaxColumnNumber Then ' Fix vertical merge does not disappear
                If destBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= endDestRowIndex Then
                    _MergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            ElseIf IsRectangleIntersecting(destBeginRowIndex, destBeginColumnIndex, endDestRowIndex, beginColumnIndex2,
                                           xlRange.BeginCell.RowIndex, xlRange.BeginCell.ColumnIndex, xlRange.EndCell.RowIndex, xlRange.EndCell.ColumnIndex) Then
                _MergeCell.Remove()
                MergeCells.Count.Value -= 1
            End If
        Next

        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

    ''' <summary>
    ''' Column counterpart of the row copy. Copies are placed side by side to the right of
    ''' destBeginColumnIndex, and clones keep the source rows.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenCopyColumnRange(ByVal wsPart As WorksheetPart,
                                                    ByVal sourceBeginRowIndex As UInt32, ByVal sourceBeginColumnIndex As UInt32,
                                                    ByVal sourceEndRowIndex As UInt32, ByVal sourceEndColumnIndex As UInt32,
                                                    ByVal destBeginRowIndex As UInt32, ByVal destBeginColumnIndex As UInt32,
                                                    Optional ByVal count As Integer = 1)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim sourceRangeWidth = sourceEndColumnIndex - sourceBeginColumnIndex + 1
        Dim endRowIndex2 = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
        Dim beginColumnIndex2 = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
        Dim beginColumnIndex3 As UInt32
        Dim endColumnIndex3 As UInt32
        ' Last column covered by all copies. E.g. source columns 2..3 (width 2), destination
        ' column 6 and count 3 give 11.
        Dim beginColumnIndex4 = destBeginColumnIndex + sourceRangeWidth * count - 1

        For Each _MergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(_MergeCell.Reference)
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) And
               (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                For i = 0 To count - 1
                    Dim _MergeCell2 = CType(_MergeCell.CloneNode(True), MergeCell)
                    beginColumnIndex3 = xlRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + sourceRangeWidth * i
                    endColumnIndex3 = xlRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + sourceRangeWidth * i
                    _MergeCell2.Reference.Value = CellIndexToAddress(xlRange.BeginCell.RowIndex, beginColumnIndex3) + ":" + CellIndexToAddress(xlRange.EndCell.RowIndex, endColumnIndex3)
                    MergeCells.Append(New OpenXmlElement() {_MergeCell2})
                    MergeCells.Count.Value += 1
                Next
            End If

            ' For whole-column copies, only merges lying entirely within the destination columns
            ' are removed, whatever their rows.
            If sourceEndRowIndex = XLMaxRowNumber Then ' Fix horizontal merge does not disappear
                If destBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= beginColumnIndex4 Then
                    _MergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            ElseIf IsRectangleIntersecting(destBeginRowIndex, destBeginColumnIndex, endRowIndex2, beginColumnIndex4,
                                           xlRange.BeginCell.RowIndex, xlRange.BeginCell.ColumnIndex, xlRange.EndCell.RowIndex, xlRange.EndCell.ColumnIndex) Then
                _MergeCell.Remove()
                MergeCells.Count.Value -= 1
            End If
        Next

        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

    ''' <summary>
    ''' Moves merges for count inserted blocks, each the source height, placed at destBeginRowIndex.
    ''' With copy set, merges within the source rows are also cloned into each block, whatever their
    ''' columns. The merge count only grows here, so the container is never emptied.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenInsertRows(ByVal wsPart As WorksheetPart, ByVal sourceBeginRowIndex As UInt32, ByVal sourceEndRowIndex As UInt32, ByVal destBeginRowIndex As UInt32, Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = 0)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub

        Dim sourceRangeHeight = sourceEndRowIndex - sourceBeginRowIndex + 1
        Dim endDestRowIndex = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
        Dim beginRowIndex3 As UInt32
        Dim endRowIndex3 As UInt32

        For Each _MergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(_MergeCell.Reference)
            Dim xlRange2 = xlRange.Clone()
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) Then
                If copy Then
                    For i = 0 To count - 1
                        Dim _MergeCell2 = CType(_MergeCell.CloneNode(True), MergeCell)
                        ' Clone positions come from the coordinates before the shift. Clones are
                        ' not in the snapshot, so the shift below never moves them again.
                        beginRowIndex3 = xlRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        endRowIndex3 = xlRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        _MergeCell2.Reference.Value = CellIndexToAddress(beginRowIndex3, xlRange.BeginCell.ColumnIndex) + ":" + CellIndexToAddress(endRowIndex3, xlRange.EndCell.ColumnIndex)
                        MergeCells.Append(New OpenXmlElement() {_MergeCell2})
                        MergeCells.Count.Value += 1
                    Next
                End If
            End If

            ' A merge that starts above the insert point and reaches at least to endDestRowIndex
            ' is stretched over the inserted rows. E.g. source 5..6, destination 5, count 3
            ' inserts 6 rows: A3:A6 becomes A3:A12 and A8:B9 moves to A14:B15.
            If xlRange.BeginCell.RowIndex < destBeginRowIndex And endDestRowIndex <= xlRange.EndCell.RowIndex Then
                xlRange2.EndCell.RowIndex = xlRange.EndCell.RowIndex + sourceRangeHeight * count
                _MergeCell.Reference.Value = XLRangeToString(xlRange2)
            ElseIf xlRange.BeginCell.RowIndex >= destBeginRowIndex Then
                xlRange2.BeginCell.RowIndex = xlRange.BeginCell.RowIndex + sourceRangeHeight * count
                xlRange2.EndCell.RowIndex = xlRange.EndCell.RowIndex + sourceRangeHeight * count
                _MergeCell.Reference.Value = XLRangeToString(xlRange2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column counterpart of UpdateMergeCellsWhenInsertRows. Here endColumnIndex2 -
    ''' destBeginColumnIndex + 1 is the source width.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenInsertColumns(ByVal wsPart As WorksheetPart, ByVal sourceBeginColumnIndex As UInt32, ByVal sourceEndColumnIndex As UInt32, ByVal destBeginColumnIndex As UInt32, Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = 0)
        Dim endColumnIndex2 = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim beginColumnIndex3 As UInt32
        Dim endColumnIndex3 As UInt32

        For Each _MergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(_MergeCell.Reference)
            Dim xlRange2 = xlRange.Clone()
            If (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                If copy Then
                    For i = 0 To count - 1
                        Dim _MergeCell2 = CType(_MergeCell.CloneNode(True), MergeCell)
                        beginColumnIndex3 = xlRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + (endColumnIndex2 - destBeginColumnIndex + 1) * i
                        endColumnIndex3 = xlRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + (endColumnIndex2 - destBeginColumnIndex + 1) * i
                        _MergeCell2.Reference.Value = CellIndexToAddress(xlRange.BeginCell.RowIndex, beginColumnIndex3) + ":" + CellIndexToAddress(xlRange.EndCell.RowIndex, endColumnIndex3)
                        MergeCells.Append(New OpenXmlElement() {_MergeCell2})
                        MergeCells.Count.Value += 1
                    Next
                End If
            End If

            If xlRange.BeginCell.ColumnIndex < destBeginColumnIndex And endColumnIndex2 <= xlRange.EndCell.ColumnIndex Then
                xlRange2.EndCell.ColumnIndex = xlRange.EndCell.ColumnIndex + (endColumnIndex2 - destBeginColumnIndex + 1) * count
                _MergeCell.Reference.Value = XLRangeToString(xlRange2)
            ElseIf xlRange.BeginCell.ColumnIndex >= destBeginColumnIndex Then
                xlRange2.BeginCell.ColumnIndex = xlRange.BeginCell.ColumnIndex + (endColumnIndex2 - destBeginColumnIndex + 1) * count
                xlRange2.EndCell.ColumnIndex = xlRange.EndCell.ColumnIndex + (endColumnIndex2 - destBeginColumnIndex + 1) * count
                _MergeCell.Reference.Value = XLRangeToString(xlRange2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inserts count copies of the source rectangle at the destination, shifting down only the
    ''' cells inside the destination columns. Clones are offset in both directions and stacked by
    ''' source height.
    ''' </summary>
    Private Sub UpdateMergeCellsWhenInsertRangeByRow(ByVal wsPart As WorksheetPart,
                                                     ByVal sourceBeginRowIndex As UInt32, ByVal sourceBeginColumnIndex As UInt32,
                                                     ByVal sourceEndRowIndex As UInt32, ByVal sourceEndColumnIndex As UInt32,
                                                     ByVal destBeginRowIndex As UInt32, ByVal destBeginColumnIndex As UInt32,
                                                     Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = 0)
        Dim MergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
        If (MergeCells Is Nothing) Then Exit Sub
        Dim sourceRangeHeight = sourceEndRowIndex - sourceBeginRowIndex + 1
        Dim endRowIndex2 = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
        Dim endColumnIndex2 = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex

        For Each _MergeCell As MergeCell In MergeCells.Elements(Of MergeCell)().ToArray
            Dim xlRange = XLGetRange(_MergeCell.Reference)
            Dim xlRange2 = xlRange.Clone()
            If (sourceBeginRowIndex <= xlRange.BeginCell.RowIndex And xlRange.EndCell.RowIndex <= sourceEndRowIndex) And
               (sourceBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                If copy Then
                    For i = 0 To count - 1
                        Dim _MergeCell2 = CType(_MergeCell.CloneNode(True), MergeCell)
                        Dim beginRowIndex3 As UInt32 = xlRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        Dim beginColumnIndex3 As UInt32 = xlRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex
                        Dim endRowIndex3 As UInt32 = xlRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * i
                        Dim endColumnIndex3 As UInt32 = xlRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex
                        _MergeCell2.Reference.Value = CellIndexToAddress(beginRowIndex3, beginColumnIndex3) + ":" + CellIndexToAddress(endRowIndex3, endColumnIndex3)
                        MergeCells.Append(New OpenXmlElement() {_MergeCell2})
                        MergeCells.Count.Value += 1
                    Next
                End If
            End If

            ' Merges at or below the insert row move down only if they lie wholly inside the
            ' shifted columns. One that overlaps those columns only partly would be split by the
            ' shift, so it is removed.
            If destBeginRowIndex <= xlRange.BeginCell.RowIndex Then
                If destBeginColumnIndex <= xlRange.BeginCell.ColumnIndex And xlRange.EndCell.ColumnIndex <= endColumnIndex2 Then
                    xlRange2.BeginCell.RowIndex = xlRange.BeginCell.RowIndex + sourceRangeHeight * count
                    xlRange2.EndCell.RowIndex = xlRange.EndCell.RowIndex + sourceRangeHeight * count
                    _MergeCell.Reference.Value = XLRangeToString(xlRange2)
                ElseIf (endColumnIndex2 >= xlRange.BeginCell.ColumnIndex And endColumnIndex2 < xlRange.EndCell.ColumnIndex) Or
                       (destBeginColumnIndex > xlRange.BeginCell.ColumnIndex And destBeginColumnIndex <= xlRange.EndCell.ColumnIndex) Then
                    _MergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            ElseIf (destBeginRowIndex > xlRange.BeginCell.RowIndex And destBeginRowIndex <= xlRange.EndCell.RowIndex) Then
                If (destBeginColumnIndex <= xlRange.EndCell.ColumnIndex And endColumnIndex2 >= xlRange.BeginCell.ColumnIndex) Then
                    _MergeCell.Remove()
                    MergeCells.Count.Value -= 1
                End If
            End If
        Next

        If MergeCells.Count.Value <= 0 Then MergeCells.Remove()
    End Sub

End Module
