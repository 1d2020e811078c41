Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes small workbooks for the tests and reads their cells back.
''' </summary>
Module Workbooks

    ''' <summary>
    ''' Writes a workbook with one sheet a name; each cell is "A1=text", "B1=#12.5" (a number) or
    ''' "C1=text|=formula". Extra defined names are "Name=Sheet1!$A$1".
    ''' </summary>
    Function CreateWorkbook(path As String, sheets As Dictionary(Of String, String()), Optional names As String() = Nothing) As String
        ' The workbook gets a shared string table that every text cell indexes and a stylesheet
        ' whose second cell format carries built-in number format 14, a date format.
        Using doc = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook)
            Dim wbPart = doc.AddWorkbookPart()
            wbPart.Workbook = New Workbook(New Sheets())
            Dim sst = wbPart.AddNewPart(Of SharedStringTablePart)()
            sst.SharedStringTable = New SharedStringTable()
            Dim stylesPart = wbPart.AddNewPart(Of WorkbookStylesPart)()
            stylesPart.Stylesheet = New Stylesheet(
                New Fonts(New Font(New FontSize() With {.Val = 11}, New FontName() With {.Val = "Calibri"})),
                New Fills(New Fill(New PatternFill() With {.PatternType = PatternValues.None})),
                New Borders(New Border()),
                New CellStyleFormats(New CellFormat()),
                New CellFormats(New CellFormat() With {.FormatId = 0}, New CellFormat() With {.NumberFormatId = 14, .ApplyNumberFormat = True, .FormatId = 0}),
                New CellStyles(New CellStyle() With {.Name = "Normal", .FormatId = 0, .BuiltinId = 0}))
            ' Sheet ids count from 1 in the dictionary's order, one per entry.
            Dim sheetId As UInteger = 1
            For Each entry In sheets
                Dim wsPart = wbPart.AddNewPart(Of WorksheetPart)()
                Dim data As New SheetData()
                For Each spec In entry.Value
                    ' Only the first = splits, so in B3=|=SUM(B2:B2) the reference is B3 and the
                    ' value |=SUM(B2:B2); a spec without = makes Substring throw.
                    Dim eq = spec.IndexOf("="c)
                    Dim ref = spec.Substring(0, eq)
                    Dim value = spec.Substring(eq + 1)
                    ' The row number is every digit of the reference, so AA12 gives 12.
                    Dim rowIndex = UInteger.Parse(New String(ref.Where(Function(c) Char.IsDigit(c)).ToArray()))
                    Dim row = data.Elements(Of Row)().FirstOrDefault(Function(r) r.RowIndex.Value = rowIndex)
                    If row Is Nothing Then
                        row = New Row() With {.RowIndex = rowIndex}
                        ' Rows must stay in ascending order in the sheet XML, and specs may come
                        ' in any order (C1=end follows A2=Qty in one test), so a new row goes
                        ' after the last lower row, or first when there is none.
                        Dim after = data.Elements(Of Row)().LastOrDefault(Function(r) r.RowIndex.Value < rowIndex)
                        If after Is Nothing Then data.PrependChild(row) Else data.InsertAfter(row, after)
                    End If
                    Dim cell As New Cell() With {.CellReference = ref}
                    Dim formula As String = Nothing
                    ' For #1|=SUM(F2:F$9) the value becomes #1 and the formula SUM(F2:F$9).
                    If value.Contains("|=") Then
                        formula = value.Substring(value.IndexOf("|=") + 2)
                        value = value.Substring(0, value.IndexOf("|="))
                    End If
                    ' A value starting with # is stored as a number with no data type; an empty
                    ' value leaves the cell without a value, as for a formula-only cell.
                    If value.StartsWith("#") Then
                        cell.CellValue = New CellValue(value.Substring(1))
                    ElseIf value <> "" Then
                        ' Each text appends a new item, even a repeated one, and the cell stores
                        ' the index of that last item, the count less one.
                        sst.SharedStringTable.AppendChild(New SharedStringItem(New Text(value)))
                        cell.DataType = CellValues.SharedString
                        cell.CellValue = New CellValue((sst.SharedStringTable.Elements(Of SharedStringItem)().Count() - 1).ToString())
                    End If
                    If formula IsNot Nothing Then cell.CellFormula = New CellFormula(formula)
                    ' A cell goes before the first cell of a higher column, so A1, Y1 and AA1 stay
                    ' in column order, which a text comparison of references would not give.
                    Dim before = row.Elements(Of Cell)().FirstOrDefault(Function(c) ColumnOf(c.CellReference.Value) > ColumnOf(ref))
                    If before Is Nothing Then row.AppendChild(cell) Else row.InsertBefore(cell, before)
                Next
                wsPart.Worksheet = New Worksheet(data)
                wbPart.Workbook.Sheets.AppendChild(New Sheet() With {.Id = wbPart.GetIdOfPart(wsPart), .SheetId = sheetId, .Name = entry.Key})
                sheetId += 1UI
            Next
            If names IsNot Nothing Then
                Dim dn As New DefinedNames()
                For Each spec In names
                    ' In Tot=Sheet1!$A$4 the name is Tot and the text Sheet1!$A$4.
                    dn.AppendChild(New DefinedName(spec.Substring(spec.IndexOf("="c) + 1)) With {.Name = spec.Substring(0, spec.IndexOf("="c))})
                Next
                wbPart.Workbook.AppendChild(dn)
            End If
            wbPart.Workbook.Save()
        End Using
        Return path
    End Function

    Function OneSheet(ParamArray cells As String()) As Dictionary(Of String, String())
        Return New Dictionary(Of String, String()) From {{"Sheet1", cells}}
    End Function

    Function ColumnOf(ref As String) As Integer
        ' Letters count in base 26 with A as 1 and digits are skipped, so AA2 gives 1×26+1 = 27,
        ' $B$3 gives 2 and a reference without letters gives 0.
        Dim n = 0
        For Each c In ref.ToUpper()
            If Char.IsLetter(c) Then n = n * 26 + (AscW(c) - 64)
        Next
        Return n
    End Function

    ''' <summary>
    ''' The text of a cell as Excel would show it before formatting: shared and inline strings
    ''' resolved, numbers as stored, a formula as "=" and its text; Nothing when the cell is absent.
    ''' </summary>
    Function CellText(wsPart As WorksheetPart, ref As String) As String
        ' References are compared exactly, so a lower-case a2 finds no cell.
        Dim cell = wsPart.Worksheet.Descendants(Of Cell)().FirstOrDefault(Function(c) c.CellReference.Value = ref)
        If cell Is Nothing Then Return Nothing
        ' The formula is checked first, so E2=#1|=SUM(F2:F$9), which has both a value and a
        ' formula, reads as =SUM(F2:F$9).
        If cell.CellFormula IsNot Nothing Then Return "=" & cell.CellFormula.Text
        If cell.CellValue Is Nothing OrElse cell.CellValue.Text = "" Then Return ""
        If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString Then
            ' The index stored in the cell is looked up in the shared string table of the workbook
            ' that owns the sheet.
            Dim sst = wsPart.GetParentParts().OfType(Of WorkbookPart)().First().SharedStringTablePart.SharedStringTable
            Return sst.Elements(Of SharedStringItem)().ElementAt(Integer.Parse(cell.CellValue.Text)).InnerText
        End If
        Return cell.CellValue.Text
    End Function

    Function SheetPart(doc As SpreadsheetDocument, Optional name As String = "Sheet1") As WorksheetPart
        ' First throws when no sheet has the name.
        Dim sheet = doc.WorkbookPart.Workbook.Descendants(Of Sheet)().First(Function(s) s.Name.Value = name)
        Return CType(doc.WorkbookPart.GetPartById(sheet.Id.Value), WorksheetPart)
    End Function

    Function NewFolder() As String
        ' A new folder under the temp path, named from the first eight characters of a new GUID.
        Dim dir = Path.Combine(Path.GetTempPath(), "xlrg-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
