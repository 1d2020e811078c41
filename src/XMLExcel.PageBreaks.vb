Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml

Partial Module XMLExcel
  ''' <summary>
  ''' Insert a page break at row
  ''' </summary>
  ''' <param name="wsPart">Part suarta</param>
  ''' <param name="rowIndex">Numarul liniei</param>
  Friend Sub XLInsertRowPageBreak(ByVal wsPart As WorksheetPart, ByVal rowIndex As UInt32)
    Dim RowBreaks As RowBreaks
    RowBreaks = wsPart.Worksheet.GetFirstChild(Of RowBreaks)()
    Dim nextBreak As Break = Nothing
    If RowBreaks Is Nothing Then
      RowBreaks = New RowBreaks
      ' The counters start at 0 so the increments below always have a value to add to.
      RowBreaks.ManualBreakCount = 0
      RowBreaks.Count = 0
      Dim precedingElement As OpenXmlElement
      ' The schema fixes the order of worksheet children. This chain looks for the latest element
      ' present that must come before rowBreaks, the last of them where it may repeat. SheetData
      ' is the fallback because every worksheet has one.
      If wsPart.Worksheet.Elements(Of HeaderFooter).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of HeaderFooter).First
      ElseIf wsPart.Worksheet.Elements(Of PageSetup).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PageSetup).First
      ElseIf wsPart.Worksheet.Elements(Of PageMargins).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PageMargins).First
      ElseIf wsPart.Worksheet.Elements(Of PrintOptions).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PrintOptions).First
      ElseIf wsPart.Worksheet.Elements(Of Hyperlinks).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of Hyperlinks).First
      ElseIf wsPart.Worksheet.Elements(Of DataValidations).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of DataValidations).First
      ElseIf wsPart.Worksheet.Elements(Of ConditionalFormatting).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of ConditionalFormatting).Last
      ElseIf wsPart.Worksheet.Elements(Of PhoneticProperties).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PhoneticProperties).First
      ElseIf wsPart.Worksheet.Elements(Of MergeCells).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of MergeCells).First
      ElseIf wsPart.Worksheet.Elements(Of CustomSheetView).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of CustomSheetView).First
      ElseIf wsPart.Worksheet.Elements(Of DataConsolidate).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of DataConsolidate).First
      ElseIf wsPart.Worksheet.Elements(Of SortState).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of SortState).First
      ElseIf wsPart.Worksheet.Elements(Of AutoFilter).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of AutoFilter).First
      ElseIf wsPart.Worksheet.Elements(Of Scenarios).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of Scenarios).First
      ElseIf wsPart.Worksheet.Elements(Of ProtectedRanges).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of ProtectedRanges).First
      ElseIf wsPart.Worksheet.Elements(Of SheetProtection).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of SheetProtection).First
      ElseIf wsPart.Worksheet.Elements(Of SheetCalculationProperties).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of SheetCalculationProperties).First
      Else
        precedingElement = wsPart.Worksheet.Elements(Of SheetData).First
      End If
      wsPart.Worksheet.InsertAfter(RowBreaks, precedingElement)
    Else
      ' Finds the first existing break at or past rowIndex, so the new break goes in front of it
      ' and the breaks stay in ascending order. If there is none, nextBreak stays Nothing and the
      ' break is appended at the end.
      nextBreak = (From existingBreak In RowBreaks.Descendants(Of Break)() Where existingBreak.Id.Value >= rowIndex).FirstOrDefault
    End If
    Dim newBreak As New Break()
    ' rowIndex must be at least 1, since 0 would underflow the unsigned subtraction. The stored Id
    ' is one less than the row, so rowIndex 10 is saved as Id 9.
    newBreak.Id = rowIndex - 1UI
    newBreak.Max = 16383UI
    newBreak.ManualPageBreak = True
    RowBreaks.InsertBefore(newBreak, nextBreak)
    ' Both counters must match the number of Break children.
    RowBreaks.ManualBreakCount.Value += 1UI
    RowBreaks.Count.Value += 1UI
  End Sub
  ''' <summary>
  ''' Insert a page break at column
  ''' </summary>
  ''' <param name="wsPart">Part suarta</param>
  ''' <param name="columnIndex">Numarul coloanei</param>
  Friend Sub XLInsertColumnPageBreak(ByVal wsPart As WorksheetPart, ByVal columnIndex As UInt32)
    Dim ColumnBreaks As ColumnBreaks
    ColumnBreaks = wsPart.Worksheet.GetFirstChild(Of ColumnBreaks)()
    Dim nextBreak As Break = Nothing
    If ColumnBreaks Is Nothing Then
      ColumnBreaks = New ColumnBreaks
      ColumnBreaks.ManualBreakCount = 0
      ColumnBreaks.Count = 0
      Dim precedingElement As OpenXmlElement
      ' RowBreaks is the element the schema places directly before colBreaks, so it is checked
      ' first. The rest of the chain matches the row break search.
      If wsPart.Worksheet.Elements(Of RowBreaks).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of RowBreaks).First
      ElseIf wsPart.Worksheet.Elements(Of HeaderFooter).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of HeaderFooter).First
      ElseIf wsPart.Worksheet.Elements(Of PageSetup).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PageSetup).First
      ElseIf wsPart.Worksheet.Elements(Of PageMargins).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PageMargins).First
      ElseIf wsPart.Worksheet.Elements(Of PrintOptions).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PrintOptions).First
      ElseIf wsPart.Worksheet.Elements(Of Hyperlinks).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of Hyperlinks).First
      ElseIf wsPart.Worksheet.Elements(Of DataValidations).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of DataValidations).First
      ElseIf wsPart.Worksheet.Elements(Of ConditionalFormatting).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of ConditionalFormatting).Last
      ElseIf wsPart.Worksheet.Elements(Of PhoneticProperties).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of PhoneticProperties).First
      ElseIf wsPart.Worksheet.Elements(Of MergeCells).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of MergeCells).First
      ElseIf wsPart.Worksheet.Elements(Of CustomSheetView).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of CustomSheetView).First
      ElseIf wsPart.Worksheet.Elements(Of DataConsolidate).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of DataConsolidate).First
      ElseIf wsPart.Worksheet.Elements(Of SortState).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of SortState).First
      ElseIf wsPart.Worksheet.Elements(Of AutoFilter).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of AutoFilter).First
      ElseIf wsPart.Worksheet.Elements(Of Scenarios).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of Scenarios).First
      ElseIf wsPart.Worksheet.Elements(Of ProtectedRanges).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of ProtectedRanges).First
      ElseIf wsPart.Worksheet.Elements(Of SheetProtection).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of SheetProtection).First
      ElseIf wsPart.Worksheet.Elements(Of SheetCalculationProperties).Count > 0 Then
        precedingElement = wsPart.Worksheet.Elements(Of SheetCalculationProperties).First
      Else
        precedingElement = wsPart.Worksheet.Elements(Of SheetData).First
      End If
      wsPart.Worksheet.InsertAfter(ColumnBreaks, precedingElement)
    Else
      nextBreak = (From existingBreak In ColumnBreaks.Descendants(Of Break)() Where existingBreak.Id.Value >= columnIndex).FirstOrDefault
    End If
    Dim newBreak As New Break()
    ' As for rows, the stored Id is one less than the column, so column 4 is saved as Id 3.
    newBreak.Id = columnIndex - 1UI
    ' The break spans every row, just as row breaks use Max 16383 to span the columns.
    newBreak.Max = XLMaxRowNumber
    newBreak.ManualPageBreak = True
    ColumnBreaks.InsertBefore(newBreak, nextBreak)

    ColumnBreaks.ManualBreakCount.Value += 1UI
    ColumnBreaks.Count.Value += 1UI
  End Sub
  ''' <summary>
  ''' Delete sheet metoda noua
  ''' </summary>
  ''' <param name="document">Fisierul document</param>
  ''' <param name="wsPart">Part-ul workwsheet de sters</param>
  Public Function XLDeleteSheet(ByVal document As SpreadsheetDocument, ByVal wsPart As WorksheetPart) As Boolean
    Dim wbPart As WorkbookPart = document.WorkbookPart
    ' Sheets are matched by the relationship id of the part. A part that this workbook does not
    ' list returns False, and nothing is changed.
    Dim sheetToDel As Sheet = (From sh In wbPart.Workbook.Descendants(Of Sheet)() Where sh.Id = wbPart.GetIdOfPart(wsPart)).FirstOrDefault
    If sheetToDel Is Nothing Then
      Return False
    End If
    'stergem toate formulele care au referinte la foaie
    UpdateFormulasWhenChangeRange(wsPart, RangeActionValues.DeleteSheet, 0UI, 0UI, 0UI, 0UI, ShiftDirectionValues.ByRow)
    'Stergem toate referintele din aceasta foaie (DefinedNames, Conditional formating)
    UpdateReferencesWhenChangeRange(wsPart, RangeActionValues.DeleteSheet, 0UI, 0UI, 0UI, 0UI, ShiftDirectionValues.ByRow)
    ' The Sheet entry is removed before its part, so the workbook never lists a sheet whose
    ' relationship is gone.
    sheetToDel.Remove()
    'sterge partea
    wbPart.DeletePart(wsPart)
    Dim workbookView As WorkbookView = wbPart.Workbook.Descendants(Of WorkbookView)().FirstOrDefault
    If Not workbookView Is Nothing Then
      ' The active tab is reset to the first sheet, since its stored index could point at the
      ' deleted sheet or past the last remaining one.
      workbookView.ActiveTab = 0UI
    End If
    Return True
  End Function
End Module
