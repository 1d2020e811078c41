' Copies worksheet content from a source range to a destination in an OpenXML spreadsheet, and
' fills the copies with data records. It copies column definitions, whole rows or single cells,
' and for each copy it rewrites the cell reference and any formula. XLCloneRowsWithFields and
' CloneCellsWithFields build the source templates, optionally removing values and formulas. The
' XLPutRecordByRow methods then work in a fixed order: make room by shifting rows or cells down,
' update formulas, insert the source cells with the record, then adjust tables, merged cells,
' references and images. XLPutDataByRow and XLPutDataByColumn hand the whole buffer to the record
' writers as one inclusive record span.
Imports System.Text
Imports System.Reflection

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports Wp = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports Ap = DocumentFormat.OpenXml.ExtendedProperties
Imports Vt = DocumentFormat.OpenXml.VariantTypes
Imports X = DocumentFormat.OpenXml.Spreadsheet
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports S = DocumentFormat.OpenXml.Spreadsheet.Shape
Imports P = DocumentFormat.OpenXml.Packaging
Imports R = System.Text.RegularExpressions.Regex

Partial Module XMLExcel


#Region "XLClone..."


    ''' <summary>
    ''' Copies the Column definitions (Min/Max spans) that overlap the source column span to the
    ''' destination, count times, with copy k shifted right by width*k columns. Four cases cover a
    ''' definition that lies inside the span, starts before it, ends after it, or covers it.
    ''' Example: source 3..4 (width 2), destination begins at 10; a definition 4..4 gives 11..11 for
    ''' copy 0 and 13..13 for copy 1. Shifted bounds are capped at XLMaxColumnNumber.
    ''' </summary>
    Private Sub InsertSourceColumns(ByRef wsPart As WorksheetPart, ByRef sourceColumns As List(Of Column), _
                                    ByVal sourceBeginColumnIndex As UInt32, ByVal destBeginColumnIndex As UInt32, _
                                    ByVal width As Integer, ByVal count As Integer)


        ' The end indexes are inclusive: a begin of 3 with width 2 gives 4.
        Dim srcEndColumnIndex As UInt32 = sourceBeginColumnIndex + width - 1
        Dim destEndColumnIndex As UInt32 = destBeginColumnIndex + width - 1

        Dim cols As Columns = wsPart.Worksheet.Descendants(Of Columns)().FirstOrDefault

        ' The anchor is found once, before any copy is made, and every new definition goes before
        ' that same anchor, so the copies stay in the order they were made. When no definition
        ' starts past the destination begin, the anchor is Nothing and the SDK appends the copies
        ' at the end of Columns.
        Dim insertBeforeColumn As Column = wsPart.Worksheet.Descendants(Of Column)().Where(Function(col) col.Min.Value > destBeginColumnIndex).FirstOrDefault
        For copyIndex As Int32 = 0 To count - 1
            For Each col As Column In sourceColumns
                ' The definition lies fully inside the source span, so both of its bounds shift by
                ' the destination offset.
                If col.Min.Value >= sourceBeginColumnIndex And col.Max.Value <= srcEndColumnIndex Then
                    Dim newColumn As Column = col.Clone()
                    ' IIf evaluates both branches, and the result is then cast to UInteger.
                    newColumn.Min = CType(IIf(col.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex < XLMaxColumnNumber, _
                                              col.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex, _
                                              XLMaxColumnNumber), UInteger)
                    newColumn.Max = CType(IIf(col.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex < XLMaxColumnNumber, _
                                              col.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex, _
                                              XLMaxColumnNumber), UInteger)
                    cols.InsertBefore(newColumn, insertBeforeColumn)
                ElseIf col.Min.Value < sourceBeginColumnIndex And sourceBeginColumnIndex <= col.Max.Value And col.Max.Value <= srcEndColumnIndex Then
                    ' The definition starts before the source span and ends inside it, so the copy
                    ' starts exactly at this copy's destination begin and only its end is shifted.
                    Dim newColumn As Column = col.Clone()
                    newColumn.Min = CType(destBeginColumnIndex + width * copyIndex, UInteger)
                    newColumn.Max = CType(IIf(col.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex < XLMaxColumnNumber, _
                                              col.Max.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex, _
                                              XLMaxColumnNumber), UInteger)
                    cols.InsertBefore(newColumn, insertBeforeColumn)
                ElseIf col.Min.Value >= sourceBeginColumnIndex And col.Min.Value <= srcEndColumnIndex And col.Max.Value > srcEndColumnIndex Then
                    ' The definition starts inside the span and runs past its end, so the copy is
                    ' cut off at this copy's destination end.
                    Dim newColumn As Column = col.Clone()
                    newColumn.Min = CType(IIf(col.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex < XLMaxColumnNumber, _
                                              col.Min.Value + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex, _
                                              XLMaxColumnNumber), UInteger)
                    newColumn.Max = CType(destEndColumnIndex + width * copyIndex, UInteger)
                    cols.InsertBefore(newColumn, insertBeforeColumn)
                ElseIf col.Min.Value < sourceBeginColumnIndex And col.Max.Value > srcEndColumnIndex Then
                    ' The definition covers the whole source span, so the copy covers the whole
                    ' destination span.
                    Dim newColumn As Column = col.Clone()
                    newColumn.Min = CType(destBeginColumnIndex + width * copyIndex, UInteger)
                    newColumn.Max = CType(destEndColumnIndex + width * copyIndex, UInteger)
                    cols.InsertBefore(newColumn, insertBeforeColumn)
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' Inserts clones of the source rows' cells at the destination, count times, with copy k placed
    ''' Height*k rows lower; cells keep their columns. Example: the source begins at row 5 with
    ''' Height 2 and beginRowIndex is 20; source row 6 in copy 1 lands on row 6+20-5+2 = 23.
    ''' </summary>
    Private Sub InsertSourceRangeByRow(ByRef wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), _
                        ByVal sourceRange As RangeStruct, ByVal beginRowIndex As Integer, _
                        ByVal count As Integer)
        ' The workbook part is taken as the worksheet part's first parent, so that the sheet name
        ' can be looked up for formula rewriting.
        Dim wbPart = CType(wsPart.GetParentParts.First, WorkbookPart)
        Dim sheetName As String = GetSheetName(wbPart, wsPart)
        Dim excelSheetName As String = sheetName.Replace("''", "'")

        Dim sourceRowIndex As UInteger
        Dim destRowIndex As UInteger

        Dim sheetData As SheetData = wsPart.Worksheet.GetFirstChild(Of SheetData)()

        ' curRow is a search cursor. After each lookup it is set to the returned reference row, so
        ' the next lookup starts there and not at the sheet's first row.
        Dim curRow As Row = wsPart.Worksheet.Descendants(Of Row)().FirstOrDefault
        For copyIndex As Integer = 0 To count - 1
            For Each sourceRow As Row In sourceRows
                sourceRowIndex = CType(sourceRow.RowIndex, UInteger)
                destRowIndex = CType(sourceRowIndex + beginRowIndex - sourceRange.BeginCell.RowIndex + sourceRange.Height * copyIndex, UInteger)

                Dim destRow As Row = Nothing
                Dim refRow As Row = Nothing
                FindDestinationRowAndReferenceRow(destRowIndex, curRow, destRow, refRow)
                ' No row exists yet at this index, so a new, empty row is created and placed
                ' before refRow. A Nothing refRow appends it to the end of SheetData.
                If destRow Is Nothing Then
                    destRow = New Row()
                    destRow.RowIndex = destRowIndex
                    sheetData.InsertBefore(destRow, refRow)
                End If
                curRow = refRow

                Dim insertBeforeCell As Cell = Nothing
                ' New cells go before the first existing cell at or after the source begin column,
                ' which keeps the cells of the row in column order.
                insertBeforeCell = destRow.Elements(Of Cell)().Where(Function(c) GetColumnIndex(c.CellReference.Value) >= sourceRange.BeginCell.ColumnIndex).FirstOrDefault
                ' ToArray takes a snapshot of the source cells before any cloned cells are
                ' inserted.
                For Each sourceCell As Cell In sourceRow.Elements(Of Cell)().ToArray
                    Dim newCell As Cell = sourceCell.Clone
                    Dim columnIndex As Integer = GetColumnIndex(newCell.CellReference.Value)
                    ' Only the row part of the address changes; the column stays the same as in
                    ' the source.
                    newCell.CellReference = CellIndexToAddress(destRowIndex, columnIndex)
                    If Not newCell.CellFormula Is Nothing Then
                        ' The formula is rewritten as a row copy from the source row to the
                        ' destination row, so its relative references move by the same number of
                        ' rows.
                        newCell.CellFormula.Text = ReplaceFormulaTextWhenChangeRange(newCell.CellFormula.Text, RangeActionValues.CopyRange, excelSheetName, True, sourceRowIndex, 1, destRowIndex, 1, ShiftDirectionValues.ByRow)
                    End If
                    destRow.InsertBefore(newCell, insertBeforeCell)
                Next
            Next

        Next
    End Sub


    ''' <summary>
    ''' Insert cloned source cells in one row.
    ''' </summary>
    Private Sub InsertSourceCellsInRow(ByVal sheetName As String, ByRef row As Row, ByRef sourceCells As List(Of Cell), _
                                       ByVal sourceBeginColumnIndex As UInt32, ByVal destBeginColumnIndex As UInt32, _
                                       ByVal width As Integer, ByVal count As Integer)


        ' Copy k is shifted by width*k columns from the destination begin. Example: the source
        ' begins at column 2, the destination at 6, and the width is 3; a source cell in column 3
        ' goes to column 3+6-2+0 = 7 in copy 0 and to column 10 in copy 1.
        Dim rowIndex As UInteger = row.RowIndex.Value
        ' The anchor is the first cell strictly right of the destination begin column, and it is
        ' found once, so all copies are inserted before it in the order they were made. When there
        ' is no such cell, the copies are appended.
        Dim insertBeforeCell As Cell = row.Elements(Of Cell)().Where(Function(c) GetColumnIndex(c.CellReference.Value) > destBeginColumnIndex).FirstOrDefault
        For copyIndex As Int32 = 0 To count - 1
            For Each sourceCell As Cell In sourceCells
                Dim insertCell As Cell = sourceCell.Clone
                Dim sourceColumnIndex As Integer = GetColumnIndex(sourceCell.CellReference.Value)
                Dim destColumnIndex As UInteger = sourceColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + width * copyIndex
                insertCell.CellReference = CellIndexToAddress(rowIndex, destColumnIndex)
                If Not insertCell.CellFormula Is Nothing Then
                    ' The formula is rewritten as a column copy from the source column to the
                    ' destination column.
                    insertCell.CellFormula.Text = ReplaceFormulaTextWhenChangeRange(insertCell.CellFormula.Text, RangeActionValues.CopyRange, sheetName, _
                                                                                    True, 1, sourceColumnIndex, 1, destColumnIndex, ShiftDirectionValues.ByColumn)
                End If
                row.InsertBefore(insertCell, insertBeforeCell)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds to clonedRows one clone per sheet row inside the range's row span. Only the clones
    ''' change; the sheet rows stay as they are.
    ''' </summary>
    Friend Sub XLCloneRowsWithFields(ByRef wsPart As WorksheetPart, ByRef fields() As FieldStruct, _
                        ByVal range As RangeStruct, ByVal copyData As Boolean, ByRef clonedRows As List(Of Row))

        ' Both row bounds of the range are inclusive.
        For Each row As Row In wsPart.Worksheet.Descendants(Of Row).Where(Function(x) x.RowIndex.Value <= range.EndCell.RowIndex And x.RowIndex.Value >= range.BeginCell.RowIndex)
            Dim clonedRow As Row
            Dim rowIndex As UInteger
            Dim columnIndex As UInteger
            Dim fieldIndex As Short
            clonedRow = row.Clone()
            ' Rows are cloned whole without any cell pass only when the range is entire-row and
            ' data is being copied; in every other case each cloned cell is checked.
            If Not range.IsEntireRow Or copyData <> True Then
                rowIndex = clonedRow.RowIndex.Value
                For Each cell As Cell In clonedRow.Elements(Of Cell).ToArray
                    columnIndex = GetColumnIndex(cell.CellReference.Value)
                    ' Cells outside the column span are dropped from the clone only; the sheet row
                    ' keeps them.
                    If Not range.IsEntireRow AndAlso (columnIndex < range.BeginCell.ColumnIndex Or columnIndex > range.EndCell.ColumnIndex) Then
                        cell.Remove()
                    ElseIf copyData <> True Then
                        ' Without copyData, the value is removed. A cell whose position matches no
                        ' field (a negative index) is set to Number, and a field cell keeps its
                        ' data type.
                        If Not cell.CellValue Is Nothing Then
                            cell.CellValue.Remove()
                            fieldIndex = GetFieldIndexByCell(fields, rowIndex, columnIndex)
                            If fieldIndex < 0 Then
                                cell.DataType = CellValues.Number
                            End If
                        End If
                        ' The formula is removed as well, so the template carries neither a value
                        ' nor a formula.
                        If Not cell.CellFormula Is Nothing Then
                            cell.CellFormula.Remove()
                        End If
                    End If

                Next
            End If
            clonedRows.Add(clonedRow)
        Next
    End Sub

    ''' <summary>
    ''' Collects the row's cells whose column lies within the range's inclusive column span. The
    ''' cells added to cellList are the row's own elements, not clones, so removing values and
    ''' formulas here changes those cells in the row itself.
    ''' </summary>
    Private Sub CloneCellsWithFields(ByRef row As Row, ByRef fields() As FieldStruct, _
                        ByVal range As RangeStruct, ByVal copyData As Boolean, ByRef cellList As List(Of Cell))

        Dim rowIndex As UInteger = row.RowIndex.Value
        Dim columnIndex As UInteger
        Dim fieldIndex As Short
        For Each cell As Cell In row.Elements(Of Cell).Where(Function(x) GetColumnIndex(x.CellReference.Value) <= range.EndCell.ColumnIndex And _
                                                 GetColumnIndex(x.CellReference.Value) >= range.BeginCell.ColumnIndex)
            columnIndex = GetColumnIndex(cell.CellReference.Value)
            If copyData <> True Then
                If Not cell.CellValue Is Nothing Then
                    cell.CellValue.Remove()
                    ' A negative index means no field matches this position, and the cell's type
                    ' is then set to Number.
                    fieldIndex = GetFieldIndexByCell(fields, rowIndex, columnIndex)
                    If fieldIndex < 0 Then
                        cell.DataType = CellValues.Number
                    End If
                End If
                If Not cell.CellFormula Is Nothing Then
                    cell.CellFormula.Remove()
                End If
            End If
            cellList.Add(cell)
        Next

    End Sub
