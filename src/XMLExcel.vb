' Spreadsheet helpers built on the Open XML SDK: they convert between A1-style addresses and row
' and column numbers, parse and format range strings, find sheets and column definitions, and
' delete rows, columns or cell blocks while shifting what follows. Each delete routine runs in a
' fixed order: it adjusts images and tables while the old positions still hold, removes the
' content, renumbers the surviving rows and cells, and then rewrites formulas, merged cells,
' references and page breaks. The address helpers rebuild every CellReference string that gets
' moved. XLGetRange fills a RangeStruct in which a zero index marks a missing part, and
' XLRangeToString writes such a range back as "#REF!".
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Friend Module XMLExcel

    ''' <summary>
    ''' Used as the last column when an operation covers whole rows, and as the maximum that a
    ''' whole-row range reaches.
    ''' </summary>
    Public Const XLMaxColumnNumber As UInteger = 16384
    ''' <summary>
    ''' Used as the last row when an operation covers whole columns, and as the maximum that a
    ''' whole-column range reaches.
    ''' </summary>
    Public Const XLMaxRowNumber As UInteger = 1048575
    Public Const XLErrorReference As String = "#REF!"

    ''' <summary>
    ''' A point is 1/72 inch, so pixels are scaled by 72 over the dots per inch; for example, 96
    ''' pixels at 96 dpi give 72 points.
    ''' </summary>
    Private Function PixelsToPoints(ByVal pixels As Integer, ByVal resolution As Single) As Double
        Return pixels * (72.0F / resolution)
    End Function

    Private Function PointsToPixels(ByVal points As Double, ByVal resolution As Single) As Integer
        ' CInt rounds to the nearest whole pixel rather than truncating.
        Return CInt(points * (resolution / 72.0F))
    End Function

    ''' <summary>
    ''' An inch is 914400 EMU, so 96 pixels at 96 dpi give 914400.
    ''' </summary>
    Private Function PixelsToEmu(ByVal pixels As Integer, ByVal resolution As Single) As Long
        Return CLng(pixels * (914400.0F / resolution))
    End Function

    Private Function PointsToEmu(ByVal points As Double) As Long
        ' One point is 12700 EMU, which matches 914400 EMU per inch divided by 72 points per inch.
        Return CLng(points * 12700.0R)
    End Function

    Private Function EmuToPoints(ByVal emus As Long) As Double
        Return emus / 12700.0R
    End Function

    ''' <summary>
    ''' Get row index from cell name.
    ''' </summary>
    ''' <param name="cellName">The cell name.</param>
    ''' <returns>The row index.</returns>
    Friend Function GetRowIndex(ByVal cellName As String) As UInteger
        Dim r As New Regex("\d+")
        Dim m As Match

        ' Takes the first run of digits, so "$AB$12" gives 12, and a name with no digits gives 0,
        ' which XLGetRange reads as "no row given".
        m = r.Match(cellName)
        If m.Length > 0 Then
            Return UInteger.Parse(m.Value)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Leading "$" signs and row digits are ignored, so "$AB$3" gives 28, and a string without
    ''' letters gives 0.
    ''' </summary>
    Friend Function GetColumnIndex(ByVal cellName As String) As UInteger
        'Pass "Z" or "Z1", return 26.
        Return ColumnNameToNumber(GetColumnName(cellName))
    End Function

    ''' <summary>
    ''' Get col name from cell name.
    ''' </summary>
    ''' <param name="cellName">The cell name.</param>
    ''' <returns>The col name.</returns>
    Friend Function GetColumnName(ByVal cellName As String) As String
        Dim r As New Regex("[A-Za-z]+")
        Dim m As Match

        ' Only the first run of letters is returned, so an absolute reference such as "$AB$12"
        ' yields "AB"; with no letters the result is an empty string.
        m = r.Match(cellName)
        Return m.Value
    End Function

    ''' <summary>
    ''' Convert a col number to col name.
    ''' </summary>
    ''' <param name="columnNumber">The col number.</param>
    ''' <returns>The col name.</returns>
    Friend Function ColumnNumberToName(ByVal columnNumber As Integer) As String
        Dim columnName As String = String.Empty
        Dim remainder As Integer
        Dim remainingNumber As Integer = columnNumber
        Do While remainingNumber > 0
            ' Column names use bijective base 26: 1 to 26 is A to Z, and there is no zero digit.
            ' For example, 28 gives remainder 1 ("B"), then 1 gives remainder 0 ("A"), so the
            ' result is "AB". Zero or a negative number gives an empty string.
            remainder = (remainingNumber - 1) Mod 26
            columnName = Chr(65 + remainder) & columnName
            ' Int drops the leftover fraction: (n - remainder) always equals 26 times ((n - 1) \
            ' 26) plus 1, so 28 gives Int(27 / 26), which is 1.
            remainingNumber = CInt(Int((remainingNumber - remainder) / 26))
        Loop
        Return columnName
    End Function

    ''' <summary>
    ''' Convert a col name to col number.
    ''' </summary>
    ''' <param name="columnName">The col name.</param>
    ''' <returns>The col number.</returns>
    Friend Function ColumnNameToNumber(ByVal columnName As String) As UInteger
        Dim columnNumber As UInteger = 0
        ' Upper-casing lets "ab" and "AB" map to the same number.
        columnName = columnName.ToUpper()

        For i As Short = 1 To CShort(columnName.Length)
            ' Horner's rule with A as 1 and Z as 26: for "AB" the loop gives 1 and then 1*26 + 2 =
            ' 28; an empty name skips the loop and returns 0.
            columnNumber = CType(Asc(columnName.Substring(i - 1, 1)) - 64 + columnNumber * 26L, UInteger)
        Next

        Return columnNumber
    End Function

    ''' <summary>
    ''' Add two cell index to get the cell address.
    ''' </summary>
    ''' <param name="rowIndex">The row index.</param>
    ''' <param name="columnIndex">The column index.</param>
    ''' <returns>The cell address.</returns>
    Friend Function CellIndexToAddress(ByVal rowIndex As UInteger, ByVal columnIndex As UInteger) As String
        ' Row 3 and column 28 give "AB3"; column 0 yields no letters, so only the row digits
        ' remain.
        Return (ColumnNumberToName(CInt(columnIndex)) & rowIndex.ToString())
    End Function

    ''' <summary>
    ''' Compare col name.
    ''' </summary>
    Friend Function CompareColumn(ByVal column1 As String, ByVal column2 As String) As Integer
        ' A longer name is always a later column, so length decides first; "Z" against "AA"
        ' returns -1 even though "Z" sorts later alphabetically.
        If column1.Length > column2.Length Then
            Return 1
        End If

        If column1.Length < column2.Length Then
            Return -1
        End If

        ' Names of equal length order alphabetically exactly as they order by number, so a
        ' case-insensitive string compare is enough.
        Return String.Compare(column1, column2, True)
    End Function

    Friend Function XLGetColumn(ByVal worksheetPart As WorksheetPart, ByVal columnIndex As UInteger) As Column
        ' A Column element covers the inclusive span Min to Max, so one element can describe
        ' several columns; the first element whose span holds the index is returned.
        Dim columns As IEnumerable(Of Column) = worksheetPart.Worksheet.Descendants(Of Column)().Where(Function(c)
                                                                                                            Return ((c.Min.Value <= columnIndex) AndAlso (columnIndex <= c.Max.Value))
                                                                                                        End Function)

        If columns.Count > 0 Then
            Return columns.FirstOrDefault()
        End If
        Return Nothing
    End Function

    Friend Function GetSheetName(ByVal wbPart As WorkbookPart, ByVal wsPart As WorksheetPart) As String
        ' The worksheet part is related to the workbook by a relationship id, and the matching
        ' Sheet element carries that same id, which links the part to its name.
        Dim relationshipId As String = wbPart.GetIdOfPart(wsPart)
        If relationshipId IsNot Nothing Then
            Dim theSheet As Sheet = wbPart.Workbook.Descendants(Of Sheet)().Where(Function(s) s.Id = relationshipId).FirstOrDefault()
            If theSheet IsNot Nothing AndAlso theSheet.Name IsNot Nothing Then
                Return theSheet.Name.Value
            End If
        End If

        Return Nothing
    End Function

    Friend Function GetSheetId(ByVal wbPart As WorkbookPart, ByVal wsPart As WorksheetPart) As Integer
        ' Uses the same id lookup as GetSheetName, but returns the sheet's numeric SheetId, with
        ' -1 when no Sheet matches.
        Dim relationshipId As String = wbPart.GetIdOfPart(wsPart)
        If relationshipId IsNot Nothing Then
            Dim theSheet As Sheet = wbPart.Workbook.Descendants(Of Sheet)().Where(Function(s) s.Id = relationshipId).FirstOrDefault()
            If theSheet IsNot Nothing AndAlso theSheet.SheetId IsNot Nothing Then
                Return CInt(theSheet.SheetId.Value)
            End If
        End If

        Return -1
    End Function

    Friend Function XLGetWorksheetPart(ByVal document As SpreadsheetDocument, ByVal sheetName As String) As WorksheetPart
        ' Matches the display name and follows the first match's relationship id to its part;
        ' without a match the result is Nothing.
        Dim sheets As IEnumerable(Of Sheet) = document.WorkbookPart.Workbook.Descendants(Of Sheet)().Where(Function(s) s.Name = sheetName)

        If sheets.Count() > 0 Then
            Dim relationshipId As String = sheets.First().Id.Value
            Return CType(document.WorkbookPart.GetPartById(relationshipId), WorksheetPart)
        End If
        Return Nothing
    End Function

    Private Function IsRectangleIntersecting(ByVal beginX1 As UInteger, ByVal beginY1 As UInteger, ByVal endX1 As UInteger, ByVal endY1 As UInteger,
                                             ByVal beginX2 As UInteger, ByVal beginY2 As UInteger, ByVal endX2 As UInteger, ByVal endY2 As UInteger) As Boolean
        ' Both rectangles are inclusive. The overlap is the larger of the two begins and the
        ' smaller of the two ends, so edges that touch count: (1,1)-(3,3) and (3,3)-(5,5) overlap
        ' at the single cell (3,3).
        Dim overlapBeginX, overlapBeginY, overlapEndX, overlapEndY As UInteger

        overlapBeginX = System.Math.Max(beginX1, beginX2)
        overlapBeginY = System.Math.Max(beginY1, beginY2)
        overlapEndX = System.Math.Min(endX1, endX2)
        overlapEndY = System.Math.Min(endY1, endY2)

        If (overlapBeginX > overlapEndX Or overlapBeginY > overlapEndY) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Parse a range string such as "Sheet1!$A$1:B2".
    ''' </summary>
    ''' <param name="rangeString">The range string.</param>
    ''' <returns>The parsed range.</returns>
    Public Function XLGetRange(ByVal rangeString As String) As RangeStruct
        Dim m As Match
        Dim range As RangeStruct
        ' Optional sheet before "!", then optional letters and optional digits, each with an
        ' optional "$", and an optional ":"-separated second part; since every part is optional,
        ' text that does not parse still matches with empty groups.
        Dim r As New Regex("^((?<sheet>[^\[\]*?/\\]+)!)?(?<col1>(\$?[a-zA-Z]+)?)(?<row1>\$?\d*)(\s*:\s*(?<col2>(\$?[a-zA-Z]+)?)(?<row2>\$?\d*))?")

        m = r.Match(rangeString)
        range.SheetName = m.Groups("sheet").Value
        ' A missing row or column reads as 0 here, and the zero is what the entire-row and
        ' entire-column tests below rely on.
        range.BeginCell.RowIndex = CInt(GetRowIndex(m.Groups("row1").Value))
        range.BeginCell.ColumnIndex = CInt(GetColumnIndex(m.Groups("col1").Value))
        If InStr(m.Groups("row1").Value, "$") > 0 Then
            range.BeginCell.IsAbsoluteRow = True
        Else
            range.BeginCell.IsAbsoluteRow = False
        End If
        If InStr(m.Groups("col1").Value, "$") > 0 Then
            range.BeginCell.IsAbsoluteColumn = True
        Else
            range.BeginCell.IsAbsoluteColumn = False
        End If

        range.IsEntireRow = False
        range.IsEntireColumn = False
        ' A letter-only begin such as "A:C" marks whole columns, and a digit-only begin such as
        ' "3:5" marks whole rows; if both are missing, neither flag is set and the indices stay 0.
        If range.BeginCell.RowIndex = 0 And range.BeginCell.ColumnIndex > 0 Then
            range.IsEntireColumn = True
        End If
        If range.BeginCell.RowIndex > 0 And range.BeginCell.ColumnIndex = 0 Then
            range.IsEntireRow = True
        End If

        ' Without an end part, the range is the single begin cell, so "B7" gives a 1-by-1 range.
        If m.Groups("row2").Value = "" And m.Groups("col2").Value = "" Then
            range.HasEndCell = False
            range.EndCell.RowIndex = range.BeginCell.RowIndex
            range.EndCell.ColumnIndex = range.BeginCell.ColumnIndex
            range.EndCell.IsAbsoluteRow = range.BeginCell.IsAbsoluteRow
            range.EndCell.IsAbsoluteColumn = range.BeginCell.IsAbsoluteColumn
            range.Height = 1
            range.Width = 1
        Else
            range.HasEndCell = True
            range.EndCell.RowIndex = CInt(GetRowIndex(m.Groups("row2").Value))
            range.EndCell.ColumnIndex = CInt(GetColumnIndex(m.Groups("col2").Value))
            ' Height is skipped for whole columns, whose row indices are still 0 here, and width
            ' is skipped for whole rows for the same reason.
            If Not range.IsEntireColumn Then
                range.Height = range.EndCell.RowIndex - range.BeginCell.RowIndex + 1
            End If
            If Not range.IsEntireRow Then
                range.Width = range.EndCell.ColumnIndex - range.BeginCell.ColumnIndex + 1
            End If
            If InStr(m.Groups("row2").Value, "$") > 0 Then
                range.EndCell.IsAbsoluteRow = True
            Else
                range.EndCell.IsAbsoluteRow = False
            End If
            If InStr(m.Groups("col2").Value, "$") > 0 Then
                range.EndCell.IsAbsoluteColumn = True
            Else
                range.EndCell.IsAbsoluteColumn = False
            End If
        End If

        ' Whole rows are widened to span every column, and whole columns to span every row, so
        ' that later code sees real bounds; "3:5" becomes columns 1 to XLMaxColumnNumber.
        If range.IsEntireRow Then
            range.BeginCell.ColumnIndex = 1
            range.EndCell.ColumnIndex = XLMaxColumnNumber
        End If
        If range.IsEntireColumn Then
            range.BeginCell.RowIndex = 1
            range.EndCell.RowIndex = XLMaxRowNumber
        End If

        Return range
    End Function

    ''' <summary>
    ''' Convert a range to its string form.
    ''' </summary>
    ''' <param name="range">The range.</param>
    ''' <returns>The range string.</returns>
    Friend Function XLRangeToString(ByVal range As RangeStruct) As String
        ' A zero index comes from a reference that did not parse, and is written as the error
        ' token with the sheet prefix kept.
        If range.BeginCell.RowIndex <= 0 Or range.BeginCell.ColumnIndex <= 0 Then
            Return IIf(range.SheetName = "", "", range.SheetName + "!") + XLErrorReference
        End If

        If Not range.HasEndCell Then
            Return IIf(range.SheetName = "", "", range.SheetName + "!") + IIf(range.BeginCell.IsAbsoluteColumn, "$", "") + ColumnNumberToName(range.BeginCell.ColumnIndex) + IIf(range.BeginCell.IsAbsoluteRow, "$", "") + range.BeginCell.RowIndex.ToString()
        End If

        ' Whole-row and whole-column ranges are written back in their short forms, "3:5" and
        ' "A:C"; their filled-in bounds from XLGetRange are left out.
        If range.IsEntireRow Then
            Return IIf(range.SheetName = "", "", range.SheetName + "!") + IIf(range.BeginCell.IsAbsoluteRow, "$", "") + range.BeginCell.RowIndex.ToString() + ":" + IIf(range.EndCell.IsAbsoluteRow, "$", "") + range.EndCell.RowIndex.ToString()
        End If

        If range.IsEntireColumn Then
            Return IIf(range.SheetName = "", "", range.SheetName + "!") + IIf(range.BeginCell.IsAbsoluteColumn, "$", "") + ColumnNumberToName(range.BeginCell.ColumnIndex) + ":" + IIf(range.EndCell.IsAbsoluteColumn, "$", "") + ColumnNumberToName(range.EndCell.ColumnIndex)
        End If

        ' The full form restores every "$" marker, so a range parsed from "Sheet1!$A$1:B2" is
        ' written back as the same text.
        Return IIf(range.SheetName = "", "", range.SheetName + "!") + IIf(range.BeginCell.IsAbsoluteColumn, "$", "") + ColumnNumberToName(range.BeginCell.ColumnIndex) + IIf(range.BeginCell.IsAbsoluteRow, "$", "") + range.BeginCell.RowIndex.ToString() + ":" + IIf(range.EndCell.IsAbsoluteColumn, "$", "") + ColumnNumberToName(range.EndCell.ColumnIndex) + IIf(range.EndCell.IsAbsoluteRow, "$", "") + range.EndCell.RowIndex.ToString()
    End Function

    ''' <summary>
    ''' Delete whole rows and shift the rows below up.
    ''' </summary>
    Friend Sub XLDeleteRows(ByRef wsPart As WorksheetPart, ByVal beginRowIndex As UInteger, ByVal endRowIndex As UInteger)
        ' Invalid bounds return silently here, while XLDeleteRangeByRow throws for the same case.
        If beginRowIndex > endRowIndex Or beginRowIndex <= 0 Then
            Return
        End If

        ' Images and tables are adjusted before any rows are removed, while the old row numbers
        ' still hold; the image helper takes begin row, end row, begin column and end column, and
        ' the table helper takes begin row, begin column, end row and end column.
        UpdateImagesWhenDeleteRangeByRow(wsPart, beginRowIndex, endRowIndex, 1, XLMaxColumnNumber)
        UpdateTablesWhenDeleteRangeByRow(wsPart, beginRowIndex, 1, endRowIndex, XLMaxColumnNumber)
        RemoveRows(wsPart, beginRowIndex, endRowIndex)

        Dim currentRow As Row
        Dim newRowIndex As UInteger
        Dim currentCell As Cell
        Dim cellReference As String

        ' Once the deleted rows are gone, every row at or past the begin index lies below the
        ' block and moves up by the count of deleted rows; deleting rows 2 to 4 turns row 7 into
        ' row 4.
        For Each currentRow In wsPart.Worksheet.Descendants(Of Row)().Where(Function(r) r.RowIndex.Value >= beginRowIndex)
            newRowIndex = CUInt(currentRow.RowIndex.Value - (endRowIndex - beginRowIndex + 1))
            For Each currentCell In currentRow.Elements(Of Cell)()
                cellReference = currentCell.CellReference.Value
                ' The column part of a reference holds only letters, so the row number text
                ' appears once, and Replace changes just the row: "C7" becomes "C4".
                currentCell.CellReference = New StringValue(cellReference.Replace(currentRow.RowIndex.Value.ToString(), newRowIndex.ToString()))
            Next
            currentRow.RowIndex = New UInt32Value(newRowIndex)
        Next

        ' Formulas, merged cells, references and row breaks are updated only after the cells have
        ' been renumbered.
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.DeleteRange, beginRowIndex, 1, endRowIndex, XLMaxColumnNumber, ShiftDirectionValues.ByRow)
        UpdateMergeCellsWhenDeleteRows(wsPart, beginRowIndex, endRowIndex)
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.DeleteRange, beginRowIndex, 1, endRowIndex, XLMaxColumnNumber, ShiftDirectionValues.ByRow)
        UpdateRowBreaksWhenDeleteRows(wsPart, beginRowIndex, endRowIndex)
    End Sub

    ''' <summary>
    ''' Delete a block of cells and shift the cells below up.
    ''' </summary>
    Friend Sub XLDeleteRangeByRow(ByRef wsPart As WorksheetPart, ByVal beginRowIndex As UInteger, ByVal beginColumnIndex As UInteger, ByVal endRowIndex As UInteger, ByVal endColumnIndex As UInteger)
        If beginRowIndex > endRowIndex Or beginRowIndex <= 0 Or beginColumnIndex > endColumnIndex Or beginColumnIndex <= 0 Then
            Throw New ArgumentException("Invaild range.")
        End If

        ' The block is deleted first, and every row below it then moves up by this count, but only
        ' inside the block's columns; cells outside those columns stay where they are.
        Dim rowCount As UInteger = CUInt(endRowIndex - beginRowIndex + 1)

        UpdateImagesWhenDeleteRangeByRow(wsPart, beginRowIndex, endRowIndex, beginColumnIndex, endColumnIndex)
        UpdateTablesWhenDeleteRangeByRow(wsPart, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
        RemoveRange(wsPart, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)

        ' The list of rows is copied first because target rows may be created inside the loop,
        ' which changes the sheet's rows while they are being walked.
        Dim sourceRows As Row() = wsPart.Worksheet.Descendants(Of Row)().Where(Function(r) r.RowIndex.Value > endRowIndex).ToArray()

        For Each sourceRow As Row In sourceRows
            Dim newRowIndex As UInteger = sourceRow.RowIndex.Value - rowCount
            ' When rows are in ascending order, each target row has already lost its block cells,
            ' either to RemoveRange or by moving them up on an earlier pass, so the columns being
            ' filled are empty.
            Dim targetRow As Row = wsPart.Worksheet.Descendants(Of Row)().Where(Function(r) r.RowIndex.Value = newRowIndex).FirstOrDefault()

            If targetRow Is Nothing Then
                ' A new row is placed before the first row with a higher index, which keeps the
                ' rows in ascending order.
                Dim nextRow As Row = wsPart.Worksheet.Descendants(Of Row)().Where(Function(r) r.RowIndex.Value > newRowIndex).FirstOrDefault()
                targetRow = New Row()
                targetRow.RowIndex = New UInt32Value(newRowIndex)
                wsPart.Worksheet.GetFirstChild(Of SheetData)().InsertBefore(targetRow, nextRow)
            End If

            ' Moved cells go before the first cell right of the block, and they are sorted by
            ' column, so the target row's cells stay in column order.
            Dim nextCell As Cell = targetRow.Elements(Of Cell)().Where(Function(c) GetColumnIndex(c.CellReference.Value) > endColumnIndex).FirstOrDefault()
            Dim movedCells As Cell() = sourceRow.Elements(Of Cell)().Where(Function(c) GetColumnIndex(c.CellReference.Value) >= beginColumnIndex AndAlso GetColumnIndex(c.CellReference.Value) <= endColumnIndex).OrderBy(Function(c) GetColumnIndex(c.CellReference.Value)).ToArray()

            For Each movedCell As Cell In movedCells
                movedCell.Remove()
                targetRow.InsertBefore(movedCell, nextCell)
                ' The old reference is read after the move only to get its column; deleting B2:C3
                ' moves B5 to "B3" and leaves D5 in place.
                movedCell.CellReference = New StringValue(CellIndexToAddress(newRowIndex, GetColumnIndex(movedCell.CellReference.Value)))
            Next
        Next

        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.DeleteRange, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, ShiftDirectionValues.ByRow)
        UpdateMergeCellsWhenDeleteRangeByRow(wsPart, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.DeleteRange, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, ShiftDirectionValues.ByRow)
    End Sub

    ''' <summary>
    ''' Delete whole columns and shift the columns on the right to the left.
    ''' </summary>
    Friend Sub XLDeleteColumns(ByRef wsPart As WorksheetPart, ByVal beginColumnIndex As UInteger, ByVal endColumnIndex As UInteger)
        If beginColumnIndex > endColumnIndex Or beginColumnIndex <= 0 Then
            Return
        End If

        UpdateImagesWhenDeleteRangeByColumn(wsPart, beginColumnIndex, endColumnIndex, 1, XLMaxRowNumber)
        UpdateTablesWhenDeleteRangeByColumn(wsPart, 1, beginColumnIndex, XLMaxRowNumber, endColumnIndex)
        RemoveColumns(wsPart, beginColumnIndex, endColumnIndex)

        Dim wbPart As WorkbookPart
        Dim currentColumn As Column
        Dim newMin, newMax As UInteger
        Dim currentRow As Row
        Dim currentCell As Cell
        Dim newColumnIndex As UInteger

        ' Column definitions that start at or past the deleted block slide left by the count, but
        ' a span that already reaches XLMaxColumnNumber keeps that end, so it still runs to the
        ' last column.
        For Each currentColumn In wsPart.Worksheet.Descendants(Of Column)().Where(Function(c) c.Min.Value >= beginColumnIndex)
            If currentColumn.Max.Value < XLMaxColumnNumber Then
                newMax = CUInt(currentColumn.Max.Value - (endColumnIndex - beginColumnIndex + 1))
                currentColumn.Max = New UInt32Value(newMax)
            End If
            newMin = CUInt(currentColumn.Min.Value - (endColumnIndex - beginColumnIndex + 1))
            currentColumn.Min = New UInt32Value(newMin)
        Next

        ' The workbook part is taken from the worksheet's first parent part and passed to
        ' RemoveCellsInRow.
        wbPart = CType(wsPart.GetParentParts().First(), WorkbookPart)

        For Each currentRow In wsPart.Worksheet.Descendants(Of Row)()
            ' Cells in the deleted columns are removed from each row before the rest are
            ' renumbered, so the cells that remain at or past the begin column are those to the
            ' right of the block.
            RemoveCellsInRow(wbPart, currentRow, beginColumnIndex, endColumnIndex)
            For Each currentCell In currentRow.Elements(Of Cell)().Where(Function(c) GetColumnIndex(c.CellReference.Value) >= beginColumnIndex)
                ' Deleting B to C (a count of 2) turns E4 into column 5 minus 2, which gives "C4".
                newColumnIndex = CUInt(GetColumnIndex(currentCell.CellReference.Value) - (endColumnIndex - beginColumnIndex + 1))
                currentCell.CellReference = New StringValue(CellIndexToAddress(currentRow.RowIndex.Value, newColumnIndex))
            Next
        Next

        ' The update steps use the full row span, 1 to XLMaxRowNumber, so a column deletion is
        ' treated as a block that covers every row and shifts left.
        UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.DeleteRange, 1, beginColumnIndex, XLMaxRowNumber, endColumnIndex, ShiftDirectionValues.ByColumn)
        UpdateMergeCellsWhenDeleteColumns(wsPart, beginColumnIndex, endColumnIndex)
        UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.DeleteRange, 1, beginColumnIndex, XLMaxRowNumber, endColumnIndex, ShiftDirectionValues.ByColumn)
        UpdateColumnBreaksWhenDeleteColumns(wsPart, beginColumnIndex, endColumnIndex)
    End Sub

End Module
