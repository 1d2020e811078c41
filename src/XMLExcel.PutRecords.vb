Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel

#Region "Put records"

    ''' <summary>
    ''' Put records of the data buffer to the cells of the fields, record n at each field's cell
    ''' moved n range heights down. n is the record's index in the buffer, so record 0 goes to
    ''' the fields' own cells, which XLPutNullRecord has prepared.
    ''' </summary>
    ''' <param name="wsPart">Worksheet</param>
    ''' <param name="dataBuffer">Data, indexed (record, field)</param>
    ''' <param name="firstRecord">First record to put</param>
    ''' <param name="lastRecord">Last record to put</param>
    ''' <param name="fields">Fields</param>
    ''' <param name="range">Range of one record; its height is the step between records</param>
    Friend Sub XLPutRecordsByRow(ByVal wsPart As WorksheetPart, ByRef dataBuffer(,) As Object, _
                                 ByVal firstRecord As Integer, ByVal lastRecord As Integer, _
                                 ByRef fields() As FieldStruct, ByVal range As RangeStruct)

        PutRecords(wsPart, dataBuffer, firstRecord, lastRecord, fields, range.Height, 0)

    End Sub

    ''' <summary>
    ''' Put records of the data buffer to the cells of the fields, record n at each field's cell
    ''' moved n range widths right. n is the record's index in the buffer.
    ''' </summary>
    ''' <param name="wsPart">Worksheet</param>
    ''' <param name="dataBuffer">Data, indexed (record, field)</param>
    ''' <param name="firstRecord">First record to put</param>
    ''' <param name="lastRecord">Last record to put</param>
    ''' <param name="fields">Fields</param>
    ''' <param name="range">Range of one record; its width is the step between records</param>
    Friend Sub XLPutRecordsByColumn(ByVal wsPart As WorksheetPart, ByRef dataBuffer(,) As Object, _
                                    ByVal firstRecord As Integer, ByVal lastRecord As Integer, _
                                    ByRef fields() As FieldStruct, ByVal range As RangeStruct)

        PutRecords(wsPart, dataBuffer, firstRecord, lastRecord, fields, 0, range.Width)

    End Sub

    ''' <summary>
    ''' Writes every non-image field of records firstRecord..lastRecord, record n at the field's
    ''' cell moved n * rowStep rows down and n * columnStep columns right. Missing rows and cells
    ''' are created; a new cell takes the row style, else the column style, as in XLPutNullRecord.
    ''' Image fields are left to the image pass of the report.
    ''' </summary>
    Private Sub PutRecords(ByVal wsPart As WorksheetPart, ByRef dataBuffer(,) As Object, _
                           ByVal firstRecord As Integer, ByVal lastRecord As Integer, _
                           ByRef fields() As FieldStruct, ByVal rowStep As Integer, ByVal columnStep As Integer)

        ' ByRef parameters cannot be used in the query's lambdas.
        Dim flds() As FieldStruct = fields
        ' Every target cell, sorted by row and then column, so the forward-only cursors of
        ' FindDestinationRowAndReferenceRow and FindDestinationCellAndReferenceCell can walk the
        ' sheet once. The sort is stable: of two fields on one cell the later one is written last.
        Dim targets = (From n In Enumerable.Range(firstRecord, System.Math.Max(0, lastRecord - firstRecord + 1))
                       From f In Enumerable.Range(0, flds.Length)
                       Where Not flds(f).IsImage
                       Select Record = n, Field = f, _
                              RowIndex = CUInt(flds(f).Cell.RowIndex + rowStep * n), _
                              ColumnIndex = CUInt(flds(f).Cell.ColumnIndex + columnStep * n)
                       Order By RowIndex, ColumnIndex).ToArray()
        If targets.Length = 0 Then Return

        Dim stPart As SharedStringTablePart = GetSharedStringTablePart(wsPart)
        Dim sheetData As SheetData = wsPart.Worksheet.GetFirstChild(Of SheetData)()
        Dim curRow As Row = sheetData.Elements(Of Row)().FirstOrDefault()
        Dim destRow As Row = Nothing
        Dim refRow As Row = Nothing
        Dim curCell As Cell = Nothing
        Dim destCell As Cell = Nothing
        Dim refCell As Cell = Nothing

        For Each target In targets
            If destRow Is Nothing OrElse destRow.RowIndex.Value <> target.RowIndex Then
                FindDestinationRowAndReferenceRow(target.RowIndex, curRow, destRow, refRow)
                If destRow Is Nothing Then
                    destRow = New Row()
                    destRow.RowIndex = New UInt32Value(target.RowIndex)
                    sheetData.InsertBefore(destRow, refRow)
                End If
                curRow = refRow
                curCell = destRow.Elements(Of Cell)().FirstOrDefault()
                destCell = Nothing
            End If

            ' A second field on the same cell reuses it; the cursor has already passed it.
            If destCell Is Nothing OrElse GetColumnIndex(destCell.CellReference.Value) <> target.ColumnIndex Then
                FindDestinationCellAndReferenceCell(target.ColumnIndex, curCell, destCell, refCell)
                If destCell Is Nothing Then
                    destCell = New Cell()
                    destCell.CellReference = New StringValue(CellIndexToAddress(target.RowIndex, target.ColumnIndex))
                    If destRow.StyleIndex IsNot Nothing Then
                        destCell.StyleIndex = destRow.StyleIndex.Value
                    Else
                        Dim destColumn As Column = XLGetColumn(wsPart, target.ColumnIndex)
                        If destColumn IsNot Nothing AndAlso destColumn.Style IsNot Nothing Then
                            destCell.StyleIndex = destColumn.Style.Value
                        End If
                    End If
                    destRow.InsertBefore(destCell, refCell)
                End If
                curCell = refCell
            End If

            SetCellData(stPart, destCell, dataBuffer(target.Record, target.Field), fields(target.Field).Type)
        Next
    End Sub

#End Region

#Region "Insert one record"

    ''' <summary>
    ''' Inserts one copy of the source rows that lie in sourceRange at beginRowIndex, as
    ''' InsertSourceRows does, with record recordNumber written into the cells of the fields of
    ''' level dataGroupLevel and the levels inside it.
    ''' </summary>
    ''' <param name="sourceRows">Template rows, at their template indexes</param>
    ''' <param name="dataBuffer">Data, indexed (record, field)</param>
    ''' <param name="recordNumber">Record in the buffer</param>
    ''' <param name="dataGroupLevel">Outermost group level that changed at this record</param>
    ''' <param name="sourceRange">Template range of that level</param>
    ''' <param name="beginRowIndex">The first row to insert</param>
    Private Sub InsertSourceRowsWithRecord(ByVal wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), _
                                           ByRef dataBuffer(,) As Object, ByVal recordNumber As Integer, _
                                           ByVal dataGroupLevel As Short, ByRef fields() As FieldStruct, _
                                           ByVal sourceRange As RangeStruct, ByVal beginRowIndex As UInt32)

        Dim recordRows As List(Of Row) = CloneSourceRowsWithRecord(wsPart, sourceRows, dataBuffer, recordNumber, dataGroupLevel, fields, sourceRange)
        InsertSourceRows(wsPart, recordRows, sourceRange.BeginCell.RowIndex, CInt(beginRowIndex), sourceRange.Height, 1)

    End Sub

    ''' <summary>
    ''' Inserts one copy of the source cells that lie in sourceRange at beginRowIndex, as
    ''' InsertSourceRangeByRow does, with record recordNumber written into the cells of the fields
    ''' of level dataGroupLevel and the levels inside it.
    ''' </summary>
    ''' <param name="sourceRows">Template rows, at their template indexes</param>
    ''' <param name="dataBuffer">Data, indexed (record, field)</param>
    ''' <param name="recordNumber">Record in the buffer</param>
    ''' <param name="dataGroupLevel">Outermost group level that changed at this record</param>
    ''' <param name="sourceRange">Template range of that level</param>
    ''' <param name="beginRowIndex">The first row to insert</param>
    Private Sub InsertSourceRangeByRowWithRecord(ByVal wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), _
                                                 ByRef dataBuffer(,) As Object, ByVal recordNumber As Integer, _
                                                 ByVal dataGroupLevel As Short, ByRef fields() As FieldStruct, _
                                                 ByVal sourceRange As RangeStruct, ByVal beginRowIndex As UInt32)

        Dim recordRows As List(Of Row) = CloneSourceRowsWithRecord(wsPart, sourceRows, dataBuffer, recordNumber, dataGroupLevel, fields, sourceRange)
        InsertSourceRangeByRow(wsPart, recordRows, sourceRange, CInt(beginRowIndex), 1)

    End Sub

    ''' <summary>
    ''' Inserts one copy of the source cells in targetRow, as InsertSourceCellsInRow does, with
    ''' record recordNumber written into the cells of the fields of level dataGroupLevel and the
    ''' levels inside it. The source cells are at their template columns in the same row; the
    ''' record is written into these clones before InsertSourceCellsInRow copies them.
    ''' </summary>
    ''' <param name="sharedStringPart">Shared strings of the workbook; Nothing makes one</param>
    ''' <param name="newCellsInRow">Cloned source cells</param>
    ''' <param name="sourceBeginColumnIndex">First column of the source range</param>
    ''' <param name="beginColumnIndex">The first column to insert</param>
    Private Sub InsertSourceCellsInRowWithRecord(ByVal wsPart As WorksheetPart, ByVal targetRow As Row, _
                                                 ByVal sharedStringPart As SharedStringTablePart, ByVal newCellsInRow As List(Of Cell), _
                                                 ByRef dataBuffer(,) As Object, ByVal recordNumber As Integer, _
                                                 ByVal dataGroupLevel As Short, ByRef fields() As FieldStruct, _
                                                 ByVal sourceBeginColumnIndex As UInt32, ByVal beginColumnIndex As UInt32)

        If sharedStringPart Is Nothing Then sharedStringPart = GetSharedStringTablePart(wsPart)
        PutRecordInCells(sharedStringPart, newCellsInRow, targetRow.RowIndex.Value, dataBuffer, recordNumber, dataGroupLevel, fields)

        Dim wbPart As WorkbookPart = CType(wsPart.GetParentParts().First(), WorkbookPart)
        ' One copy, so the width, which only spaces further copies, plays no part.
        InsertSourceCellsInRow(GetSheetName(wbPart, wsPart).Replace("''", "'"), targetRow, newCellsInRow, _
                               sourceBeginColumnIndex, beginColumnIndex, 0, 1)

    End Sub

    ''' <summary>
    ''' Clones the source rows inside sourceRange's rows, keeps their cells inside its columns, and
    ''' writes the record into the field cells. The clones keep their template indexes.
    ''' </summary>
    Private Function CloneSourceRowsWithRecord(ByVal wsPart As WorksheetPart, ByRef sourceRows As List(Of Row), _
                                               ByRef dataBuffer(,) As Object, ByVal recordNumber As Integer, _
                                               ByVal dataGroupLevel As Short, ByRef fields() As FieldStruct, _
                                               ByVal sourceRange As RangeStruct) As List(Of Row)

        Dim stPart As SharedStringTablePart = GetSharedStringTablePart(wsPart)
        Dim recordRows As New List(Of Row)
        ' sourceRows hold the rows of the outermost range; a record of an inner level copies only
        ' the rows, and cells, of its own level's range.
        For Each sourceRow As Row In sourceRows
            Dim rowIndex As UInteger = sourceRow.RowIndex.Value
            If rowIndex < sourceRange.BeginCell.RowIndex OrElse rowIndex > sourceRange.EndCell.RowIndex Then Continue For

            Dim recordRow As Row = CType(sourceRow.Clone(), Row)
            For Each c As Cell In recordRow.Elements(Of Cell)().ToArray()
                Dim columnIndex As UInteger = GetColumnIndex(c.CellReference.Value)
                If columnIndex < sourceRange.BeginCell.ColumnIndex OrElse columnIndex > sourceRange.EndCell.ColumnIndex Then c.Remove()
            Next
            PutRecordInCells(stPart, recordRow.Elements(Of Cell)(), rowIndex, dataBuffer, recordNumber, dataGroupLevel, fields)
            recordRows.Add(recordRow)
        Next
        Return recordRows
    End Function

    ''' <summary>
    ''' Writes record recordNumber into those cells, all in row rowIndex, that hold a non-image
    ''' field of level dataGroupLevel or a level inside it (GroupLevel &gt;= dataGroupLevel); the
    ''' report buffered only these fields for the record. A field cell missing from cells gets no
    ''' value.
    ''' </summary>
    Private Sub PutRecordInCells(ByVal stPart As SharedStringTablePart, ByVal cells As IEnumerable(Of Cell), _
                                 ByVal rowIndex As UInteger, ByRef dataBuffer(,) As Object, ByVal recordNumber As Integer, _
                                 ByVal dataGroupLevel As Short, ByRef fields() As FieldStruct)

        For Each c As Cell In cells
            Dim fieldIndex As Short = GetFieldIndexByCell(fields, CInt(rowIndex), CInt(GetColumnIndex(c.CellReference.Value)))
            If fieldIndex >= 0 AndAlso Not fields(fieldIndex).IsImage AndAlso fields(fieldIndex).GroupLevel >= dataGroupLevel Then
                SetCellData(stPart, c, dataBuffer(recordNumber, fieldIndex), fields(fieldIndex).Type)
            End If
        Next
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Writes one buffered value into cell by its field type through DataToCellValue: a string
    ''' as a shared string, any other type as a number. The value replaces a formula in the cell.
    ''' </summary>
    Private Sub SetCellData(ByVal stPart As SharedStringTablePart, ByVal cell As Cell, _
                            ByVal value As Object, ByVal dataType As DataTypeValues)

        ' DBNull is buffered as "", which DataToCellValue cannot turn into a date. For the
        ' non-string types Nothing gives the same empty value as "".
        If dataType <> DataTypeValues.StringType AndAlso TypeOf value Is String AndAlso CStr(value).Length = 0 Then
            value = Nothing
        End If

        If cell.CellFormula IsNot Nothing Then cell.CellFormula.Remove()
        If cell.InlineString IsNot Nothing Then cell.InlineString.Remove()
        cell.CellValue = New CellValue(DataToCellValue(stPart, value, dataType))
        If dataType = DataTypeValues.StringType Then
            cell.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)
        Else
            cell.DataType = New EnumValue(Of CellValues)(CellValues.Number)
        End If
    End Sub

    ''' <summary>
    ''' The workbook's shared string part with its table, created when the workbook has none.
    ''' </summary>
    Private Function GetSharedStringTablePart(ByVal wsPart As WorksheetPart) As SharedStringTablePart
        Dim wbPart As WorkbookPart = CType(wsPart.GetParentParts().First(), WorkbookPart)
        Dim stPart As SharedStringTablePart = wbPart.GetPartsOfType(Of SharedStringTablePart)().FirstOrDefault()
        If stPart Is Nothing Then stPart = wbPart.AddNewPart(Of SharedStringTablePart)()
        If stPart.SharedStringTable Is Nothing Then stPart.SharedStringTable = New SharedStringTable()
        Return stPart
    End Function

    ''' <summary>
    ''' Column width in characters to whole pixels for a font whose widest digit is maxDigitWidth
    ''' pixels wide. Example: width 8.43 and digit width 7 give 59 px.
    ''' </summary>
    Private Function DigitToPixels(ByVal width As Double, ByVal maxDigitWidth As Single) As Integer
        Return CInt(System.Math.Truncate((256 * width + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth))
    End Function

#End Region

End Module