#End Region


    ''' <summary>
    ''' Put a source range to data buffer
    ''' </summary>
    ''' <param name="wsPart">Worksheet</param>
    ''' <param name="dataBuffer">Data</param>
    ''' <param name="recordCount">Record number</param>
    ''' <param name="fields">Fields</param>
    ''' <param name="range">Destination range</param>
    Friend Sub XLPutDataByRow(ByVal wsPart As WorksheetPart, ByRef dataBuffer(,) As Object, ByVal recordCount As Integer, _
               ByRef fields() As FieldStruct, ByVal range As RangeStruct)

        ' Records are passed as the inclusive span 0 to recordCount-1, so a count of 3 writes
        ' records 0, 1 and 2.
        XLPutRecordsByRow(wsPart, dataBuffer, 0, recordCount - 1, fields, range)

    End Sub


    ''' <summary>
    ''' Put source cells to data buffer
    ''' </summary>
    ''' <param name="wsPart">Worksheet</param>
    ''' <param name="dataBuffer">Data</param>
    ''' <param name="recordCount">Record number</param>
    ''' <param name="fields">Fields</param>
    ''' <param name="range">Destination range</param>
    Friend Sub XLPutDataByColumn(ByVal wsPart As WorksheetPart, ByRef dataBuffer(,) As Object, ByVal recordCount As Integer, _
               ByRef fields() As FieldStruct, ByVal range As RangeStruct)

        ' The column variant uses the same inclusive record span, 0 to recordCount-1.
        XLPutRecordsByColumn(wsPart, dataBuffer, 0, recordCount - 1, fields, range)

    End Sub

    ''' <summary>
    ''' Put one record to source rows and insert new rows
    ''' </summary>
    ''' <param name="wsPart">Worksheet</param>
    ''' <param name="sourceRows">source cells. If group level greater than one then there are more than one row.</param>
    ''' <param name="dataBuffer">Data</param>
    ''' <param name="recordNumber">Record number</param>
    ''' <param name="fields">Fields</param>
    ''' <param name="sourceRange">Range save source cells</param>
    ''' <param name="beginRowIndex">The first row to insert</param>
    Friend Sub XLPutRecordByRowWithInsertingRows(ByVal wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), ByRef dataBuffer(,) As Object, _
                                ByVal recordNumber As Integer, ByVal dataGroupLevel As Short, _
                                ByRef fields As FieldStruct(), ByVal sourceRange As RangeStruct, ByVal beginRowIndex As UInt32, _
                                ByVal copy As Boolean)

        ' The inserted block spans full rows from beginRowIndex to endRowIndex inclusive; a begin
        ' of 10 with Height 3 ends at 12. Rows are shifted and formulas updated before the new
        ' cells are written, so those cells are not in the sheet during that update. The steps
        ' after the insert receive both the source rows and beginRowIndex.
        Dim endRowIndex As UInt32 = beginRowIndex + sourceRange.Height - 1

        ' Move rows down after Height. Change <row r="5" > -r-> <row r="5" ... > -r-> <row r="7" ...>
        MoveEndRowsDown(wsPart, beginRowIndex, sourceRange.Height)

        ' Update Formulas before inserting a destination range
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.InsertRange, beginRowIndex, 1, endRowIndex, XLMaxColumnNumber, ShiftDirectionValues.ByRow)

        ' Insert a data buffer to the destination range
        InsertSourceRowsWithRecord(wsPart, sourceRows, dataBuffer, recordNumber, dataGroupLevel, fields, sourceRange, beginRowIndex)


        ' Update Tables after inserting a destination range
        UpdateTablesWhenInsertRangeByRow(wsPart, sourceRange.BeginCell.RowIndex, 1, sourceRange.EndCell.RowIndex, XLMaxColumnNumber, _
                                         beginRowIndex, 1, 1, copy)

        ' Update MergeCells after inserting a destination range
        UpdateMergeCellsWhenInsertRows(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.EndCell.RowIndex, _
                                       beginRowIndex, 1, copy)

        ' Update References after inserting a destination range
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.InsertRange, beginRowIndex, 1, endRowIndex, XLMaxColumnNumber, ShiftDirectionValues.ByRow)

        ' Update Images after inserting a destination range
        UpdateImagesWhenInsertRowRange(wsPart, sourceRange.BeginCell.RowIndex, 1, sourceRange.EndCell.RowIndex, XLMaxColumnNumber, _
                                       beginRowIndex, 1, 1, copy)

        ' Update Row breaks
        UpdateRowBreaksWhenInsertRows(wsPart, beginRowIndex, sourceRange.Height)

    End Sub

    ''' <summary>
    ''' Put one record to data buffer and insert new cells in the same row
    ''' </summary>
    ''' <param name="wsPart">Worksheet</param>
    ''' <param name="sourceRows">>source cells. If group level greater than one then there are more than one row.</param>
    ''' <param name="dataBuffer">Data</param>
    ''' <param name="recordNumber">Record number</param>
    ''' <param name="fields">Fields</param>
    ''' <param name="sourceRange">Range save source cells</param>
    ''' <param name="beginRowIndex">The first row to insert</param>
    Friend Sub XLPutRecordByRowWithInsertingRange(ByVal wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), _
                                ByRef dataBuffer(,) As Object, _
                                ByVal recordNumber As Integer, ByVal dataGroupLevel As Short, _
                                ByRef fields As FieldStruct(), ByVal sourceRange As RangeStruct, ByVal beginRowIndex As UInt32, _
                                ByVal copy As Boolean)

        ' Unlike the whole-row variant, only the columns of the source span are shifted down and
        ' updated here, and no row-break update follows. The order is the same: shift, update
        ' formulas, insert the cells with the record, then adjust tables, merged cells, references
        ' and images.
        Dim endRowIndex As UInt32 = beginRowIndex + sourceRange.Height - 1

        ' Step 1. Move cell to down side that the first rows are empty.
        MoveEndRangeDown(wsPart, beginRowIndex, sourceRange.Height, CType(sourceRange.BeginCell.ColumnIndex, UInteger), CType(sourceRange.EndCell.ColumnIndex, UInteger))

        ' Step 2. Update formulas
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.InsertRange, beginRowIndex, _
                                      CType(sourceRange.BeginCell.ColumnIndex, UInteger), endRowIndex, _
                                      CType(sourceRange.EndCell.ColumnIndex, UInteger), ShiftDirectionValues.ByRow)

        ' Step 3. Insert new source cells
        InsertSourceRangeByRowWithRecord(wsPart, sourceRows, dataBuffer, recordNumber, dataGroupLevel, fields, sourceRange, beginRowIndex)

        ' Update Tables after row source cells and the first empty rows are normalized
        UpdateTablesWhenInsertRangeByRow(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, _
                                sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, _
                                beginRowIndex, sourceRange.BeginCell.ColumnIndex, 1, _
                                copy)

        ' Update MergeCells after row source cells and the first empty rows are normalized
        UpdateMergeCellsWhenInsertRangeByRow(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, _
                                sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, _
                                beginRowIndex, sourceRange.BeginCell.ColumnIndex, 1, _
                                copy)


        ' Update References after inserting a destination range
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.InsertRange, beginRowIndex, _
                                      CType(sourceRange.BeginCell.ColumnIndex, UInteger), endRowIndex, _
                                      CType(sourceRange.EndCell.ColumnIndex, UInteger), ShiftDirectionValues.ByRow)

        ' Update Images after row source cells and the first empty rows are normalized
        UpdateImagesWhenInsertRowRange(wsPart, sourceRange.BeginCell.RowIndex, sourceRange.BeginCell.ColumnIndex, _
                                       sourceRange.EndCell.RowIndex, sourceRange.EndCell.ColumnIndex, _
                                       beginRowIndex, sourceRange.BeginCell.ColumnIndex, _
                                       1, copy)
    End Sub

End Module
