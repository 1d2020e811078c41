' Writes one record into a worksheet by copying a block of source columns to a new column
' position. It either inserts whole columns or pushes right only the cells inside the source
' block's rows. RangeStruct describes the block and turns missing row or column indices into
' whole-column or whole-row extents. Both routines follow the same order: shift formulas, then for
' each sheet row that has a matching source row, clone the source cells, move existing cells right
' and insert the clones along with the record data. Afterwards they adjust tables, merged cells,
' references and images.
Option Strict On

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing

Partial Module XMLExcel

    ''' <summary>
    ''' A rectangular cell range on a named sheet; Height and Width are inclusive counts derived
    ''' from the two corners.
    ''' </summary>
    Friend Structure RangeStruct
        Public SheetName As String
        Public BeginCell As CellStruct
        Public EndCell  As CellStruct
        Public IsEntireRow As Boolean
        Public IsEntireColumn As Boolean
        Public HasEndCell As Boolean
        Public Height As Integer
        Public Width As Integer

        ''' <summary>
        ''' A row or column index of zero or less counts as missing. If both begin indices are
        ''' missing, neither whole-row nor whole-column branch applies.
        ''' </summary>
        Public Sub New(name As String, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer)
            SheetName = name
            BeginCell.RowIndex = beginRowIndex
            BeginCell.ColumnIndex = beginColumnIndex
            EndCell.RowIndex = endRowIndex
            EndCell.ColumnIndex = endColumnIndex

            ' A column with no row means the whole column, so rows run from 1 to XLMaxRowNumber.
            If BeginCell.RowIndex <= 0 And BeginCell.ColumnIndex > 0 Then
                IsEntireColumn = True
                BeginCell.RowIndex = 1
                EndCell.RowIndex = CInt(XLMaxRowNumber)
            End If
            ' A row with no column means the whole row, so columns run from 1 to XLMaxColumnNumber.
            If BeginCell.RowIndex > 0 And BeginCell.ColumnIndex <= 0 Then
                IsEntireRow = True
                BeginCell.ColumnIndex = 1
                EndCell.ColumnIndex = CInt(XLMaxColumnNumber)
            End If
            ' With no end cell the range collapses to its begin cell. For example, New("S", 2, 3,
            ' 0, 0) gives EndCell (2,3), HasEndCell False, Height 1 and Width 1.
            HasEndCell = True
            If EndCell.RowIndex <= 0 And EndCell.ColumnIndex <= 0 Then
                HasEndCell = False
                EndCell.RowIndex = BeginCell.RowIndex
                EndCell.ColumnIndex = BeginCell.ColumnIndex
            End If
            ' The extents are inclusive: rows 2 to 5 give Height 5 - 2 + 1 = 4.
            Height = EndCell.RowIndex - BeginCell.RowIndex + 1
            Width = EndCell.ColumnIndex - BeginCell.ColumnIndex + 1
        End Sub

        ''' <summary>
        ''' Copies every field, including the absolute-row and absolute-column flags of both
        ''' corners, which the constructor never sets.
        ''' </summary>
        Public Function Clone() As RangeStruct
            Dim result As New RangeStruct
            result.SheetName = SheetName
            result.BeginCell.RowIndex = BeginCell.RowIndex
            result.BeginCell.ColumnIndex = BeginCell.ColumnIndex
            result.BeginCell.IsAbsoluteRow = BeginCell.IsAbsoluteRow
            result.BeginCell.IsAbsoluteColumn = BeginCell.IsAbsoluteColumn
            result.EndCell.RowIndex = EndCell.RowIndex
            result.EndCell.ColumnIndex = EndCell.ColumnIndex
            result.EndCell.IsAbsoluteRow = EndCell.IsAbsoluteRow
            result.EndCell.IsAbsoluteColumn = EndCell.IsAbsoluteColumn
            result.IsEntireRow = IsEntireRow
            result.IsEntireColumn = IsEntireColumn
            result.HasEndCell = HasEndCell
            result.Height = Height
            result.Width = Width
            Return result
        End Function

    End Structure

    ''' <summary>
    ''' Inserts sourceRange.Width whole columns at beginColumnIndex and fills them from the source
    ''' columns and rows and the given record.
    ''' </summary>
    Friend Sub XLPutRecordByColumnWithInsertingColumns(ByVal wsPart As WorksheetPart, ByRef sourceColumns As List(Of Column), ByRef sourceRows As List(Of Row), ByRef dataBuffer(,) As Object, recordNumber As Integer, dataGroupLevel As Short, ByRef fields() As FieldStruct, _
                                                sourceRange As RangeStruct, beginColumnIndex As UInt32, copy As Boolean)

        ' Last inserted column. For example, beginColumnIndex 5 and Width 3 give 5 + 3 - 1 = 7.
        Dim targetEndColumnIndex As UInt32 = CUInt(beginColumnIndex + sourceRange.Width - 1)

        ' Column definitions at and after the insertion point are moved right first, so the copied
        ' source definitions can go into the gap. Formulas are then shifted for every row across
        ' the inserted columns.
        MoveEndColumnsToRight(wsPart, beginColumnIndex, sourceRange.Width)
        InsertSourceColumns(wsPart, sourceColumns, CUInt(sourceRange.BeginCell.ColumnIndex), beginColumnIndex, sourceRange.Width, 1)
        UpdateFormulasWhenChangeRange(wsPart, CShort(RangeActionValues.InsertRange), 1, beginColumnIndex, XLMaxRowNumber, targetEndColumnIndex, CShort(ShiftDirectionValues.ByColumn))

        ' Looked up once from the workbook that owns this sheet; it is Nothing if the workbook has
        ' no shared string table.
        Dim sharedStringPart As SharedStringTablePart = CType(wsPart.GetParentParts().FirstOrDefault(), WorkbookPart).GetPartsOfType(Of SharedStringTablePart).FirstOrDefault()

        ' Every sheet row is visited, but only rows that also appear in sourceRows receive new
        ' cells.
        For Each targetRow As Row In wsPart.Worksheet.Descendants(Of Row)()
            Dim rowIndex As UInt32 = targetRow.RowIndex.Value
            Dim newCellsInRow As New List(Of Cell)()

            Dim sourceRow As Row = (From r As Row In sourceRows
                              Where r.RowIndex.Value = rowIndex).FirstOrDefault()
            If sourceRow Is Nothing Then
                Continue For
            End If

            CloneCells(sourceRow, sourceRange, copy, newCellsInRow) ' insert cell into the new row. 

            ' Existing cells are shifted first so the inserted cells do not collide with them.
            MoveEndCellsToRight(targetRow, beginColumnIndex, sourceRange.Width)
            ' Gets the source and target start columns along with the record buffer, record
            ' number, group level and field list used to fill the cloned cells.
            InsertSourceCellsInRowWithRecord(wsPart, targetRow, sharedStringPart, newCellsInRow, dataBuffer, recordNumber, dataGroupLevel, fields, CUInt(sourceRange.BeginCell.ColumnIndex), beginColumnIndex)
        Next

        ' Runs after all rows are rebuilt. Tables, merged cells, references and images are
        ' adjusted for the full row span, and the copy flag is passed to the calls that take it.
        UpdateTablesWhenInsertRangeByColumn(wsPart, 1, CUInt(sourceRange.BeginCell.ColumnIndex), XLMaxRowNumber, CUInt(sourceRange.EndCell.ColumnIndex), 1, beginColumnIndex, 1, copy)
        UpdateMergeCellsWhenInsertColumns(wsPart, CUInt(sourceRange.BeginCell.ColumnIndex), CUInt(sourceRange.EndCell.ColumnIndex), beginColumnIndex, 1, copy)
        UpdateReferencesWhenChangeRange(wsPart, CShort(RangeActionValues.InsertRange), 1, beginColumnIndex, XLMaxRowNumber, targetEndColumnIndex, CShort(ShiftDirectionValues.ByColumn))
        UpdateImagesWhenInsertColumnRange(wsPart, 1, CUInt(sourceRange.BeginCell.ColumnIndex), XLMaxRowNumber, CUInt(sourceRange.EndCell.ColumnIndex), 1, beginColumnIndex, 1, copy)
        ' Page breaks at or after the insertion column move right by the inserted width.
        UpdateColumnBreaksWhenInsertColumns(wsPart, beginColumnIndex, sourceRange.Width)
    End Sub


    ''' <summary>
    ''' Like the whole-column variant, but only the rows from BeginCell.RowIndex to EndCell.RowIndex
    ''' shift right. Column definitions and column breaks are left as they are.
    ''' </summary>
    Friend Sub XLPutRecordByColumnWithInsertingRange(ByVal wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), ByRef dataBuffer(,) As Object, recordNumber As Integer, dataGroupLevel As Short, ByRef fields() As FieldStruct, _
                                                sourceRange As RangeStruct, beginColumnIndex As UInt32, copy As Boolean)

        ' Formula shifting is limited to the source block's rows, across the target columns.
        UpdateFormulasWhenChangeRange(wsPart, CShort(RangeActionValues.InsertRange), CUInt(sourceRange.BeginCell.RowIndex), beginColumnIndex, CUInt(sourceRange.EndCell.RowIndex), CUInt(beginColumnIndex + sourceRange.Width - 1), CShort(ShiftDirectionValues.ByColumn))

        Dim sharedStringPart As SharedStringTablePart = CType(wsPart.GetParentParts().FirstOrDefault(), WorkbookPart).GetPartsOfType(Of SharedStringTablePart).FirstOrDefault()

        ' Snapshot of the sheet rows inside the source block's row span; rows outside it are never
        ' touched.
        Dim targetRows As Row() = (From r As Row In wsPart.Worksheet.Descendants(Of Row)()
                                    Where r.RowIndex.Value >= sourceRange.BeginCell.RowIndex _
                                    And r.RowIndex.Value <= sourceRange.EndCell.RowIndex).ToArray()

        For Each targetRow As Row In targetRows
            Dim rowIndex As UInt32 = targetRow.RowIndex.Value

            Dim newCellsInRow As New List(Of Cell)()

            Dim sourceRow As Row = (From r As Row In sourceRows
                              Where r.RowIndex.Value = rowIndex).FirstOrDefault()
            If sourceRow Is Nothing Then
                Continue For
            End If

            CloneCells(sourceRow, sourceRange, copy, newCellsInRow) ' insert cell into the new row. 

            MoveEndCellsToRight(targetRow, beginColumnIndex, sourceRange.Width)
            InsertSourceCellsInRowWithRecord(wsPart, targetRow, sharedStringPart, newCellsInRow, dataBuffer, recordNumber, dataGroupLevel, fields, CUInt(sourceRange.BeginCell.ColumnIndex), beginColumnIndex)
        Next

        ' The target begin row equals the source begin row, so the block moves only horizontally.
        UpdateTablesWhenInsertRangeByColumn(wsPart, CUInt(sourceRange.BeginCell.RowIndex), CUInt(sourceRange.BeginCell.ColumnIndex), CUInt(sourceRange.EndCell.RowIndex), CUInt(sourceRange.EndCell.ColumnIndex), CUInt(sourceRange.BeginCell.RowIndex), beginColumnIndex, 1, copy)
        UpdateMergeCellsWhenInsertRangeByColumn(wsPart, CUInt(sourceRange.BeginCell.RowIndex), CUInt(sourceRange.BeginCell.ColumnIndex), CUInt(sourceRange.EndCell.RowIndex), CUInt(sourceRange.EndCell.ColumnIndex), CUInt(sourceRange.BeginCell.RowIndex), beginColumnIndex, 1, copy)
        UpdateReferencesWhenChangeRange(wsPart, CShort(RangeActionValues.InsertRange), CUInt(sourceRange.BeginCell.RowIndex), beginColumnIndex, CUInt(sourceRange.EndCell.RowIndex), CUInt(beginColumnIndex + sourceRange.Width - 1), CShort(ShiftDirectionValues.ByColumn))
        UpdateImagesWhenInsertColumnRange(wsPart, CUInt(sourceRange.BeginCell.RowIndex), CUInt(sourceRange.BeginCell.ColumnIndex), CUInt(sourceRange.EndCell.RowIndex), CUInt(sourceRange.EndCell.ColumnIndex), CUInt(sourceRange.BeginCell.RowIndex), beginColumnIndex, 1, copy)
    End Sub

End Module
