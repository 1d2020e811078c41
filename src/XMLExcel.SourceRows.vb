' Positions pictures against column widths and rewrites worksheet rows and cells in place. Row and
' cell lookups share one pattern. A cursor walks sibling elements in ascending index order and
' yields either the matching element or the sibling that a new one must be inserted before.
' Callers must therefore visit rows and columns in ascending order and keep passing the cursor
' back. XLPutNullRecord uses this to create missing field cells and give them empty values. The
' clone and remove helpers collect rows, cells or column definitions within a RangeStruct,
' optionally stripping values and formulas, and MoveEndRowsDown shifts later rows to make room.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports d = DocumentFormat.OpenXml.Drawing

Partial Module XMLExcel

#Region "XL Subroutine"

    ''' <summary>
    ''' Walks the columns from columnIndex onward, summing each column's width converted to EMU.
    ''' From this it fills the from and to column markers of twoCellAnchor for a picture widthInEMU
    ''' wide that starts columnOffset EMU into the first column. Columns from
    ''' removalBeginColumnIndex to removalEndColumnIndex are stepped over and add no width; the
    ''' default range 0..0 excludes no column numbered 1 or higher.
    ''' </summary>
    Private Sub SetImageColumnPosition( _
        ByVal wsPart As WorksheetPart, _
        ByRef twoCellAnchor As d.Spreadsheet.TwoCellAnchor, _
        ByVal widthInEMU As Long, _
        ByVal columnIndex As UInteger, _
        ByVal columnOffset As Long, _
        ByVal resolution As Single, _
        ByVal digitWidth As Single, _
        Optional ByVal removalBeginColumnIndex As Integer = 0, _
        Optional ByVal removalEndColumnIndex As Integer = 0 _
        )

        Dim curColumnIndex As UInteger
        Dim columnWidth As Long
        Dim allColumnsWidthInEMU As Long
        Dim newColumnOffset As Long

        Dim sheetFormatProps As SheetFormatProperties
        ' Only the first SheetFormatProperties element is read, and its default width goes through
        ' the same DigitToPixels and PixelsToEmu conversion as an explicit Column.Width.
        sheetFormatProps = wsPart.Worksheet.Elements(Of SheetFormatProperties)().FirstOrDefault()
        Dim defaultColumnWidth As Double
        If sheetFormatProps Is Nothing OrElse sheetFormatProps.DefaultColumnWidth Is Nothing Then
            ' Used when the worksheet declares no default column width.
            defaultColumnWidth = 8.43
        Else
            defaultColumnWidth = sheetFormatProps.DefaultColumnWidth()
        End If

        '基本的には各列の幅を加算していけばよいが、セルの実位置以降に独立した列がいくつかある事がある
        '＝＞そこの列の幅を加算するとずれてしまう
        'その為、実際にセルが存在している列を数える必要がある
        'それに必要なのがCurColumnIndex変数
        '以上をもとに計算頑張る
        '１列分の幅を取得
        curColumnIndex = columnIndex - 1UI              '初期列
        allColumnsWidthInEMU = 0              '一つ前までの列の幅の合計(EMU)
        columnWidth = 0
        ' newColumnOffset loses the width of each counted column that ends before the offset is
        ' reached, which leaves the offset inside the start column. Example: with columns 100 EMU
        ' wide, columnIndex 1 and columnOffset 150, column 1 totals 100 < 150, so the offset drops
        ' to 50. Column 2 then totals 200 >= 150 and becomes the start column.
        newColumnOffset = columnOffset              '一つ前までの列の位置の合計(EMU)

        ' 0 means that no start column has been found yet.
        Dim startColumnIndex As UInteger = 0UI   ' 2015-07-14
        Do
            ' Target Column Index check
            curColumnIndex = curColumnIndex + 1UI
            ' Skipped columns still advance curColumnIndex, so the markers count them as grid
            ' positions, but the picture takes no width from them.
            If curColumnIndex >= removalBeginColumnIndex And curColumnIndex <= removalEndColumnIndex Then
                ' Continue
            Else
                ' The column definition that covers the column supplies its width. A column with
                ' none is measured at the sheet default.
                Dim targetColumn As Column = _
                    (From listCol In wsPart.Worksheet.Descendants(Of Column)()
                     Where listCol.Min.Value <= curColumnIndex _
                         AndAlso listCol.Max.Value >= curColumnIndex).FirstOrDefault

                If (targetColumn Is Nothing = False AndAlso targetColumn.Width Is Nothing = False) Then
                    columnWidth = PixelsToEmu(DigitToPixels(targetColumn.Width.Value, digitWidth), resolution)
                Else
                    columnWidth = PixelsToEmu(DigitToPixels(defaultColumnWidth, digitWidth), resolution)
                End If

                allColumnsWidthInEMU = allColumnsWidthInEMU + columnWidth
                ' startColumnIndex stays 0 until the total first reaches columnOffset. With
                ' columnOffset 0 this happens at the first counted column.
                If startColumnIndex <= 0UI Then
                    If allColumnsWidthInEMU >= columnOffset Then
                        startColumnIndex = curColumnIndex
                    Else
                        newColumnOffset = newColumnOffset - columnWidth
                    End If
                End If
            End If

        Loop While allColumnsWidthInEMU < widthInEMU + columnOffset

        ' Marker column ids are zero-based, hence the minus one; in the example above, the from
        ' marker is column 2 with offset 0.
        twoCellAnchor.FromMarker.ColumnId.Text = (startColumnIndex - 1).ToString()
        twoCellAnchor.FromMarker.ColumnOffset.Text = newColumnOffset.ToString()

        twoCellAnchor.ToMarker.ColumnId.Text = (curColumnIndex - 1).ToString()
        ' The offset is the distance from the last column's left edge (the total minus its width)
        ' to the picture's right edge. In the example this is 250 + 0 - (300 - 100) = 50, so the
        ' to marker is column 4 with offset 50.
        twoCellAnchor.ToMarker.ColumnOffset.Text = (widthInEMU + columnOffset - (allColumnsWidthInEMU - columnWidth)).ToString()

    End Sub

    ''' <summary>
    ''' Passes each child-part relationship id of the worksheet through GetRowIndex and parses the
    ''' result as an integer. It returns one more than the largest value, or 1 when the worksheet
    ''' has no child parts. Integer.Parse throws when the converted text is not a number.
    ''' </summary>
    Private Function GetNextRelationshipId( _
        ByVal wsPart As WorksheetPart _
        ) As Integer

        Dim nextRelationshipId As Integer = 0
        Dim relationshipIds As New List(Of Integer)
        For Each idPair As IdPartPair In wsPart.Parts
            relationshipIds.Add(Integer.Parse(CStr(GetRowIndex(idPair.RelationshipId))))
        Next

        If relationshipIds.Count > 0 Then
            nextRelationshipId = relationshipIds.Max() + 1
        Else
            nextRelationshipId = 1
        End If
        Return nextRelationshipId
    End Function

