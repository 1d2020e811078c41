' Keeps cell references in an OpenXML workbook in step when rows or columns are inserted, deleted
' or copied, or when a sheet is deleted. Page breaks on the changed worksheet are shifted or
' dropped directly. Range text is parsed with XLGetRange, edited on a clone and rebuilt with
' XLRangeToString. ReplaceRangeStringWhenChangeRange sends each range to the handler for the
' action and direction. UpdateReferencesWhenChangeRange runs that over every chart series formula
' and defined name in the workbook. ReplaceFormulaTextWhenChangeRange does the same for cell
' formulas, skipping quoted string literals and only touching references to the affected sheet.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Text.RegularExpressions

Partial Module XMLExcel
    ''' <summary>
    ''' Shifts every manual row break at or below the first inserted row down by the number of
    ''' inserted rows. For example, inserting 3 rows at row 5 moves a break with Id 7 to Id 10,
    ''' while a break at row 4 stays. The break count does not change, so only the Ids are edited.
    ''' </summary>
    Private Sub UpdateRowBreaksWhenInsertRows(ByRef wsPart As WorksheetPart, beginRowIndex As UInteger, height As Integer)
        Dim rowBreaks As RowBreaks = wsPart.Worksheet.GetFirstChild(Of RowBreaks)()
        If rowBreaks IsNot Nothing Then
            ' The matches are copied to an array first, so the loop does not edit the elements
            ' while the query is still reading them.
            Dim breaks = (From br In rowBreaks.Descendants(Of Break)()
                          Where br.Id.Value >= beginRowIndex).ToArray()
            For Each rowBreak As Break In breaks
                rowBreak.Id.Value += CUInt(height)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Drops column breaks that fall inside the deleted columns and moves later breaks left. For
    ''' example, deleting columns 3 to 5 removes a break at 4 and moves a break at 8 to 5.
    ''' </summary>
    Private Sub UpdateColumnBreaksWhenDeleteColumns(ByRef wsPart As WorksheetPart, beginColumnIndex As UInteger, endColumnIndex As UInteger)
        Dim colBreaks As ColumnBreaks = wsPart.Worksheet.GetFirstChild(Of ColumnBreaks)()
        If colBreaks IsNot Nothing Then
            Dim breaks = (From br In colBreaks.Descendants(Of Break)()
                          Where br.Id.Value >= beginColumnIndex AndAlso br.Id.Value <= endColumnIndex).ToArray()
            For Each colBreak As Break In breaks
                ' Each removed break lowers both the manual and the total count, so the two
                ' counters stay equal to the number of breaks left.
                colBreak.Remove()
                colBreaks.ManualBreakCount.Value -= 1UI
                colBreaks.Count.Value -= 1UI
            Next
            ' The query runs again after the removals, so only surviving breaks to the right of
            ' the deleted block are shifted.
            breaks = (From br In colBreaks.Descendants(Of Break)()
                      Where br.Id.Value > endColumnIndex).ToArray()
            For Each colBreak As Break In breaks
                colBreak.Id.Value -= (endColumnIndex - beginColumnIndex) + 1UI
            Next
            ' Count is unsigned, so this is true only when it reaches zero. The empty ColumnBreaks
            ' element is then removed as a whole.
            If colBreaks.Count.Value <= 0UI Then colBreaks.Remove()
        End If
    End Sub
    ''' <summary>
    ''' Same as the row insert above, but for column breaks. Breaks at or right of the first
    ''' inserted column move right by width.
    ''' </summary>
    Private Sub UpdateColumnBreaksWhenInsertColumns(ByRef wsPart As WorksheetPart, beginColumnIndex As UInteger, width As Integer)
        Dim colBreaks As ColumnBreaks = wsPart.Worksheet.GetFirstChild(Of ColumnBreaks)()
        If colBreaks IsNot Nothing Then
            Dim breaks = (From br In colBreaks.Descendants(Of Break)()
                          Where br.Id.Value >= beginColumnIndex).ToArray()
            For Each colBreak As Break In breaks
                colBreak.Id.Value += CUInt(width)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A range on the deleted sheet loses its sheet name and gets begin row 0. The delete handlers
    ''' below use the same row-or-column-0 marker for a reference whose cells were removed. Ranges
    ''' on other sheets come back unchanged.
    ''' </summary>
    Private Function ReplaceRangeStringWhenDeleteSheet(rangeString As String, sheetName As String) As String
        Dim rg = XLGetRange(rangeString)
        If sheetName = rg.SheetName Then
            rg.SheetName = ""
            rg.BeginCell.RowIndex = 0
            rangeString = XLRangeToString(rg)
        End If
        Return rangeString
    End Function
    ''' <summary>
    ''' Rewrites a range after deleting rows beginRowIndex..endRowIndex and shifting cells up. It
    ''' only acts when the range is on the sheet and its columns lie within the deleted column span.
    ''' Otherwise the original text is returned. All results are built on the clone newRg, so rg
    ''' keeps the original bounds for the tests.
    ''' </summary>
    Private Function ReplaceRangeStringWhenDeleteRangeByRow(rangeString As String, sheetName As String, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer) As String
        Dim rg = XLGetRange(rangeString)
        Dim newRg As RangeStruct = rg.Clone()
        If sheetName = rg.SheetName AndAlso (beginColumnIndex <= rg.BeginCell.ColumnIndex And rg.EndCell.ColumnIndex <= endColumnIndex) Then
            If rg.HasEndCell = False Then
                ' For a single cell, one below the deleted block moves up by the block height.
                ' Deleting rows 5 to 7 turns A10 into A7. A cell inside the block gets row 0, and
                ' a cell above it is untouched.
                If endRowIndex < rg.BeginCell.RowIndex Then
                    newRg.BeginCell.RowIndex = rg.BeginCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (beginRowIndex <= rg.BeginCell.RowIndex) And (rg.BeginCell.RowIndex <= endRowIndex) Then
                    newRg.BeginCell.RowIndex = 0
                    rangeString = XLRangeToString(newRg)
                End If
            Else
                ' The range lies wholly below the deletion, so both ends move up. Deleting rows 5
                ' to 7 turns rows 10 to 20 into 7 to 17.
                If (endRowIndex < rg.BeginCell.RowIndex) Then
                    newRg.BeginCell.RowIndex = rg.BeginCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                    newRg.EndCell.RowIndex = rg.EndCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (beginRowIndex <= rg.BeginCell.RowIndex And rg.BeginCell.RowIndex <= endRowIndex And endRowIndex < rg.EndCell.RowIndex) Then
                    newRg.BeginCell.RowIndex = beginRowIndex
                    newRg.EndCell.RowIndex = rg.EndCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (rg.BeginCell.RowIndex < beginRowIndex And endRowIndex <= rg.EndCell.RowIndex) Or (rg.BeginCell.RowIndex <= beginRowIndex And endRowIndex < rg.EndCell.RowIndex) Then
                    newRg.EndCell.RowIndex = rg.EndCell.RowIndex - (endRowIndex - beginRowIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (rg.BeginCell.RowIndex < beginRowIndex And beginRowIndex <= rg.EndCell.RowIndex And rg.EndCell.RowIndex <= endRowIndex) Then
                    newRg.EndCell.RowIndex = beginRowIndex - 1
                    rangeString = XLRangeToString(newRg)
                ElseIf (beginRowIndex <= rg.BeginCell.RowIndex And rg.EndCell.RowIndex <= endRowIndex) Then
                    newRg.BeginCell.RowIndex = 0
                    rangeString = XLRangeToString(newRg)
                End If
            End If
        End If
        Return rangeString
    End Function
    ''' <summary>
    ''' Column counterpart of the row-delete handler. It acts only when the range's rows lie within
    ''' the deleted row span, and it applies the same five cases to column indexes. For example,
    ''' deleting columns 2 to 3 turns E1:G1 into C1:E1.
    ''' </summary>
    Private Function ReplaceRangeStringWhenDeleteRangeByColumn(rangeString As String, sheetName As String, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer) As String
        Dim rg = XLGetRange(rangeString)
        Dim newRg As RangeStruct = rg.Clone()
        If sheetName = rg.SheetName AndAlso (beginRowIndex <= rg.BeginCell.RowIndex And rg.EndCell.RowIndex <= endRowIndex) Then
            If rg.HasEndCell = False Then
                If endColumnIndex < rg.BeginCell.ColumnIndex Then
                    newRg.BeginCell.ColumnIndex = rg.BeginCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (beginColumnIndex <= rg.BeginCell.ColumnIndex) And (rg.BeginCell.ColumnIndex <= endColumnIndex) Then
                    newRg.BeginCell.ColumnIndex = 0
                    rangeString = XLRangeToString(newRg)
                End If
            Else
                If (endColumnIndex < rg.BeginCell.ColumnIndex) Then
                    newRg.BeginCell.ColumnIndex = rg.BeginCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    newRg.EndCell.ColumnIndex = rg.EndCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (beginColumnIndex <= rg.BeginCell.ColumnIndex And rg.BeginCell.ColumnIndex <= endColumnIndex And endColumnIndex < rg.EndCell.ColumnIndex) Then
                    newRg.BeginCell.ColumnIndex = beginColumnIndex
                    newRg.EndCell.ColumnIndex = rg.EndCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (rg.BeginCell.ColumnIndex < beginColumnIndex And endColumnIndex <= rg.EndCell.ColumnIndex) Or (rg.BeginCell.ColumnIndex <= beginColumnIndex And endColumnIndex < rg.EndCell.ColumnIndex) Then
                    newRg.EndCell.ColumnIndex = rg.EndCell.ColumnIndex - (endColumnIndex - beginColumnIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (rg.BeginCell.ColumnIndex < beginColumnIndex And beginColumnIndex <= rg.EndCell.ColumnIndex And rg.EndCell.ColumnIndex <= endColumnIndex) Then
                    newRg.EndCell.ColumnIndex = beginColumnIndex - 1
                    rangeString = XLRangeToString(newRg)
                ElseIf (beginColumnIndex <= rg.BeginCell.ColumnIndex And rg.EndCell.ColumnIndex <= endColumnIndex) Then
                    newRg.BeginCell.ColumnIndex = 0
                    rangeString = XLRangeToString(newRg)
                End If
            End If
        End If
        Return rangeString
    End Function
    ''' <summary>
    ''' Rewrites a range after inserting rows beginRowIndex..endRowIndex and pushing cells down. The
    ''' range's columns must lie within the inserted column span.
    ''' </summary>
    Private Function ReplaceRangeStringWhenInsertRangeByRow(rangeString As String, sheetName As String, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer) As String
        Dim rg = XLGetRange(rangeString)
        Dim newRg As RangeStruct = rg.Clone()
        If sheetName = rg.SheetName AndAlso (beginColumnIndex <= rg.BeginCell.ColumnIndex And rg.EndCell.ColumnIndex <= endColumnIndex) Then
            If rg.HasEndCell = False Then
                ' A single cell at or below the first inserted row moves down by the number of
                ' inserted rows. Inserting rows 5 to 7 turns A5 into A8.
                If (beginRowIndex <= rg.BeginCell.RowIndex) Then
                    newRg.BeginCell.RowIndex = rg.BeginCell.RowIndex + (endRowIndex - beginRowIndex + 1)
                    rangeString = XLRangeToString(newRg)
                End If
            Else
                ' A range starting at or below the insert point moves as a whole. If the insert
                ' point falls strictly inside the range, only its bottom grows. Rows 3 to 8 with
                ' rows 5 to 7 inserted become 3 to 11. Ranges wholly above are untouched.
                If (beginRowIndex <= rg.BeginCell.RowIndex) Then
                    newRg.BeginCell.RowIndex = rg.BeginCell.RowIndex + (endRowIndex - beginRowIndex + 1)
                    newRg.EndCell.RowIndex = rg.EndCell.RowIndex + (endRowIndex - beginRowIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (rg.BeginCell.RowIndex < beginRowIndex And beginRowIndex <= rg.EndCell.RowIndex) Then
                    newRg.EndCell.RowIndex = rg.EndCell.RowIndex + (endRowIndex - beginRowIndex + 1)
                    rangeString = XLRangeToString(newRg)
                End If
            End If
        End If
        Return rangeString
    End Function
    ''' <summary>
    ''' Column counterpart of the row-insert handler. It needs the range's rows to lie within the
    ''' inserted row span. Inserting columns B to C turns B1:D1 into D1:F1, and A1:D1 into A1:F1.
    ''' </summary>
    Private Function ReplaceRangeStringWhenInsertRangeByColumn(rangeString As String, sheetName As String, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer) As String
        Dim rg = XLGetRange(rangeString)
        Dim newRg As RangeStruct = rg.Clone()
        If sheetName = rg.SheetName AndAlso (beginRowIndex <= rg.BeginCell.RowIndex And rg.EndCell.RowIndex <= endRowIndex) Then
            If rg.HasEndCell = False Then
                If (beginColumnIndex <= rg.BeginCell.ColumnIndex) Then
                    newRg.BeginCell.ColumnIndex = rg.BeginCell.ColumnIndex + (endColumnIndex - beginColumnIndex + 1)
                    rangeString = XLRangeToString(newRg)
                End If
            Else
                If (beginColumnIndex <= rg.BeginCell.ColumnIndex) Then
                    newRg.BeginCell.ColumnIndex = rg.BeginCell.ColumnIndex + (endColumnIndex - beginColumnIndex + 1)
                    newRg.EndCell.ColumnIndex = rg.EndCell.ColumnIndex + (endColumnIndex - beginColumnIndex + 1)
                    rangeString = XLRangeToString(newRg)
                ElseIf (rg.BeginCell.ColumnIndex < beginColumnIndex And beginColumnIndex <= rg.EndCell.ColumnIndex) Then
                    newRg.EndCell.ColumnIndex = rg.EndCell.ColumnIndex + (endColumnIndex - beginColumnIndex + 1)
                    rangeString = XLRangeToString(newRg)
                End If
            End If
        End If
        Return rangeString
    End Function
    ''' <summary>
    ''' Adjusts a relative reference for a block copied from sourceRowIndex to destRowIndex by
    ''' adding the row offset. The sheet is not checked here. Copying from row 2 to row 5 turns A3
    ''' into A6, while $A$3 stays, because rows marked absolute are skipped.
    ''' </summary>
    Private Function ReplaceRangeStringWhenCopyRangeByRow(rangeString As String, sourceRowIndex As Integer, sourceColumnIndex As Integer, destRowIndex As Integer, destColumnIndex As Integer) As String
        Dim rg = XLGetRange(rangeString)
        Dim newRg As RangeStruct = rg.Clone()
        If rg.HasEndCell = False Then
            If rg.BeginCell.IsAbsoluteRow = False Then
                newRg.BeginCell.RowIndex = rg.BeginCell.RowIndex + (destRowIndex - sourceRowIndex)
                rangeString = XLRangeToString(newRg)
            End If
        Else
            If rg.BeginCell.IsAbsoluteRow = False Then
                newRg.BeginCell.RowIndex = rg.BeginCell.RowIndex + (destRowIndex - sourceRowIndex)
                rangeString = XLRangeToString(newRg)
            End If
            ' If the shifted end row is 0 or less, the begin row is set to 0 as well, so the
            ' result carries the same out-of-range marker the delete handlers use.
            If rg.EndCell.IsAbsoluteRow = False Then
                newRg.EndCell.RowIndex = rg.EndCell.RowIndex + (destRowIndex - sourceRowIndex)
                If newRg.EndCell.RowIndex <= 0 Then
                    newRg.BeginCell.RowIndex = 0
                End If
                rangeString = XLRangeToString(newRg)
            End If
        End If
        Return rangeString
    End Function
    ''' <summary>
    ''' Column counterpart of the row copy. Relative columns move by destColumnIndex minus
    ''' sourceColumnIndex, and absolute columns keep their index. The two-cell case always rebuilds
    ''' the text, even when neither end moved.
    ''' </summary>
    Private Function ReplaceRangeStringWhenCopyRangeByColumn(rangeString As String, sourceRowIndex As Integer, sourceColumnIndex As Integer, destRowIndex As Integer, destColumnIndex As Integer) As String
        Dim rg = XLGetRange(rangeString)
        Dim newRg As RangeStruct = rg.Clone()
        If rg.HasEndCell = False Then
            If rg.BeginCell.IsAbsoluteColumn = False Then
                newRg.BeginCell.ColumnIndex = rg.BeginCell.ColumnIndex + (destColumnIndex - sourceColumnIndex)
                rangeString = XLRangeToString(newRg)
            End If
        Else
            If rg.BeginCell.IsAbsoluteColumn = False Then
                newRg.BeginCell.ColumnIndex = rg.BeginCell.ColumnIndex + (destColumnIndex - sourceColumnIndex)
            End If
            If rg.EndCell.IsAbsoluteColumn = False Then
                newRg.EndCell.ColumnIndex = rg.EndCell.ColumnIndex + (destColumnIndex - sourceColumnIndex)
                If newRg.EndCell.ColumnIndex <= 0 Then
                    newRg.BeginCell.ColumnIndex = 0
                End If
            End If
            rangeString = XLRangeToString(newRg)
        End If

        Return rangeString
    End Function
    ''' <summary>
    ''' Routes one range string to the handler for action, shiftDirection ByRow or ByColumn.
    ''' Any other action returns the text unchanged. A reference in the quoted form 'My Sheet'!A1
    ''' is matched with the quoted sheet name.
    ''' </summary>
    Private Function ReplaceRangeStringWhenChangeRange(rangeString As String, action As Int16, sheetName As String, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer, shiftDirection As Int16) As String
        ' The quoted name is what XLGetRange is compared against in the handlers, so this keeps
        ' the sheet match working for names that need quotes.
        If rangeString.StartsWith("'" & sheetName & "'!") Then sheetName = "'" & sheetName & "'"
        Select Case action
            Case RangeActionValues.DeleteSheet
                rangeString = ReplaceRangeStringWhenDeleteSheet(rangeString, sheetName)
            Case RangeActionValues.DeleteRange
                If shiftDirection = ShiftDirectionValues.ByRow Then
                    rangeString = ReplaceRangeStringWhenDeleteRangeByRow(rangeString, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
                Else
                    rangeString = ReplaceRangeStringWhenDeleteRangeByColumn(rangeString, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
                End If
            Case RangeActionValues.InsertRange
                If shiftDirection = ShiftDirectionValues.ByRow Then
                    rangeString = ReplaceRangeStringWhenInsertRangeByRow(rangeString, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
                Else
                    rangeString = ReplaceRangeStringWhenInsertRangeByColumn(rangeString, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
                End If
            ' For copies, the begin indexes are passed on as the source position and the end
            ' indexes as the destination, so only their difference matters.
            Case RangeActionValues.CopyRange
                If shiftDirection = ShiftDirectionValues.ByRow Then
                    rangeString = ReplaceRangeStringWhenCopyRangeByRow(rangeString, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
                Else
                    rangeString = ReplaceRangeStringWhenCopyRangeByColumn(rangeString, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex)
                End If
        End Select

        Return rangeString
    End Function

    ''' <summary>
    ''' Rewrites the formula of every string and number reference in one chart. Each formula text is
    ''' passed whole to the dispatcher, so it is handled as a single range.
    ''' </summary>
    Private Sub UpdateChartReferenceWhenChangeRange(chartSpace As DocumentFormat.OpenXml.Drawing.Charts.ChartSpace, action As Int16, sheetName As String, beginRowIndex As UInteger, beginColumnIndex As UInteger, endRowIndex As UInteger, endColumnIndex As UInteger, shiftDirection As Int16)
        'update chart data -- values
        For Each stringReference As DocumentFormat.OpenXml.Drawing.Charts.StringReference In chartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.StringReference)()
            stringReference.Formula.Text = ReplaceRangeStringWhenChangeRange(stringReference.Formula.Text, action, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
        Next

        For Each numberReference As DocumentFormat.OpenXml.Drawing.Charts.NumberReference In chartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.NumberReference)()
            numberReference.Formula.Text = ReplaceRangeStringWhenChangeRange(numberReference.Formula.Text, action, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
        Next
    End Sub
    ''' <summary>
    ''' Applies a range change on one worksheet to workbook-level references. The worksheet's first
    ''' parent part is taken as the workbook, and its name is what ranges are matched against.
    ''' </summary>
    Private Sub UpdateReferencesWhenChangeRange(wsPart As WorksheetPart, action As Int16, beginRowIndex As UInteger, beginColumnIndex As UInteger, endRowIndex As UInteger, endColumnIndex As UInteger, shiftDirection As Int16)
        Dim wbPart As WorkbookPart = wsPart.GetParentParts().First()
        Dim sheetName As String = GetSheetName(wbPart, wsPart)

        ' Charts in the drawings of every worksheet and of every chart sheet are updated, because
        ' a chart anywhere in the workbook may point at the changed sheet.
        For Each ws In wbPart.WorksheetParts
            If ws.DrawingsPart IsNot Nothing Then
                For Each chartPart In ws.DrawingsPart.ChartParts
                    UpdateChartReferenceWhenChangeRange(chartPart.ChartSpace, action, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
                Next
            End If
        Next
        For Each chartSheetPart In wbPart.ChartsheetParts
            If chartSheetPart.DrawingsPart IsNot Nothing Then
                For Each chartPart In chartSheetPart.DrawingsPart.ChartParts
                    UpdateChartReferenceWhenChangeRange(chartPart.ChartSpace, action, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
                Next
            End If
        Next
        ' Defined names are rewritten the same way, with each name's full text treated as one
        ' range.
        For Each defName As DefinedName In wbPart.Workbook.Descendants(Of DefinedName)()
            defName.Text = ReplaceRangeStringWhenChangeRange(defName.Text, action, sheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
        Next
    End Sub
    ''' <summary>
    ''' Rewrites the cell, row and column references in formula text that contains no string
    ''' literals. Text between handled references is copied unchanged, using strPosition as the end
    ''' of the part already emitted.
    ''' </summary>
    Private Function ReplaceFormulaTextWithoutQuotation(formulaText As String, action As Int16, sheetName As String, isCurrentSheet As Boolean, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer, shiftDirection As Int16) As String
        ' Alternatives: a cell from A1 to XFD1048576 with optional $ signs and an optional :second
        ' cell, a column-only range such as A:C, or a row-only range such as 1:3. IgnoreCase lets
        ' lower-case references match too.
        Dim pattern As String = "\$?\b(?:XF[A-D]|X[A-E][A-Z]|[A-W][A-Z]{2}|[A-Z]{2}|[A-Z])\$?(?:104857[0-5]|10485[0-6]\d|1048[0-4]\d{2}|104[0-7]\d{3}|10[0-3]\d{4}|[1-9]\d{1,5}|[1-9])\b(\s*:\s*\$?(?:\bXF[A-D]|X[A-E][A-Z]|[A-W][A-Z]{2}|[A-Z]{2}|[A-Z])\$?(?:104857[0-5]|10485[0-6]\d|1048[0-4]\d{2}|104[0-7]\d{3}|10[0-3]\d{4}|[1-9]\d{1,5}|[1-9])\b)?|(\$?(XF[A-D]|X[A-E][A-Z]|[A-W][A-Z]{2}|[A-Z]{2}|[A-Z])\s*:\s*\$?(XF[A-D]|X[A-E][A-Z]|[A-W][A-Z]{2}|[A-Z]{2}|[A-Z])\b)|((\$?\d+\s*:\s*\$?\d+)\b)"
        Dim strPosition As Integer = 0
        Dim resultText = ""
        Dim mth As Match = Regex.Match(formulaText, pattern, RegexOptions.IgnoreCase)
        Do While mth.Success
            Dim toHandle As Boolean
            Dim parsedString As String = mth.Value
            Dim parsedIndex As Integer = mth.Index
            Dim matchSheetName As String = sheetName
            toHandle = False
            ' A reference right after "!" is handled only when the text before it is this sheet's
            ' name, compared without case, either bare or in single quotes. parsedIndex and
            ' parsedString are then widened to include the prefix, so the whole qualified
            ' reference is replaced. For example, with sheet Sheet1 and text Sheet1!A5 the match
            ' A5 starts at 7, index = 7 - 6 - 1 = 0 and parsedString becomes Sheet1!A5.
            If mth.Index > 1 AndAlso formulaText.Substring(mth.Index - 1, 1) = "!" Then
                Dim index As Integer = mth.Index - sheetName.Length - 1
                If index >= 0 AndAlso StrComp(formulaText.Substring(index, sheetName.Length), sheetName, CompareMethod.Text) = 0 Then
                    toHandle = True
                    parsedIndex = index
                    parsedString = sheetName & "!" & mth.Value
                Else
                    index = mth.Index - sheetName.Length - 3
                    If index >= 0 AndAlso StrComp(formulaText.Substring(index, sheetName.Length + 2), "'" & sheetName & "'", CompareMethod.Text) = 0 Then
                        toHandle = True
                        parsedIndex = index
                        parsedString = "'" & sheetName & "'" & "!" & mth.Value
                    End If
                End If
            ElseIf isCurrentSheet Then
                toHandle = True
                matchSheetName = ""
            End If
            ' References not handled here, such as those qualified with another sheet, stay in the
            ' source text and are emitted later, with the next handled gap or with the tail.
            If toHandle = True Then
                Dim noHandleString = formulaText.Substring(strPosition, parsedIndex - strPosition)
                strPosition = parsedIndex + parsedString.Length
                resultText &= noHandleString & ReplaceRangeStringWhenChangeRange(parsedString, action, matchSheetName, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
            End If
            mth = mth.NextMatch()
        Loop
        ' Whatever follows the last handled reference, or the whole text if none was handled, is
        ' appended as is.
        resultText &= formulaText.Substring(strPosition)
        Return resultText
    End Function
    ''' <summary>
    ''' Splits a formula around double-quoted string literals, so text inside quotes that looks like
    ''' a reference is not rewritten. Each part before a literal goes through
    ''' ReplaceFormulaTextWithoutQuotation and the literal is appended unchanged.
    ''' </summary>
    Private Function ReplaceFormulaTextWhenChangeRange(formulaText As String, action As Int16, sheetName As String, isCurrentSheet As Boolean, beginRowIndex As Integer, beginColumnIndex As Integer, endRowIndex As Integer, endColumnIndex As Integer, shiftDirection As Int16) As String
        Dim index = 0
        Dim firstQuotationIndex As Integer
        Dim secondQuotationIndex As Integer
        Dim startIndex As Integer = 0
        Dim resultText As String = ""

        index = 0
        Do While index < formulaText.Length
            Dim quotationText As String
            ' firstQuotationIndex and secondQuotationIndex are read after this call to cut the
            ' surrounding text. A negative closing index is treated as no further literal.
            quotationText = StringPro.FindQuotation(formulaText, index, firstQuotationIndex, secondQuotationIndex, """"c)
            If secondQuotationIndex >= 0 Then
                ' Deal first string before quotation
                Dim noQuotationText As String = formulaText.Substring(startIndex, firstQuotationIndex - startIndex)
                ' startIndex moves past the closing quote, so the next unquoted part starts right
                ' after the literal.
                startIndex = secondQuotationIndex + 1
                Dim noQuotationStr As String = ReplaceFormulaTextWithoutQuotation(noQuotationText, action, sheetName, isCurrentSheet, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
                ' Add quotaton text
                resultText &= noQuotationStr & quotationText
            Else
                ' End of text, no quotation
                Dim noQuotationText As String = formulaText.Substring(startIndex)
                ' With no literal left, the rest of the formula from startIndex is rewritten and
                ' appended.
                Dim noQuotationStr As String = ReplaceFormulaTextWithoutQuotation(noQuotationText, action, sheetName, isCurrentSheet, beginRowIndex, beginColumnIndex, endRowIndex, endColumnIndex, shiftDirection)
                resultText &= noQuotationStr
            End If
        Loop
        Return resultText
    End Function
End Module
