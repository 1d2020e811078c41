' Keeps a worksheet's table definitions consistent when cells are copied, written or inserted. The
' copy and insert routines walk a snapshot of the sheet's tables. Tables lying wholly inside the
' source block are cloned into new table parts at each repeated destination, with workbook-wide
' unique ids. On insertion, tables covered by the inserted band are moved or stretched, and a
' partial overlap raises ArgumentException. Whenever a written or copied block touches a table's
' first row, that table's column names are validated and refreshed.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010.ExcelAc
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports XL = DocumentFormat.OpenXml.Spreadsheet

Partial Module XMLExcel
#Region "Update table definitions after copy and cell insertion"
    ''' <summary>
    ''' Attaches a deep copy of an existing table to the same worksheet under a new id and range. A
    ''' new table definition part is created and registered in the sheet's TableParts list through
    ''' its relationship id. It is then filled with the clone, whose id, name, display name,
    ''' reference and autofilter range are overwritten; every other setting, such as columns and
    ''' style, comes from the source table.
    ''' </summary>
    Private Sub AddClonedTableDefinitionPart(wsPart As WorksheetPart, tableDefPart As TableDefinitionPart, tableId As Integer, beginRowIndex As UInteger, beginColumnIndex As UInteger, endRowIndex As UInteger, endColumnIndex As UInteger)
        Dim newTable As Table
        Dim newTableDefinitionPart As TableDefinitionPart = wsPart.AddNewPart(Of TableDefinitionPart)()
        ' The worksheet refers to its tables only through these TablePart entries, which point at
        ' a part by its relationship id.
        Dim newTablePart As TablePart = New TablePart() With {.Id = wsPart.GetIdOfPart(newTableDefinitionPart)}
        Dim tableParts As TableParts = wsPart.Worksheet.GetFirstChild(Of TableParts)()
        tableParts.Append(newTablePart)
        ' Keeps the count attribute in step with the number of TablePart children just appended
        ' to.
        tableParts.Count.Value += 1
        ' CloneNode(True) copies the whole subtree, so the table columns, style settings and any
        ' autofilter come along unchanged.
        newTable = tableDefPart.Table.CloneNode(True)

        newTable.Id.Value = CUInt(tableId)
        ' Name and display name are both built from the id, so id 7 gives Table7; distinct ids
        ' therefore keep the names distinct.
        newTable.Name.Value = "Table" & tableId
        newTable.DisplayName.Value = "Table" & tableId
        newTable.Reference.Value = CellIndexToAddress(beginRowIndex, beginColumnIndex) & ":" & CellIndexToAddress(endRowIndex, endColumnIndex)
        ' Only an autofilter already present is moved; its range must follow the clone's new
        ' reference, or it would still cover the source table's cells.
        If Not newTable.AutoFilter Is Nothing Then
            newTable.AutoFilter.Reference = newTable.Reference
        End If
        newTableDefinitionPart.Table = newTable
    End Sub

    ''' <summary>
    ''' Clones every table lying wholly within the copied source block, count times, stacking the
    ''' copies one block height apart from destBeginRowIndex down. It then refreshes the column
    ''' names of each original table whose first row the pasted block covers.
    ''' </summary>
    Private Sub UpdateTablesWhenCopyRowRange(wsPart As WorksheetPart, sourceBeginRowIndex As UInteger, sourceBeginColumnIndex As UInteger, sourceEndRowIndex As UInteger, sourceEndColumnIndex As UInteger, destBeginRowIndex As UInteger, destBeginColumnIndex As UInteger, Optional count As Integer = 1)
        Dim copyRowCount As UInteger
        Dim newEndColumnIndex As UInteger
        Dim destEndRowIndex As UInteger
        ' The snapshot means the loop visits only tables that existed on entry; clones added
        ' inside the loop are not revisited or cloned again.
        For Each tableDefPart As TableDefinitionPart In wsPart.TableDefinitionParts.ToArray
            copyRowCount = sourceEndRowIndex - sourceBeginRowIndex + 1
            newEndColumnIndex = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
            ' Example: source rows 2 to 4 (copyRowCount 3) pasted twice at row 10 fill rows 10 to
            ' 15, so destEndRowIndex is 10 + 6 - 1 = 15.
            destEndRowIndex = destBeginRowIndex + copyRowCount * count - 1
            Dim tableRange As RangeStruct = XLGetRange(tableDefPart.Table.Reference.Value)
            ' Only a table entirely inside the source block is cloned; a table partly inside it
            ' stays a single table.
            If sourceBeginRowIndex <= tableRange.BeginCell.RowIndex And tableRange.EndCell.RowIndex <= sourceEndRowIndex And _
            sourceBeginColumnIndex <= tableRange.BeginCell.ColumnIndex And tableRange.EndCell.ColumnIndex <= sourceEndColumnIndex Then
                ' This starts from the highest table id in the workbook, since ids and names must
                ' differ across all sheets, and is re-read for each table, so it counts clones
                ' added by earlier iterations. The first clone gets that id + 1.
                Dim tableId As Integer = CType(wsPart.GetParentParts.First, WorkbookPart).WorksheetParts.SelectMany(Function(w) w.TableDefinitionParts).Max(Function(t) CInt(t.Table.Id.Value))
                ' Copy i is offset by the source-to-destination shift plus i whole block heights.
                ' With source rows 2 to 4, destination row 10 and a table at rows 3 to 4, copy 0
                ' lands at rows 11 to 12 and copy 1 at rows 14 to 15.
                For i As Integer = 0 To count - 1
                    tableId += 1
                    Dim beginRowIndex, endRowIndex As Integer
                    beginRowIndex = tableRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + copyRowCount * i
                    endRowIndex = tableRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + copyRowCount * i
                    AddClonedTableDefinitionPart(wsPart, tableDefPart, tableId, beginRowIndex, tableRange.BeginCell.ColumnIndex, endRowIndex, tableRange.EndCell.ColumnIndex)

                Next
            End If

            ' The table side of this test spans only the table's first row, so names are refreshed
            ' only when pasted cells reach that row. It uses the table's original range, so the
            ' clones made above are not refreshed here.
            If IsRectangleIntersecting(destBeginRowIndex, destBeginColumnIndex, destEndRowIndex, newEndColumnIndex, _
                                    tableRange.BeginCell.RowIndex, tableRange.BeginCell.ColumnIndex, tableRange.BeginCell.RowIndex, tableRange.EndCell.ColumnIndex) Then
                ValidateCellForTableColumnName(wsPart, tableDefPart.Table)
                RefreshTableColumnName(wsPart, tableDefPart.Table)
            End If
        Next tableDefPart

    End Sub



    ''' <summary>
    ''' Column counterpart of the row copy. Copies of each table lying wholly inside the source
    ''' block are laid side by side to the right, one block width apart. Tables whose first row the
    ''' pasted block reaches get their column names refreshed.
    ''' </summary>
    Private Sub UpdateTablesWhenCopyColumnRange(wsPart As WorksheetPart, sourceBeginRowIndex As UInteger, sourceBeginColumnIndex As UInteger, sourceEndRowIndex As UInteger, sourceEndColumnIndex As UInteger, destBeginRowIndex As UInteger, destBeginColumnIndex As UInteger, Optional count As Integer = 1)
        Dim copyColumnCount As UInteger
        Dim newEndRowIndex As UInteger
        Dim destEndColumnIndex As UInteger
        For Each tableDefPart As TableDefinitionPart In wsPart.TableDefinitionParts.ToArray
            copyColumnCount = sourceEndColumnIndex - sourceBeginColumnIndex + 1
            newEndRowIndex = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
            ' Example: source columns B to C (width 2) pasted three times at column F fill F to K,
            ' so destEndColumnIndex is 6 + 6 - 1 = 11.
            destEndColumnIndex = destBeginColumnIndex + copyColumnCount * count - 1
            Dim tableRange As RangeStruct = XLGetRange(tableDefPart.Table.Reference.Value)
            If sourceBeginRowIndex <= tableRange.BeginCell.RowIndex And tableRange.EndCell.RowIndex <= sourceEndRowIndex And _
           sourceBeginColumnIndex <= tableRange.BeginCell.ColumnIndex And tableRange.EndCell.ColumnIndex <= sourceEndColumnIndex Then
                ' Max never meets an empty sequence here, since the table being cloned is itself
                ' part of it.
                Dim tableId As Integer = CType(wsPart.GetParentParts.First, WorkbookPart).WorksheetParts.SelectMany(Function(w) w.TableDefinitionParts).Max(Function(t) CInt(t.Table.Id.Value))
                For i As Integer = 0 To count - 1
                    tableId += 1
                    Dim beginColumnIndex, endColumnIndex As Integer
                    ' Example: with source columns B to E (width 4), destination column H and a
                    ' table in C to D, copy 0 spans columns 9 to 10 and copy 1 spans 13 to 14.
                    beginColumnIndex = tableRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + copyColumnCount * i
                    endColumnIndex = tableRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + copyColumnCount * i
                    AddClonedTableDefinitionPart(wsPart, tableDefPart, tableId, tableRange.BeginCell.RowIndex, beginColumnIndex, tableRange.EndCell.RowIndex, endColumnIndex)

                Next
            End If

            ' As with rows, only the table's first row is tested against the pasted block.
            If IsRectangleIntersecting(destBeginRowIndex, destBeginColumnIndex, newEndRowIndex, destEndColumnIndex, _
                                    tableRange.BeginCell.RowIndex, tableRange.BeginCell.ColumnIndex, tableRange.BeginCell.RowIndex, tableRange.EndCell.ColumnIndex) Then
                ValidateCellForTableColumnName(wsPart, tableDefPart.Table)
                RefreshTableColumnName(wsPart, tableDefPart.Table)
            End If

        Next tableDefPart
    End Sub

    ''' <summary>
    ''' Revalidates and refreshes the column names of each table whose first row overlaps the
    ''' written rectangle; tables touched only below their first row are left alone.
    ''' </summary>
    Private Sub UpdateTablesWhenPutCellValue(wsPart As WorksheetPart, beginRowIndex As UInteger, beginColumnIndex As UInteger, endRowIndex As UInteger, endColumnIndex As UInteger)

        For Each tableDefPart As TableDefinitionPart In wsPart.TableDefinitionParts.ToArray

            Dim tableRange As RangeStruct = XLGetRange(tableDefPart.Table.Reference.Value)
            If IsRectangleIntersecting(beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, _
                    tableRange.BeginCell.RowIndex, tableRange.BeginCell.ColumnIndex, tableRange.BeginCell.RowIndex, tableRange.EndCell.ColumnIndex) Then
                ValidateCellForTableColumnName(wsPart, tableDefPart.Table)
                RefreshTableColumnName(wsPart, tableDefPart.Table)
            End If

        Next

    End Sub


    ''' <summary>
    ''' Passing the whole sheet as the written rectangle makes every table's first row overlap it,
    ''' so all tables on the sheet get their names refreshed.
    ''' </summary>
    Friend Sub XLUpdateTableColumnNames(wsPart As WorksheetPart)
        UpdateTablesWhenPutCellValue(wsPart, 1, 1, XLMaxRowNumber, XLMaxColumnNumber)
    End Sub

    ''' <summary>
    ''' Adjusts tables for a block of rows inserted at destBeginRowIndex, copyRowCount times count
    ''' rows tall and as wide as the source. Tables whose columns all fall within the inserted
    ''' columns are first cloned when wholly inside the source. They are then moved down if they
    ''' start at or below the insertion row, or stretched if it falls inside them. Partly covered
    ''' tables throw.
    ''' </summary>
    Private Sub UpdateTablesWhenInsertRangeByRow(wsPart As WorksheetPart, sourceBeginRowIndex As UInteger, sourceBeginColumnIndex As UInteger, sourceEndRowIndex As UInteger, sourceEndColumnIndex As UInteger, destBeginRowIndex As UInteger, destBeginColumnIndex As UInteger, Optional count As Integer = 1, Optional copy As Boolean = False)
        Dim copyRowCount As UInteger
        Dim newEndColumnIndex As UInteger

        For Each tableDefPart As TableDefinitionPart In wsPart.TableDefinitionParts.ToArray
            copyRowCount = sourceEndRowIndex - sourceBeginRowIndex + 1
            newEndColumnIndex = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex
            Dim table As Table = tableDefPart.Table
            Dim tableRange As RangeStruct = XLGetRange(tableDefPart.Table.Reference.Value)
            Dim newtableRange As RangeStruct = tableRange.Clone

            ' The inserted columns must span every column of the table for it to move or grow as a
            ' whole.
            If destBeginColumnIndex <= tableRange.BeginCell.ColumnIndex And tableRange.EndCell.ColumnIndex <= newEndColumnIndex Then
                If sourceBeginRowIndex <= tableRange.BeginCell.RowIndex And tableRange.EndCell.RowIndex <= sourceEndRowIndex And _
                sourceBeginColumnIndex <= tableRange.BeginCell.ColumnIndex And tableRange.EndCell.ColumnIndex <= sourceEndColumnIndex Then
                    ' Clones are placed from the table's range before this insertion, offset from
                    ' the source to the destination.
                    Dim tableId As Integer = CType(wsPart.GetParentParts.First, WorkbookPart).WorksheetParts.SelectMany(Function(w) w.TableDefinitionParts).Max(Function(t) CInt(t.Table.Id.Value))
                    For i As Integer = 0 To count - 1
                        tableId += 1
                        Dim beginRowIndex, endRowIndex As Integer
                        beginRowIndex = tableRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + copyRowCount * i
                        endRowIndex = tableRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex + copyRowCount * i
                        AddClonedTableDefinitionPart(wsPart, tableDefPart, tableId, beginRowIndex, tableRange.BeginCell.ColumnIndex, endRowIndex, tableRange.EndCell.ColumnIndex)

                    Next
                End If

                ' Example: a table at rows 5 to 7 with three rows inserted once at row 5 moves by
                ' 3, giving rows 8 to 10.
                If destBeginRowIndex <= tableRange.BeginCell.RowIndex Then
                    newtableRange.BeginCell.RowIndex = tableRange.BeginCell.RowIndex + copyRowCount * count
                    newtableRange.EndCell.RowIndex = tableRange.EndCell.RowIndex + copyRowCount * count
                    table.Reference.Value = XLRangeToString(newtableRange)
                ElseIf tableRange.BeginCell.RowIndex < destBeginRowIndex And destBeginRowIndex <= tableRange.EndCell.RowIndex Then
                    newtableRange.EndCell.RowIndex = tableRange.EndCell.RowIndex + copyRowCount * count
                    table.Reference.Value = XLRangeToString(newtableRange)
                End If

            ElseIf destBeginRowIndex <= tableRange.EndCell.RowIndex AndAlso _
            (destBeginColumnIndex <= tableRange.EndCell.ColumnIndex And tableRange.BeginCell.ColumnIndex <= newEndColumnIndex) Then
                ' This fires when the destination columns cover some of the table's columns
                ' without spanning all of them, and the inserted block begins at or above the
                ' table's last row. Shifting only some of the table's columns would split it.
                Throw New ArgumentException("Unable to shift cells in a table.")
            End If

            ' Runs for every table, including unchanged ones, so an existing filter range ends up
            ' equal to the table reference; a filter without a reference is left alone.
            If Not table.AutoFilter Is Nothing AndAlso Not table.AutoFilter.Reference Is Nothing Then
                table.AutoFilter.Reference = table.Reference
            End If

        Next tableDefPart
    End Sub

    ''' <summary>
    ''' Adjusts tables for a block of columns inserted at destBeginColumnIndex, copyColumnCount
    ''' times count columns wide and as tall as the source. Tables whose rows all fall within the
    ''' inserted rows are cloned when wholly inside the source. They are then shifted right when
    ''' they start at or after the insertion column, or widened with new blank table columns when it
    ''' falls inside them.
    ''' </summary>
    Private Sub UpdateTablesWhenInsertRangeByColumn(wsPart As WorksheetPart, sourceBeginRowIndex As UInteger, sourceBeginColumnIndex As UInteger, sourceEndRowIndex As UInteger, sourceEndColumnIndex As UInteger, destBeginRowIndex As UInteger, destBeginColumnIndex As UInteger, Optional count As Integer = 1, Optional copy As Boolean = False)
        Dim copyColumnCount As UInteger
        Dim newEndRowIndex As UInteger
        Dim destEndColumnIndex As UInteger

        For Each tableDefPart As TableDefinitionPart In wsPart.TableDefinitionParts.ToArray
            copyColumnCount = sourceEndColumnIndex - sourceBeginColumnIndex + 1
            newEndRowIndex = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex
            destEndColumnIndex = destBeginColumnIndex + copyColumnCount * count - 1
            Dim table As Table = tableDefPart.Table
            Dim tableRange As RangeStruct = XLGetRange(tableDefPart.Table.Reference.Value)
            Dim newtableRange As RangeStruct = tableRange.Clone

            ' The inserted rows must span every row of the table for it to move or grow as a
            ' whole.
            If destBeginRowIndex <= tableRange.BeginCell.RowIndex And tableRange.EndCell.RowIndex <= newEndRowIndex Then
                If sourceBeginRowIndex <= tableRange.BeginCell.RowIndex And tableRange.EndCell.RowIndex <= sourceEndRowIndex And _
                sourceBeginColumnIndex <= tableRange.BeginCell.ColumnIndex And tableRange.EndCell.ColumnIndex <= sourceEndColumnIndex Then
                    Dim tableId As Integer = CType(wsPart.GetParentParts.First, WorkbookPart).WorksheetParts.SelectMany(Function(w) w.TableDefinitionParts).Max(Function(t) CInt(t.Table.Id.Value))
                    For i As Integer = 0 To count - 1
                        tableId += 1
                        Dim beginColumnIndex, endColumnIndex As Integer
                        beginColumnIndex = tableRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + copyColumnCount * i
                        endColumnIndex = tableRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + copyColumnCount * i
                        AddClonedTableDefinitionPart(wsPart, tableDefPart, tableId, tableRange.BeginCell.RowIndex, beginColumnIndex, tableRange.EndCell.RowIndex, endColumnIndex)

                    Next
                End If
                ' Example: a table in C to F with two columns inserted once at C shifts to E to H.
                If destBeginColumnIndex <= tableRange.BeginCell.ColumnIndex Then
                    newtableRange.BeginCell.ColumnIndex = tableRange.BeginCell.ColumnIndex + copyColumnCount * count
                    newtableRange.EndCell.ColumnIndex = tableRange.EndCell.ColumnIndex + copyColumnCount * count
                    table.Reference.Value = XLRangeToString(newtableRange)

                ElseIf tableRange.BeginCell.ColumnIndex < destBeginColumnIndex And destBeginColumnIndex <= tableRange.EndCell.ColumnIndex Then
                    Dim i, nextColumnId As Integer
                    nextColumnId = 1
                    ' Positions here are 1-based within the table. Example: table in C:F with 2
                    ' columns inserted at E gives firstNewColumnPosition 3 and
                    ' lastNewColumnPosition 4, so the new columns take ids 3 and 4, and the old
                    ' third and fourth columns become 5 and 6.
                    Dim firstNewColumnPosition As Integer = destBeginColumnIndex - tableRange.BeginCell.ColumnIndex + 1
                    Dim lastNewColumnPosition As Integer = destEndColumnIndex - tableRange.BeginCell.ColumnIndex + 1
                    ' Iterates a snapshot because new columns are inserted into the list during
                    ' the loop. Ids are rewritten to run 1, 2, 3 in order. When the running id
                    ' reaches the first new position, the new columns go in before the existing
                    ' column there, taking its data format id and an empty name.
                    For Each tableColumn As TableColumn In table.TableColumns.ToArray
                        If nextColumnId = firstNewColumnPosition Then
                            For i = firstNewColumnPosition To lastNewColumnPosition
                                Dim newTableColumn = New TableColumn()
                                newTableColumn.Id = New UInt32Value(CUInt(nextColumnId))
                                newTableColumn.Name = New StringValue("")
                                newTableColumn.DataFormatId = tableColumn.DataFormatId
                                table.TableColumns.InsertBefore(newTableColumn, tableColumn)
                                nextColumnId = nextColumnId + 1
                            Next
                        End If
                        tableColumn.Id.Value = CUInt(nextColumnId)
                        nextColumnId = nextColumnId + 1
                    Next
                    ' Count grows by exactly the number of entries inserted above.
                    table.TableColumns.Count.Value = table.TableColumns.Count.Value + copyColumnCount * count
                    newtableRange.EndCell.ColumnIndex = tableRange.EndCell.ColumnIndex + copyColumnCount * count
                    table.Reference.Value = XLRangeToString(newtableRange)
                    ' The new columns start with empty names, so names are validated and refreshed
                    ' over the widened range right away.
                    ValidateCellForTableColumnName(wsPart, table)
                    RefreshTableColumnName(wsPart, table)
                End If

            ElseIf destBeginColumnIndex <= tableRange.EndCell.ColumnIndex AndAlso _
            (destBeginRowIndex <= tableRange.EndCell.RowIndex And tableRange.BeginCell.RowIndex <= newEndRowIndex) Then
                ' This fires when the destination rows cover some of the table's rows without
                ' spanning all of them, and the inserted block begins at or before its last column.
                Throw New ArgumentException("Unable to shift cells in a table.")
            End If

            ' Same filter sync as the row insertion, applied to every table after any move, growth
            ' or cloning.
            If Not table.AutoFilter Is Nothing AndAlso Not table.AutoFilter.Reference Is Nothing Then
                table.AutoFilter.Reference = table.Reference
            End If

        Next tableDefPart
    End Sub


#End Region
End Module