#End Region

#Region "Source Sub"

    ''' <summary>
    ''' Makes sure each field's cell exists on the sheet and gives it an empty value. String fields
    ''' get a shared-string index for an empty string, and other types get an empty Number value.
    ''' Missing rows and cells are inserted in index order.
    ''' </summary>
    Friend Sub XLPutNullRecord( _
        ByVal wsPart As WorksheetPart, _
        ByRef fields() As FieldStruct _
        )
        ' Each field keeps its array position as Index so the original FieldStruct can be read
        ' back. Fields are sorted by column, then grouped by row with the groups in row order, and
        ' grouping keeps the column order inside each group. This ascending order is required
        ' because the row and cell cursors below only move forward.
        Dim sortedFields = (From fld In fields.Select(Function(f, idx) New With {.Index = idx, .Cell = f.Cell})
                            Order By fld.Cell.ColumnIndex
                            Group By RowIndex = fld.Cell.RowIndex
                            Into Rows = Group
                            Order By RowIndex).ToArray()

        ' The first parent of the worksheet part is cast to WorkbookPart for
        ' InsertSharedStringItem.
        Dim wbPart As WorkbookPart = CType(wsPart.GetParentParts().First(), WorkbookPart)
        Dim sheetDataElement As SheetData = wsPart.Worksheet.GetFirstChild(Of SheetData)()
        ' curRow is a forward-only cursor over the sheet's rows, shared across all row groups.
        Dim curRow As Row = wsPart.Worksheet.Descendants(Of Row)().FirstOrDefault()
        Dim refRow As Row
        Dim curCell As Cell
        Dim refCell As Cell
        Dim destRow As Row
        Dim destCell As Cell
        Dim sharedStringIndex As Integer
        Dim destColumn As Column

        For Each sortedRow In sortedFields

            destRow = Nothing
            refRow = Nothing
            FindDestinationRowAndReferenceRow( _
                CType(sortedRow.RowIndex, UInteger), _
                curRow, _
                destRow, _
                refRow)

            ' InsertBefore with a Nothing reference appends the new row at the end of SheetData.
            If destRow Is Nothing Then
                destRow = New Row()
                destRow.RowIndex = New UInt32Value(CType(sortedRow.RowIndex, UInteger))
                sheetDataElement.InsertBefore(destRow, refRow)
            End If

            ' The next search resumes from refRow. When refRow is Nothing, no later rows exist, so
            ' each remaining group is appended at the end.
            curRow = refRow
            ' The cell cursor restarts at the first cell of each row.
            curCell = destRow.Elements(Of Cell)().FirstOrDefault()
            destCell = Nothing
            refCell = Nothing

            For Each sortedField In sortedRow.Rows

                FindDestinationCellAndReferenceCell( _
                    fields(sortedField.Index).Cell.ColumnIndex, _
                    curCell, _
                    destCell, _
                    refCell)

                If destCell Is Nothing Then
                    destCell = New Cell()

                    destCell.CellReference = New StringValue( _
                        CellIndexToAddress( _
                            CType(sortedRow.RowIndex, UInteger), _
                            fields(sortedField.Index).Cell.ColumnIndex))

                    ' A freshly created Cell has no StyleIndex, so this branch always runs; the
                    ' row's style takes precedence over the column definition's style.
                    If destCell.StyleIndex Is Nothing Then
                        If Not destRow.StyleIndex Is Nothing Then
                            destCell.StyleIndex = destRow.StyleIndex
                        Else
                            destColumn = XLGetColumn(wsPart, fields(sortedField.Index).Cell.ColumnIndex)
                            If Not destColumn Is Nothing Then
                                destCell.StyleIndex = destColumn.Style    ' copy CELL style by COLumn 2015-07-12
                            End If
                        End If
                    End If

                    destRow.InsertBefore(destCell, refCell)
                End If


                ' Same cursor hand-off as for rows: the next, larger column is searched from
                ' refCell.
                curCell = refCell
                If fields(sortedField.Index).Type = DataTypeValues.StringType Then
                    ' Even an empty string is stored in the shared string table and referenced by
                    ' its index, so the cell is typed SharedString.
                    sharedStringIndex = InsertSharedStringItem(wbPart, String.Empty)
                    destCell.CellValue = New CellValue(sharedStringIndex.ToString())
                    destCell.DataType = New EnumValue(Of CellValues)(CellValues.SharedString)
                Else
                    '数値や日付型の場合はセル内に空STRING(String.Empty)
                    'を挿入しておかないとExcelで開いた際にエラーになる
                    'デフォルトでString.Empty方式にしているのでCellValue
                    'にはnothingを割り当てない
                    destCell.CellValue = New CellValue(String.Empty)
                    destCell.DataType = New EnumValue(Of CellValues)(CellValues.Number)
                End If
            Next

        Next
    End Sub

    ''' <summary>
    ''' Returns the Index of the first field located at the given row and column, or -1 when there
    ''' is none. Index + 1 is selected so that FirstOrDefault's 0 for no match becomes -1 after the
    ''' subtraction, while a field with Index 0 gives 1 - 1 = 0. The result is narrowed to Int16.
    ''' </summary>
    Private Function GetFieldIndexByCell( _
        ByRef fields() As FieldStruct, _
        ByVal rowIndex As Integer, _
        ByVal columnIndex As Integer _
        ) As Int16

        Return CType( _
            (From fld In fields _
            Where fld.Cell.RowIndex = rowIndex _
                AndAlso fld.Cell.ColumnIndex = columnIndex _
            Select fld.Index + 1).FirstOrDefault() - 1, Int16)
    End Function

    ''' <summary>
    ''' Converts a field value to the text stored in a cell value. Dates become OLE Automation
    ''' numbers, strings become the index returned by InsertSharedStringItemSimply, and everything
    ''' else is formatted with the invariant culture, so decimals use a period. Nothing yields an
    ''' empty string except for strings, where Nothing is replaced by an empty string, and that
    ''' replacement is written back to the caller through ByRef.
    ''' </summary>
    Private Function DataToCellValue( _
        ByRef stPart As SharedStringTablePart, _
        ByRef dataValue As Object, _
        ByVal dataType As DataTypeValues _
        ) As String

        Select Case dataType
            Case DataTypeValues.DateType
                If dataValue Is Nothing Then
                    DataToCellValue = String.Empty
                Else
                    ' ToOADate is called on an Object, which relies on late binding, so a value
                    ' without that method fails at run time.
                    DataToCellValue = Convert.ToString(dataValue.ToOADate(), Globalization.CultureInfo.InvariantCulture)
                End If

            Case DataTypeValues.StringType
                If dataValue Is Nothing Then dataValue = String.Empty
                DataToCellValue = InsertSharedStringItemSimply(stPart, CType(dataValue, String)).ToString()

            Case Else
                If dataValue Is Nothing Then
                    DataToCellValue = String.Empty
                Else
                    DataToCellValue = Convert.ToString(dataValue, Globalization.CultureInfo.InvariantCulture)
                End If
        End Select

    End Function

    ''' <summary>
    ''' Advances curRow past rows with a smaller index. It reports through destRow the row whose
    ''' index equals rowIndex, if there is one, and through refRow the sibling that a new or
    ''' following row sits before. Example: with rows 2, 5 and 9, rowIndex 5 gives destRow 5 and
    ''' refRow 9, rowIndex 6 gives destRow Nothing and refRow 9, and rowIndex 10 gives Nothing for
    ''' both. Because curRow is ByRef, the caller's cursor is left where the walk stopped.
    ''' </summary>
    Private Sub FindDestinationRowAndReferenceRow( _
        ByVal rowIndex As UInteger, _
        ByRef curRow As Row, _
        ByRef destRow As Row, _
        ByRef refRow As Row _
        )

        Do While Not curRow Is Nothing AndAlso curRow.RowIndex.Value < rowIndex
            curRow = CType(curRow.NextSibling(), Row)
        Loop

        If curRow Is Nothing Then
            destRow = Nothing
            refRow = Nothing
            Return
        End If

        If curRow.RowIndex.Value = rowIndex Then
            destRow = curRow
            refRow = CType(curRow.NextSibling(), Row)
        ElseIf curRow.RowIndex.Value > rowIndex Then
            destRow = Nothing
            refRow = curRow
        End If

    End Sub

    ''' <summary>
    ''' Walks backward from the last row while indexes exceed rowIndex and returns the last such row
    ''' reached, which is the row a new rowIndex row would be inserted before. It returns Nothing
    ''' when the last row is not greater. Example: with rows 2, 5 and 9 stored in ascending order,
    ''' rowIndex 5 or 6 gives row 9, and rowIndex 1 gives row 2.
    ''' </summary>
    Private Function GetReferenceRow( _
        ByRef wsPart As WorksheetPart, _
        ByVal rowIndex As UInteger _
        ) As Row

        Dim curRow As Row = wsPart.Worksheet.Descendants(Of Row)().LastOrDefault()
        Dim refRow As Row = Nothing

        Do While Not curRow Is Nothing AndAlso curRow.RowIndex.Value > rowIndex
            refRow = curRow
            curRow = CType(curRow.PreviousSibling(), Row)
        Loop

        Return refRow
    End Function

    ''' <summary>
    ''' Cell counterpart of GetReferenceRow: walks backward from the row's last cell, comparing
    ''' column indexes parsed from the cell references.
    ''' </summary>
    Private Function GetReferenceCell( _
        ByRef targetRow As Row, _
        ByVal columnIndex As UInteger _
        ) As Cell

        Dim curCell As Cell = targetRow.Descendants(Of Cell)().LastOrDefault()
        Dim refCell As Cell = Nothing
        Do While Not curCell Is Nothing AndAlso GetColumnIndex(curCell.CellReference) > columnIndex
            refCell = curCell
            curCell = CType(curCell.PreviousSibling(), Cell)
        Loop

        Return refCell
    End Function

    ''' <summary>
    ''' Cell counterpart of FindDestinationRowAndReferenceRow, comparing column indexes parsed from
    ''' each cell reference. curCell is left at the stopping point for the next, larger column.
    ''' </summary>
    Private Sub FindDestinationCellAndReferenceCell( _
        ByVal columnIndex As UInteger, _
        ByRef curCell As Cell, _
        ByRef destCell As Cell, _
        ByRef refCell As Cell _
        )

        Do While Not curCell Is Nothing AndAlso GetColumnIndex(curCell.CellReference.Value) < columnIndex
            curCell = CType(curCell.NextSibling(), Cell)
        Loop

        If curCell Is Nothing Then
            destCell = Nothing
            refCell = Nothing
            Return
        End If

        If GetColumnIndex(curCell.CellReference.Value) = columnIndex Then
            destCell = curCell
            refCell = CType(curCell.NextSibling(), Cell)
        ElseIf GetColumnIndex(curCell.CellReference.Value) > columnIndex Then
            destCell = Nothing
            refCell = curCell
        End If

        Return
    End Sub
    ''' <summary>
    ''' Appends deep copies of each row whose index lies in the range to rowList, in document order,
    ''' and leaves the sheet unchanged. The copies are trimmed unless the range covers entire rows
    ''' and copyData is True. Cells outside the column range are dropped when the range is not
    ''' entire-row, and values and formulas are removed when copyData is False, so style and type
    ''' attributes remain.
    ''' </summary>
    Private Sub CloneRows( _
        ByRef wsPart As WorksheetPart, _
        ByVal range As RangeStruct, _
        ByVal copyData As Boolean, _
        ByRef rowList As List(Of Row) _
        )

        Dim clonedRow As Row

        For Each srcRow As Row In _
            From r As Row _
            In wsPart.Worksheet.Descendants(Of Row)()
            Where r.RowIndex.Value >= range.BeginCell.RowIndex _
                AndAlso r.RowIndex.Value <= range.EndCell.RowIndex
            ' 2015-07-12
            ' Copy the row without any modification
            clonedRow = CType(srcRow.Clone(), Row)

            ' (2015-01-15) Skipping when the filtering columns are not in entire row or copy data is not false.
            If Not range.IsEntireRow Or Not copyData Then

                '範囲が行全体の場合、セル分の処理は不要
                For Each curCell As Cell In clonedRow.Elements(Of Cell)().ToArray()
                    Dim columnIndex As UInteger = GetColumnIndex(curCell.CellReference.Value)
                    If Not range.IsEntireRow AndAlso (columnIndex < range.BeginCell.ColumnIndex Or columnIndex > range.EndCell.ColumnIndex) Then
                        ' The cells were snapshotted with ToArray, so removing them here does not
                        ' disturb the enumeration.
                        curCell.Remove()
                    Else
                        ' 2015-07-12
                        ' Copy the cell without any data and formula
                        If Not copyData Then
                            If Not curCell.CellValue Is Nothing Then curCell.CellValue.Remove()
                            If Not curCell.CellFormula Is Nothing Then curCell.CellFormula.Remove()
                        End If
                    End If
                Next

            End If

            rowList.Add(clonedRow)
        Next
    End Sub

    ''' <summary>
    ''' Copies whole definitions rather than trimming them. Example: a definition covering columns
    ''' 2..6 overlaps the range 4..8 and is copied with its Min and Max unchanged.
    ''' </summary>
    Friend Sub XLCloneColumns( _
        ByRef wsPart As WorksheetPart, _
        ByVal range As RangeStruct, _
        ByRef clonedColumns As List(Of Column) _
        )
        ' Takes the column definitions whose Min..Max range overlaps the column range.
        For Each column As Column In _
            From c As Column _
            In wsPart.Worksheet.Descendants(Of Column)()
            Where c.Min.Value <= range.EndCell.ColumnIndex _
                AndAlso c.Max.Value >= range.BeginCell.ColumnIndex
            clonedColumns.Add(CType(column.Clone(), Column))
        Next
    End Sub

    ''' <summary>
    ''' Appends copies of the srcRow cells whose column lies in the range to cellList; the row
    ''' itself is neither copied nor changed. When copyData is False, the copies lose their values
    ''' and formulas but keep their style and type.
    ''' </summary>
    Private Sub CloneCells( _
        ByRef srcRow As Row, _
        ByVal range As RangeStruct, _
        ByVal copyData As Boolean, _
        ByRef cellList As List(Of Cell) _
        )
        Dim clonedCell As Cell

        For Each srcCell As Cell In srcRow.Elements(Of Cell)().Where( _
                Function(c) GetColumnIndex(c.CellReference) >= range.BeginCell.ColumnIndex _
                    AndAlso GetColumnIndex(c.CellReference) <= range.EndCell.ColumnIndex)

            clonedCell = CType(srcCell.Clone(), Cell)

            ' 2015-07-12
            ' Copy the cell without any data and formula
            If Not copyData Then
                If Not clonedCell.CellValue Is Nothing Then clonedCell.CellValue.Remove()
                If Not clonedCell.CellFormula Is Nothing Then clonedCell.CellFormula.Remove()
            End If

            cellList.Add(clonedCell)
        Next
    End Sub

    ''' <summary>
    ''' Detaches each row in the source row range from the sheet and passes the detached rows, not
    ''' copies, to sourceRows. They are trimmed the same way CloneRows trims its copies. When a
    ''' value is removed from a cell that is not the position of any field, that cell is retyped as
    ''' Number, while field cells keep their type.
    ''' </summary>
    Friend Sub XLRemoveRowsToSource(ByRef wsPart As WorksheetPart, ByRef fields() As FieldStruct, _
        ByVal sourceRange As RangeStruct, ByVal copyData As Boolean, _
        ByRef sourceRows As List(Of Row) _
        )

        Dim curRowIndex As UInteger
        Dim columnIndex As UInteger
        Dim fieldIndex As Int16
        ' The query is materialised with ToArray because each row is removed from the sheet inside
        ' the loop.
        For Each srcRow As Row In _
            (From r As Row In wsPart.Worksheet.Descendants(Of Row)() _
            Where r.RowIndex.Value >= sourceRange.BeginCell.RowIndex _
                AndAlso r.RowIndex.Value <= sourceRange.EndCell.RowIndex).ToArray()

            ' 2015-07-12
            ' Remove selected row from worksheet
            srcRow.Remove()

            ' (2015-01-15) Skipping when the filtering columns are not in entire row or copy data is not false.
            If Not sourceRange.IsEntireRow Or Not copyData Then

                '範囲が行全体の場合、セル分の処理は不要
                curRowIndex = srcRow.RowIndex.Value

                For Each curCell As Cell In srcRow.Elements(Of Cell)().ToArray()
                    columnIndex = GetColumnIndex(curCell.CellReference.Value)
                    If Not sourceRange.IsEntireRow AndAlso _
                            (columnIndex < sourceRange.BeginCell.ColumnIndex _
                            Or columnIndex > sourceRange.EndCell.ColumnIndex) Then
                        curCell.Remove()
                    Else
                        ' 2015-07-13
                        ' Remove the cell value and formula
                        If Not copyData Then
                            If Not curCell.CellValue Is Nothing Then
                                curCell.CellValue.Remove()

                                ' Detached rows keep their RowIndex, so the field lookup uses the
                                ' row's position on the sheet before removal.
                                fieldIndex = GetFieldIndexByCell(fields, CType(curRowIndex, Integer), CType(columnIndex, Integer))
                                If fieldIndex < 0 Then
                                    curCell.DataType = CellValues.Number
                                End If
                            End If
                            If Not curCell.CellFormula Is Nothing Then curCell.CellFormula.Remove()
                        End If
                    End If
                Next

            End If

            sourceRows.Add(srcRow)
        Next

    End Sub

    ''' <summary>
    ''' Adds height to the index of each row at or after rowIndex and rewrites each cell reference
    ''' in those rows to the new row number, keeping its column. The row elements are not reordered
    ''' in the XML, so their relative order is unchanged.
    ''' </summary>
    Private Sub MoveEndRowsDown( _
        ByRef wsPart As WorksheetPart, _
        ByVal rowIndex As UInteger, _
        ByVal height As Integer _
        )

        ' 2015-07-14
        ' Compile error was changed by following code
        Dim targetRows As Row() = ( _
            From r In wsPart.Worksheet.Descendants(Of Row)() _
            Where r.RowIndex.Value >= rowIndex _
            Order By r.RowIndex.Value Descending).ToArray()

        ' 2015-07-14
        ' Check the target row into worksheet
        Dim lastRow As Row = targetRows.FirstOrDefault()
        ' Descending order puts the highest row first, so this one check happens before anything
        ' changes: either all rows shift or the exception leaves them all untouched.
        If (lastRow Is Nothing = False) AndAlso (lastRow.RowIndex.Value + height > XLMaxRowNumber) Then
            Throw New ArgumentException(String.Concat("The row index can not be greater than ", CStr(XLMaxRowNumber), "."))
        End If

        Dim nextRowIndex As UInteger
        For Each targetRow As Row In targetRows
            ' Example: with height 3, row 10 becomes row 13 and its cell B10 becomes B13.
            nextRowIndex = CType(targetRow.RowIndex.Value + height, UInteger)
            For Each curCell As Cell In targetRow.Elements(Of Cell)()
                curCell.CellReference = New StringValue( _
                    CellIndexToAddress( _
                        nextRowIndex, _
                        GetColumnIndex(curCell.CellReference.Value)))
            Next
            targetRow.RowIndex = New UInt32Value(nextRowIndex)
        Next

    End Sub

#End Region


End Module
