Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Validation
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

''' <summary>
''' REPORT with images, page breaks, no data, and a template whose merges, tables, formulas,
''' names, breaks and pictures follow the rows and columns that move.
''' </summary>
Public Class ReportLayoutTests

    Private Function NewData(Optional where As String = "") As String
        Dim dir = NewFolder()
        ' Five rows in three groups: a (apple, pear), b (plum) and c (fig, kiwi). The rows with
        ' qty 3, 7 and 11 name p.png; the others have an empty pic.
        Execute(dir, "create table t (g text, name text, qty integer, pic text)",
                "insert into t values ('a', 'apple', 3, 'p.png'), ('a', 'pear', 5, ''), ('b', 'plum', 7, 'p.png'), ('c', 'fig', 9, ''), ('c', 'kiwi', 11, 'p.png')")
        ' A 200 by 2 pixel PNG, wide but short, used for every picture.
        Using bmp As New System.Drawing.Bitmap(200, 2)
            bmp.Save(Path.Combine(dir, "p.png"), System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Return dir
    End Function

    ''' <summary>
    ''' Writes t.xlsx with the cells and a sheetFormatPr with no default column width, then adds
    ''' what each spec names, as Excel writes it: a merge
    ''' "B2:C2", a table "T:A1:B3" named by its header cells, a row break "B:4" (above row 5, before any table), a
    ''' column width "W:column,width" (before any picture), a picture "P:row,column" or a defined name "N:D=Sheet1!$A$1".
    ''' </summary>
    Private Sub Template(dir As String, cells As String(), ParamArray specs As String())
        ' N: specs become defined names of the workbook; every other spec is added to the first
        ' sheet below.
        Dim file = CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet(cells), specs.Where(Function(n) n.StartsWith("N:")).Select(Function(n) n.Substring(2)).ToArray())
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            ' Inserted before SheetData, the position the schema gives sheetFormatPr.
            ws.Worksheet.InsertBefore(New SheetFormatProperties() With {.DefaultRowHeight = 15}, ws.Worksheet.GetFirstChild(Of SheetData)())
            For Each cf In doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.Elements(Of CellFormat)()
                ' Every cell format is set to font 0.
                cf.FontId = 0UI
            Next
            For Each spec In specs
                Dim value = spec.Substring(2)
                If spec.StartsWith("T:") Then
                    ' Table column names are read from row 1, across the range's width, whatever
                    ' row the range itself starts on.
                    Dim rg = XMLExcel.XLGetRange(value)
                    Dim part = ws.AddNewPart(Of TableDefinitionPart)()
                    Dim columns As New TableColumns() With {.Count = CUInt(rg.Width)}
                    For c = 0 To rg.Width - 1
                        columns.Append(New TableColumn() With {.Id = CUInt(c + 1), .Name = CellText(ws, XMLExcel.CellIndexToAddress(1UI, CUInt(rg.BeginCell.ColumnIndex + c)))})
                    Next
                    ' The autofilter and the table cover the same range.
                    part.Table = New Table(New AutoFilter() With {.Reference = value}, columns) With {.Id = 1UI, .Name = "T1", .DisplayName = "T1", .Reference = value}
                    ws.Worksheet.Append(New TableParts(New TablePart() With {.Id = ws.GetIdOfPart(part)}) With {.Count = 1UI})
                ElseIf spec.StartsWith("B:") Then
                    ' One manual break with Max 16383, the last column index. Inserting it before
                    ' TableParts keeps the schema's element order.
                    ws.Worksheet.InsertBefore(New RowBreaks(New Break() With {.Id = UInteger.Parse(value), .Max = 16383UI, .ManualPageBreak = True}) With {.Count = 1UI, .ManualBreakCount = 1UI}, ws.Worksheet.GetFirstChild(Of TableParts)())
                ElseIf spec.StartsWith("W:") Then
                    Dim cols = ws.Worksheet.GetFirstChild(Of Columns)()
                    If cols Is Nothing Then cols = ws.Worksheet.InsertBefore(New Columns(), ws.Worksheet.GetFirstChild(Of SheetData)())
                    ' Min and Max are the same column, so each W: spec sets the width of exactly
                    ' one column.
                    cols.Append(New Column() With {.Min = UInteger.Parse(value.Split(","c)(0)), .Max = UInteger.Parse(value.Split(","c)(0)), .Width = Integer.Parse(value.Split(","c)(1)), .CustomWidth = True})
                ElseIf spec.StartsWith("P:") Then
                    XMLExcel.XLInsertImage(ws, UInteger.Parse(value.Split(","c)(0)), UInteger.Parse(value.Split(","c)(1)), Path.Combine(dir, "p.png"), 0)
                ElseIf Not spec.StartsWith("N:") Then
                    Dim merges = ws.Worksheet.GetFirstChild(Of MergeCells)()
                    ' MergeCells goes right after SheetData, and its Count is raised with each
                    ' merge appended.
                    If merges Is Nothing Then merges = ws.Worksheet.InsertAfter(New MergeCells() With {.Count = 0UI}, ws.Worksheet.GetFirstChild(Of SheetData)())
                    merges.Append(New MergeCell() With {.Reference = spec})
                    merges.Count.Value += 1UI
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Merges, table, break ids, picture anchors as "row,column" (zero-based), formulas and
    ''' names of the report's first sheet, each list joined with spaces, once the report is
    ''' found valid and its rows in order.
    ''' </summary>
    Private Function Layout(dir As String) As String()
        Using doc = OpenReport(dir)
            ' The validator must report no schema errors, so every element the run moved or
            ' changed stays valid.
            Assert.Empty(New OpenXmlValidator().Validate(doc))
            Dim ws = SheetPart(doc)
            Dim rows = ws.Worksheet.Descendants(Of Row)().Select(Function(r) r.RowIndex.Value).ToArray()
            ' Equal to their own distinct sorted list, so the row indexes must be strictly
            ' ascending.
            Assert.Equal(rows.Distinct().OrderBy(Function(r) r), rows)
            Dim drawing = ws.Worksheet.GetFirstChild(Of Drawing)()
            ' A sheet without a drawing gives no anchors. Each anchor is read from its zero-based
            ' from-marker.
            Dim anchors = If(drawing Is Nothing, {}, CType(ws.GetPartById(drawing.Id.Value), DrawingsPart).WorksheetDrawing.Elements(Of Xdr.TwoCellAnchor)().Select(Function(a) a.FromMarker.RowId.Text & "," & a.FromMarker.ColumnId.Text).ToArray())
            ' The six strings come in a fixed order (merges, tables, breaks, anchors, formulas,
            ' names), and the tests index into it.
            Return {String.Join(" ", ws.Worksheet.Descendants(Of MergeCell)().Select(Function(m) m.Reference.Value)),
                    String.Join(" ", ws.TableDefinitionParts.Select(Function(p) p.Table.Reference.Value)),
                    String.Join(" ", ws.Worksheet.Descendants(Of Break)().Select(Function(b) b.Id.Value.ToString())),
                    String.Join(" ", anchors),
                    String.Join(" ", ws.Worksheet.Descendants(Of CellFormula)().Select(Function(f) f.Text)),
                    String.Join(" ", doc.WorkbookPart.Workbook.Descendants(Of DefinedName)().Select(Function(n) n.Text))}
        End Using
    End Function

    <Fact>
    Public Sub ImageFieldsGetAPictureInTheirCellPerRecord()
        Dim dir = NewData()
        ' The table spans the header row and the one record row. B2's W20 H10 gives the size for
        ' the image field pic.
        Template(dir, {"A1=Name", "B1=Pic", "A2=x", "B2=W20 H10", "A3=end"}, "T:A1:B2", "P:3,1")
        ' qty < 9 selects apple (p.png), pear (empty pic) and plum (p.png). The three records fill
        ' rows 2 to 4, and end moves to A5.
        Dim log = RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B2 IMAGE=pic) select name, pic from t where qty < 9")
        Assert.DoesNotContain("Error", log)
        ' The image field's cell holds no text.
        Assert.Equal({"apple", "", "pear", "plum", "end"}, Cells(dir, "A2", "B2", "A3", "A4", "A5"))
        ' Besides the template's picture, there is one anchor per record that has a file: apple at
        ' row 1 and plum at row 3, both in column 1. Pear's empty pic gives no picture.
        Assert.Equal("2,0 1,1 3,1", Layout(dir)(3))
        Using doc = OpenReport(dir)
            Dim size = SheetPart(doc).DrawingsPart.WorksheetDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents)().Last()
            ' Extents are in EMU, 12700 per point, so 254000 and 127000 are the 20 and 10 points
            ' of W20 H10.
            Assert.Equal({254000L, 127000L}, {size.Cx.Value, size.Cy.Value})
        End Using
        ' A picture wider than a default column ends inside its own widened column.
        Template(dir, {"A1=Name", "B1=Pic", "A2=x"}, "W:2,30")
        Assert.DoesNotContain("Error", RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B2 IMAGE=pic) select name, pic from t where qty = 3"))
        Using doc = OpenReport(dir)
            Assert.Equal("1", SheetPart(doc).DrawingsPart.WorksheetDrawing.Descendants(Of Xdr.ToMarker)().Single().ColumnId.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ImageFieldsOfGroupsAndOfAnEmptyResult()
        Dim dir = NewData()
        Template(dir, {"A1=Name", "A2=g", "B2=MAS", "C2=x", "A3=end"})
        ' pic is the missing none.png for group a and p.png for the other groups, and GROUP=g,pic
        ' groups the records by picture too.
        Dim log = RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B2,C2 GROUP=g,pic IMAGE=pic) select g, case g when 'a' then 'none.png' else 'p.png' end as pic, name from t where qty < 9")
        ' Exactly one error: group a's two records share a single failed insert.
        Assert.Equal(1, log.Split({"Error"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("Failed to insert the image file", log)
        ' Group b's plum lands on row 4, zero-based 3, in column B, and group a gets no picture.
        Assert.Equal("3,1", Layout(dir)(3))
        Template(dir, {"A1=Name", "A2=g", "A3=x", "B3=MAS", "A4=end"})
        ' No rows with DELRANGE deletes rows 2 and 3, the whole range, so end rises to A2.
        Assert.DoesNotContain("Error", RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,A3,B3 GROUP=g IMAGE=pic NODATA=DELRANGE) select g, name, pic from t where 0"))
        Assert.Equal({"end"}, Cells(dir, "A2"))
        Template(dir, {"A1=Name", "B1=g", "C1=x", "C2=MAS", "D1=end"}, "P:1,6")
        ' By columns, the empty result deletes columns B and C: end moves from D1 to B1, and the
        ' picture moves two columns left.
        Assert.DoesNotContain("Error", RunReport(dir, "@1 = REPORT(SHEET=Sheet1 FILLORDER=COL CELL=B1,C1,C2 GROUP=g IMAGE=pic NODATA=DELRANGE) select g, name, pic from t where 0"))
        Assert.Equal({"end", "0,3"}, {Cells(dir, "B1")(0), Layout(dir)(3)})
    End Sub

    <Fact>
    Public Sub PageBreaksByRecordsAndByGroups()
        Dim dir = NewData()
        Template(dir, {"A1=Name", "A2=x", "A3=end"})
        ' A break after every 2 records in rows 2 to 6 gives ids 3 and 5, an id being the row the
        ' break follows. No break follows the last record.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2 PAGEBREAK=2) select name from t")
        Assert.Equal("3 5", Layout(dir)(2))
        Template(dir, {"A1=Name", "A2=g", "A3=x", "A4=end"})
        ' Group rows: a at 2 (apple 3, pear 4), b at 5 (plum 6), c at 7 (fig 8, kiwi 9). 1G breaks
        ' after each group but the last, so after rows 4 and 6.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,A3 GROUP=g PAGEBREAK=1G) select g, name from t")
        Assert.Equal("4 6", Layout(dir)(2))
        Template(dir, {"A1=Name", "B1=x", "C1=end"})
        ' By columns the records fill B to F, and the breaks follow columns 3 and 5.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 FILLORDER=COL CELL=B1 PAGEBREAK=2R) select name from t")
        Assert.Equal("3 5", Layout(dir)(2))
    End Sub

    <Fact>
    Public Sub NoDataDeletesTheRangeOrTheSheet()
        Dim dir = NewData()
        Template(dir, {"A1=Name", "A2=x", "B2=#0", "A3=Total", "B3=|=SUM(B2:B2)+1"})
        ' No rows with DELRANGE deletes row 2, so Total rises to A2 and the SUM over the deleted
        ' B2 becomes #REF!.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B2 NODATA=DELRANGE) select name, qty from t where 0")
        Assert.Equal({"Total", "SUM(#REF!)+1"}, {Cells(dir, "A2")(0), Layout(dir)(4)})
        Using doc = SpreadsheetDocument.Open(CreateWorkbook(Path.Combine(dir, "t.xlsx"), New Dictionary(Of String, String()) From {{"Sheet1", {"A1=x"}}, {"Sheet2", {"A1=y"}}}), True)
            ' Sheet2 is the active tab before the run.
            doc.WorkbookPart.Workbook.PrependChild(New BookViews(New WorkbookView() With {.ActiveTab = 1UI}))
        End Using
        ' DELSHEET removes Sheet1, and the log counts it as a success, not as an error.
        Dim log = RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A1 NODATA=DELSHEET) select name from t where 0")
        Assert.DoesNotContain("Error", log)
        Assert.Contains("[1]    Success.", log)
        Using doc = OpenReport(dir)
            Assert.Equal({"Sheet2"}, doc.WorkbookPart.Workbook.Descendants(Of Sheet)().Select(Function(s) s.Name.Value).ToArray())
            Assert.Empty(New OpenXmlValidator().Validate(doc))
            ' With one sheet left, the active tab becomes 0, the only valid index.
            Assert.Equal(0UI, doc.WorkbookPart.Workbook.Descendants(Of WorkbookView)().Single().ActiveTab.Value)
        End Using
    End Sub

    <Fact>
    Public Sub TemplateFollowsInsertedRows()
        Dim dir = NewData()
        ' Two slots of two whole rows each; a third record inserts two rows at row 4.
        Template(dir, {"A1=Name", "B1=Qty", "A2=x", "B3=#0", "A4=x", "B5=#0", "A6=Total", "B6=|=SUM(B2:B5)"},
                 "A2:A3", "A4:A5", "T:A1:B5", "B:6", "P:8,1", "N:D=Sheet1!$B$2:$B$5")
        ' Three records for two slots, so COPYRANGE=2:3 copies one two-row slot for plum.
        Assert.DoesNotContain("Error", RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B3 COPYRANGE=2:3 RESERVE=2) select name, qty from t where qty < 9"))
        ' Each record puts its name on a slot's first row and its qty on the second: plum fills A6
        ' and B7, and Total moves to A8.
        Assert.Equal({"apple", "3", "pear", "5", "plum", "7", "Total", ""}, Cells(dir, "A2", "B3", "A4", "B5", "A6", "B7", "A8", "A10"))
        ' The old second slot's merge moves from A4:A5 to A6:A7, and the copy's A4:A5 is appended.
        ' The table, break, SUM range and defined name each grow by the two rows.
        Assert.Equal({"A2:A3 A6:A7 A4:A5", "A1:B7", "8", "9,0", "SUM(B2:B7)", "Sheet1!$B$2:$B$7"}, Layout(dir))
    End Sub

    <Fact>
    Public Sub TemplateFollowsInsertedColumns()
        Dim dir = NewData()
        Template(dir, {"A1=Name", "A3=Qty", "B1=x", "B3=#0", "C1=x", "C3=#0", "D1=Total", "D3=|=SUM(B3:C3)", "F1=T", "G1=U"},
                 "B1:B2", "C1:C2", "E1:E3", "T:F1:G3", "P:1,8", "N:D=Sheet1!$B$1:$C$3")
        ' By columns, three records for two one-column slots, so one column is inserted.
        Assert.DoesNotContain("Error", RunReport(dir, "@1 = REPORT(SHEET=Sheet1 FILLORDER=COL CELL=B1,B3 RESERVE=2) select name, qty from t where qty < 9"))
        ' apple, pear and plum fill B to D, with plum's qty at D3, and Total moves from D1 to E1.
        Assert.Equal({"apple", "pear", "plum", "7", "Total"}, Cells(dir, "B1", "C1", "D1", "D3", "E1"))
        ' C1:C2 and E1:E3 shift one column right, and the copy's C1:C2 is appended. The table, the
        ' SUM and the name widen by one column, and the sheet has no breaks.
        Assert.Equal({"B1:B2 D1:D2 F1:F3 C1:C2", "G1:H3", "", "0,7", "SUM(B3:D3)", "Sheet1!$B$1:$D$3"}, Layout(dir))
        ' The columns inserted for each group and record take the widths of their template columns.
        Template(dir, {"A1=G", "B1=g", "C2=x"}, "W:2,12", "W:3,20")
        ' Column-wise groups with COPYRANGE=C:C: group a takes B, apple C and pear D, then group b
        ' takes E and plum F.
        Assert.DoesNotContain("Error", RunReport(dir, "@1 = REPORT(SHEET=Sheet1 FILLORDER=COL CELL=B1,C2 GROUP=g COPYRANGE=C:C) select g, name from t where qty < 9"))
        Using doc = OpenReport(dir)
            ' Group columns take B's width 12 and record columns take C's width 20.
            Assert.Equal("2:12 3:20 4:20 5:12 6:20", String.Join(" ", SheetPart(doc).Worksheet.Descendants(Of Column)().Select(Function(c) c.Min.Value & ":" & c.Width.Value)))
        End Using
    End Sub

    <Fact>
    Public Sub MoreRecordsThanOneBufferKeepTheirOrderGroupsAndBreaks()
        Dim dir = NewFolder()
        ' 50003 rows with g = (x - 1) / 20000 in integer division: 0 for 1 to 20000, 1 for 20001
        ' to 40000, and 2 for 40001 to 50003.
        Execute(dir, "create table t (g integer, n integer)",
                "with recursive c(x) as (select 1 union all select x + 1 from c where x < 50003) insert into t select (x - 1) / 20000, x from c")
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet("A1=G", "B1=N", "A2=#0", "B2=#0", "A3=end"))
        ' One row per record from row 2 on, with the group value shown only on each group's first
        ' record.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B2 GROUP=g PAGEBREAK=1G) select g, n from t order by n")
        ' Group 1 starts at record 20001 and goes on across the buffer's end at record 50000.
        Assert.Equal({"0", "1", "", "20000", "1", "20001", "", "50001", "50003", "end"},
                     Cells(dir, "A2", "B2", "A3", "B20001", "A20002", "B20002", "A50002", "B50002", "B50004", "A50005"))
        Using doc = OpenReport(dir)
            ' The breaks follow the last rows of groups 0 and 1, rows 20001 and 40001, and none
            ' follows the last group.
            Assert.Equal({20001UI, 40001UI}, SheetPart(doc).Worksheet.Descendants(Of Break)().Select(Function(b) b.Id.Value).ToArray())
        End Using
    End Sub

End Class
