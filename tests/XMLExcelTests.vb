Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Validation
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

''' <summary>
''' The Excel module as the report engine calls it, on workbooks made here.
''' </summary>
Public Class XMLExcelTests

    ''' <summary>
    ''' The field takes item index of each record into the cell at row and column, both counted from
    ''' 1, so row 2 and column 1 is A2.
    ''' </summary>
    Private Function Field(index As Short, type As XMLExcel.DataTypeValues, row As Integer, column As Integer) As XMLExcel.FieldStruct
        Dim f As New XMLExcel.FieldStruct With {.Index = index, .Type = type}
        f.Cell.RowIndex = row
        f.Cell.ColumnIndex = column
        Return f
    End Function

    ''' <summary>
    ''' Adds a table over the range, its columns named by the header cells, as Excel names it.
    ''' </summary>
    Private Sub AddTable(ws As WorksheetPart, reference As String, id As UInteger)
        ' Each table column is named by the text of its header cell in the range's first row, and
        ' an absent header cell leaves the name Nothing; TableParts is created with a count of 0
        ' on first use and counted up for each table.
        Dim rg = XMLExcel.XLGetRange(reference)
        Dim part = ws.AddNewPart(Of TableDefinitionPart)()
        Dim columns As New TableColumns() With {.Count = CUInt(rg.Width)}
        For c = 0 To rg.Width - 1
            columns.Append(New TableColumn() With {.Id = CUInt(c + 1), .Name = CellText(ws, XMLExcel.CellIndexToAddress(CUInt(rg.BeginCell.RowIndex), CUInt(rg.BeginCell.ColumnIndex + c)))})
        Next
        part.Table = New Table(New AutoFilter() With {.Reference = reference}, columns) With {.Id = id, .Name = "Table" & id, .DisplayName = "Table" & id, .Reference = reference}
        Dim tableParts = ws.Worksheet.GetFirstChild(Of TableParts)()
        If tableParts Is Nothing Then tableParts = ws.Worksheet.AppendChild(New TableParts() With {.Count = 0UI})
        tableParts.Append(New TablePart() With {.Id = ws.GetIdOfPart(part)})
        tableParts.Count.Value += 1UI
    End Sub

    ''' <summary>
    ''' The column definitions of the sheet as "min-max", joined with spaces.
    ''' </summary>
    Private Function ColumnSpans(ws As WorksheetPart) As String
        ' Definitions over columns 4 to 5 and 7 give "4-5 7-7".
        Return String.Join(" ", ws.Worksheet.Descendants(Of Column)().Select(Function(c) c.Min.Value & "-" & c.Max.Value))
    End Function

    <Fact>
    Public Sub RecordsPutByRowAndByColumnLandWithTheirTypes()
        ' A2 and F1 already hold x, so the first record of each layout writes over a cell that
        ' exists.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A1=Head", "A2=x", "F1=x"))
        ' Two records of three items; VB date literals are month first, so these are 5 January and
        ' 6 February 2024, whose serials are 45296 and 45328.
        Dim data(,) As Object = {{"apple", 3.5, #1/5/2024#}, {"pear", 5, #2/6/2024#}}
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            Dim byRow = {Field(0, XMLExcel.DataTypeValues.StringType, 2, 1), Field(1, XMLExcel.DataTypeValues.NumericType, 2, 2), Field(2, XMLExcel.DataTypeValues.DateType, 2, 3)}
            ' The null record is put on the same fields before the data, and the assertions then
            ' find the first record in A2:C2 and the second one row down.
            XMLExcel.XLPutNullRecord(ws, byRow)
            XMLExcel.XLPutDataByRow(ws, data, 2, byRow, New XMLExcel.RangeStruct("", 2, 1, 2, 3))
            Dim byColumn = {Field(0, XMLExcel.DataTypeValues.StringType, 1, 6), Field(1, XMLExcel.DataTypeValues.NumericType, 2, 6), Field(2, XMLExcel.DataTypeValues.DateType, 3, 6)}
            XMLExcel.XLPutNullRecord(ws, byColumn)
            ' By column, the second record lands one column right of the first, in G1:G3.
            XMLExcel.XLPutDataByColumn(ws, data, 2, byColumn, New XMLExcel.RangeStruct("", 1, 6, 3, 6))

            Assert.Equal({"apple", "3.5", "45296", "pear", "5", "45328"}, {"A2", "B2", "C2", "A3", "B3", "C3"}.Select(Function(r) CellText(ws, r)))
            Assert.Equal({"apple", "3.5", "45296", "pear", "5", "45328"}, {"F1", "F2", "F3", "G1", "G2", "G3"}.Select(Function(r) CellText(ws, r)))
            Dim cells = ws.Worksheet.Descendants(Of Cell)().ToDictionary(Function(c) c.CellReference.Value)
            ' The text in G1 is a shared string, and the number in G2 is either untyped or typed
            ' Number, both of which read as a number.
            Assert.Equal(CellValues.SharedString, cells("G1").DataType.Value)
            Assert.True(cells("G2").DataType Is Nothing OrElse cells("G2").DataType.Value = CellValues.Number)
        End Using
    End Sub

    <Fact>
    Public Sub InsertingRowsMovesRowsMergesFormulasAndNamesBelow()
        ' B5 lies below the Total formula that refers to it, so the move of that reference shows,
        ' along with a merge on row 5 and a defined name on A4.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A2=x", "B2=#1", "A3=y", "A4=Total", "B4=|=SUM(B2:B3)+B5", "B5=#7"), {"Tot=Sheet1!$A$4"})
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            ws.Worksheet.AppendChild(New MergeCells(New MergeCell() With {.Reference = "A5:C5"}))
            ' Every row from 2 down moves two rows: x and 1 go to row 4, Total to row 6, 7 to B7,
            ' the merge to A7:C7 and Tot to $A$6, while SUM(B2:B3) is left as written.
            XMLExcel.XLInsertRowsFrom(ws, 2, 3, 4, 1, True)

            Assert.Equal({"x", "1", "y", "Total", "=SUM(B2:B3)+B7", "7"}, {"A4", "B4", "A5", "A6", "B6", "B7"}.Select(Function(r) CellText(ws, r)))
            Assert.Equal("A7:C7", ws.Worksheet.Descendants(Of MergeCell)().Single().Reference.Value)
            Assert.Equal("Sheet1!$A$6", doc.WorkbookPart.Workbook.Descendants(Of DefinedName)().Single().Text)
            ' No two rows may share an index after the move.
            Assert.Equal(ws.Worksheet.Descendants(Of Row)().Count(), ws.Worksheet.Descendants(Of Row)().Select(Function(r) r.RowIndex.Value).Distinct().Count())
        End Using
    End Sub

    <Fact>
    Public Sub CopyingARangeByRowCopiesItsCells()
        ' C2 and C5 lie outside the copied range A2:B2, so C5 keeps its own text and C2's keep is
        ' not copied.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A2=a", "B2=#2", "C2=keep", "C5=other", "E2=#1|=SUM(F2:F$9)"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            XMLExcel.XLCopyRangeByRow(ws, XMLExcel.XLGetRange("A2:B2"), 5)
            Assert.Equal({"a", "2", "other"}, {"A5", "B5", "C5"}.Select(Function(r) CellText(ws, r)))
            ' A range whose end row is absolute keeps that end and moves its begin.
            XMLExcel.XLCopyRangeByRow(ws, XMLExcel.XLGetRange("E2:E2"), 3)
            Assert.Equal("=SUM(F3:F$9)", CellText(ws, "E3"))
            ' Rows taken out of the sheet for a range keep only the range's cells.
            Dim rows As New List(Of Row)
            ' Row 2 also holds C2 and E2, and the collected row leaves both out.
            XMLExcel.XLRemoveRowsToSource(ws, {}, XMLExcel.XLGetRange("A2:B2"), True, rows)
            Assert.Equal({"A2", "B2"}, rows.Single().Elements(Of Cell)().Select(Function(c) c.CellReference.Value))
        End Using
    End Sub

    ''' <summary>
    ''' A workbook with a 20 by 2 pixel picture at each "row,column", anchored as anchorType says.
    ''' </summary>
    Private Function PictureBook(anchorType As Short, ParamArray cells As String()) As String
        ' Every picture uses the same 20 by 2 pixel PNG saved in the workbook's folder, and every
        ' cell format is set to font 0 before the first insert.
        Dim dir = NewFolder()
        Using bmp As New System.Drawing.Bitmap(20, 2)
            bmp.Save(Path.Combine(dir, "p.png"), System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim file = CreateWorkbook(Path.Combine(dir, "w.xlsx"), OneSheet("A1=x"))
        Using doc = SpreadsheetDocument.Open(file, True)
            For Each cf In doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.Elements(Of CellFormat)()
                cf.FontId = 0UI
            Next
            For Each cell In cells
                ' Each cell is "row,column" with both parts counted from 1, so "2,6" puts the
                ' picture at F2.
                XMLExcel.XLInsertImage(SheetPart(doc), UInteger.Parse(cell.Split(","c)(0)), UInteger.Parse(cell.Split(","c)(1)), Path.Combine(dir, "p.png"), anchorType)
            Next
        End Using
        Return file
    End Function

    Private Function Anchors(ws As WorksheetPart) As Xdr.TwoCellAnchor()
        ' Only two-cell anchors are returned, in document order; a sheet without a drawing part
        ' makes this throw.
        Return ws.DrawingsPart.WorksheetDrawing.Elements(Of Xdr.TwoCellAnchor)().ToArray()
    End Function

    <Fact>
    Public Sub DeletingColumnsLeavesAnAbsolutePictureWhereItIs()
        ' With anchor type 2, deleting a row or column before or under the picture must leave its
        ' anchor XML exactly as it was, offsets included.
        Using doc = SpreadsheetDocument.Open(PictureBook(2, "2,6"), True)
            Dim ws = SheetPart(doc)
            Dim anchor = Anchors(ws).Single()
            ' Both column offsets grow by 1000, so the picture keeps its width and no longer
            ' starts at a cell edge.
            anchor.FromMarker.ColumnOffset.Text = "1000"
            anchor.ToMarker.ColumnOffset.Text = (Long.Parse(anchor.ToMarker.ColumnOffset.Text) + 1000).ToString()
            Dim before = anchor.OuterXml
            ' The column before the picture, then the column under it.
            XMLExcel.XLDeleteColumns(ws, 5, 5)
            Assert.Equal(before, Anchors(ws).Single().OuterXml)
            XMLExcel.XLDeleteColumns(ws, 6, 6)
            Assert.Equal(before, Anchors(ws).Single().OuterXml)
            ' The row above the picture, then the row under it.
            anchor = Anchors(ws).Single()
            anchor.FromMarker.RowOffset.Text = "1000"
            anchor.ToMarker.RowOffset.Text = (Long.Parse(anchor.ToMarker.RowOffset.Text) + 1000).ToString()
            before = anchor.OuterXml
            XMLExcel.XLDeleteRows(ws, 1, 1)
            Assert.Equal(before, Anchors(ws).Single().OuterXml)
            XMLExcel.XLDeleteRows(ws, 2, 2)
            Assert.Equal(before, Anchors(ws).Single().OuterXml)
        End Using
    End Sub

    <Fact>
    Public Sub CopyingColumnsCopiesThePicturesInThem()
        ' The pictures sit in columns A and C; copying column A onto C adds a third anchor, giving
        ' zero-based marker columns 0, 2 and 2.
        Using doc = SpreadsheetDocument.Open(PictureBook(0, "2,1", "2,3"), True)
            Dim ws = SheetPart(doc)
            XMLExcel.XLCopyColumns(ws, 1, 1, 3)
            Assert.Equal({"0", "2", "2"}, Anchors(ws).Select(Function(a) a.FromMarker.ColumnId.Text))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingRowsShrinksATableByTheRowsItLoses()
        ' Rows 4 and 5 are the table's last two and rows 6 and 7 lie past it, so two rows come off
        ' and A1:A5 becomes A1:A3.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A1=Name", "A2=a", "A3=b", "A4=c", "A5=d"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            AddTable(ws, "A1:A5", 1UI)
            XMLExcel.XLDeleteRows(ws, 4, 7)
            Assert.Equal("A1:A3", ws.TableDefinitionParts.Single().Table.Reference.Value)
        End Using
    End Sub

    <Fact>
    Public Sub TableColumnNamesGoIntoAHeaderRowInItsPlace()
        ' A1 is absent, so AddTable gives the column no name and row 1 does not exist; the update
        ' must make row 1 ahead of rows 2 and 3 and write Column1 into A1.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A2=a", "A3=b"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            AddTable(ws, "A1:A3", 1UI)
            XMLExcel.XLUpdateTableColumnNames(ws)
            Assert.Equal({1UI, 2UI, 3UI}, ws.Worksheet.Descendants(Of Row)().Select(Function(r) r.RowIndex.Value))
            Assert.Equal("Column1", CellText(ws, "A1"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyingColumnsClearsTheDefinitionsUnderEveryCopy()
        ' Column B's definition is collapsed, C has its own and D and E share one; copying B twice
        ' fills C and D, and the spans end as 2, 3, 4 and 5, with the one over D and E split.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A1=Name", "B1=x"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            ws.Worksheet.InsertBefore(New Columns(New Column() With {.Min = 2UI, .Max = 2UI, .Width = 20, .CustomWidth = True, .Collapsed = True},
                                                  New Column() With {.Min = 3UI, .Max = 3UI, .Width = 30, .CustomWidth = True},
                                                  New Column() With {.Min = 4UI, .Max = 5UI, .Width = 25, .CustomWidth = True}), ws.Worksheet.GetFirstChild(Of SheetData)())
            XMLExcel.XLCopyColumns(ws, 2, 2, 3, 2)
            Assert.Equal({"2:2", "3:3", "4:4", "5:5"}, ws.Worksheet.Descendants(Of Column)().Select(Function(c) c.Min.Value & ":" & c.Max.Value))
            Assert.Equal({"x", "x", "x"}, {"B1", "C1", "D1"}.Select(Function(r) CellText(ws, r)))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingARangeDropsTheMergesItsShiftWouldTear()
        ' The deleted cells are B2:C2 and the cells below them move up a row: A5:B5 and C6:D6 each
        ' reach a column outside B:C and would be torn, so they go, while B7:C7 lies inside and
        ' becomes B6:C6.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("B2=x", "C2=#0", "A5=a", "B5=b", "C6=c", "D6=d", "B7=e"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            ws.Worksheet.AppendChild(New MergeCells(New MergeCell() With {.Reference = "A5:B5"}, New MergeCell() With {.Reference = "C6:D6"}, New MergeCell() With {.Reference = "B7:C7"}) With {.Count = 3UI})
            XMLExcel.XLDeleteRangeByRow(ws, 2, 2, 2, 3)
            Assert.Equal({"B6:C6"}, ws.Worksheet.Descendants(Of MergeCell)().Select(Function(m) m.Reference.Value))
        End Using
        file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("B2=x", "B3=#0", "D1=a", "D2=b", "E3=c", "E4=d", "F2=e"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            ws.Worksheet.AppendChild(New MergeCells(New MergeCell() With {.Reference = "D1:D2"}, New MergeCell() With {.Reference = "E3:E4"}, New MergeCell() With {.Reference = "F2:G3"}) With {.Count = 3UI})
            ' Here B2:B3 goes and the cells to its right move left a column: D1:D2 and E3:E4 each
            ' reach a row outside 2:3 and are dropped, while F2:G3 lies within and becomes E2:F3.
            XMLExcel.XLDeleteRangeByColumn(ws, 2, 2, 3, 2)
            Assert.Equal({"E2:F3"}, ws.Worksheet.Descendants(Of MergeCell)().Select(Function(m) m.Reference.Value))
        End Using
    End Sub

    <Fact>
    Public Sub CellsTakeDatesAndNumbersWithADecimalPointInColumnOrder()
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A1=x", "Y1=a", "AA1=c"))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture writes decimals with a comma, yet the stored values must read 45296.5 and
        ' 3.5; the old culture is restored in Finally so later tests, which run one at a time, do
        ' not see it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Using doc = SpreadsheetDocument.Open(file, True)
                Dim ws = SheetPart(doc)
                ' Noon adds half a day to the serial, hence the .5.
                XMLExcel.XLInsertDateIntoCell(ws, New XMLExcel.CellStruct With {.RowIndex = 2, .ColumnIndex = 1}, #1/5/2024 12:00:00 PM#)
                XMLExcel.XLInsertOtherIntoCell(ws, New XMLExcel.CellStruct With {.RowIndex = 2, .ColumnIndex = 2}, 3.5)
                Assert.Equal({"45296.5", "3.5"}, {CellText(ws, "A2"), CellText(ws, "B2")})
                ' Column 27 is AA, and its cell must come after B2, where comparing references as
                ' text would put AA2 first.
                XMLExcel.XLInsertStringIntoCell(ws, New XMLExcel.CellStruct With {.RowIndex = 2, .ColumnIndex = 27}, "z")
                Assert.Equal({"A2", "B2", "AA2"}, ws.Worksheet.Descendants(Of Row)().Last().Elements(Of Cell)().Select(Function(c) c.CellReference.Value))
                ' The missing header cell of a table is made between its neighbours.
                AddTable(ws, "Y1:AA2", 1UI)
                ' Z1 is absent, so AddTable leaves the table's middle column without a name.
                XMLExcel.XLUpdateTableColumnNames(ws)
                Assert.Equal({"A1", "Y1", "Z1", "AA1"}, ws.Worksheet.Descendants(Of Row)().First().Elements(Of Cell)().Select(Function(c) c.CellReference.Value))
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub CopiedTablesTakeIdsAndNamesNoOtherTableHas()
        ' Sheet1 holds Table1 with id 1 and Sheet2 holds Table2 with id 2, so the table copied
        ' with Sheet1's rows must get an id and a name that differ from both, including the one on
        ' the other sheet.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), New Dictionary(Of String, String()) From {{"Sheet1", {"A1=Name", "A2=x"}}, {"Sheet2", {"A1=Code", "A2=y"}}})
        Using doc = SpreadsheetDocument.Open(file, True)
            AddTable(SheetPart(doc), "A1:A2", 1UI)
            AddTable(SheetPart(doc, "Sheet2"), "A1:A2", 2UI)
            XMLExcel.XLCopyRows(SheetPart(doc), 1, 2, 5)
            Dim tables = doc.WorkbookPart.WorksheetParts.SelectMany(Function(w) w.TableDefinitionParts).Select(Function(p) p.Table).ToArray()
            Assert.Equal(3, tables.Select(Function(t) t.Id.Value).Distinct().Count())
            Assert.Equal(3, tables.Select(Function(t) t.Name.Value).Distinct().Count())
        End Using
    End Sub

    <Fact>
    Public Sub InsertingCellsUnderOrBesidePartOfATableFails()
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A1=Name", "B1=Qty", "C1=Note", "A2=x", "B2=#1", "C2=y"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            ' The table reaches row 4 while the cells stop at row 2, so rows 3 and 4 lie inside it
            ' without cells.
            AddTable(ws, "A1:C4", 1UI)
            ' Rows in a column inside the table's columns; rows from inside the table past its end.
            Assert.Throws(Of ArgumentException)(Sub() XMLExcel.XLInsertRangeByRowFrom(ws, XMLExcel.XLGetRange("B2:B2"), 3))
            Assert.Throws(Of ArgumentException)(Sub() XMLExcel.XLInsertRangeByRowFrom(ws, XMLExcel.XLGetRange("A2:B2"), 3, 3))
            ' Columns in a row inside the table's rows; columns from its last column past it.
            Assert.Throws(Of ArgumentException)(Sub() XMLExcel.XLInsertRangeByColumnFrom(ws, XMLExcel.XLGetRange("B2:B2"), 3))
            Assert.Throws(Of ArgumentException)(Sub() XMLExcel.XLInsertRangeByColumnFrom(ws, XMLExcel.XLGetRange("C1:C1"), 3, 2))
            ' Each refused call must throw before it changes the table, so its reference is still
            ' A1:C4.
            Assert.Equal("A1:C4", ws.TableDefinitionParts.Single().Table.Reference.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ColumnDefinitionsFollowCopiedAndDeletedColumns()
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A1=x", "B1=y"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            ' InsertBefore returns the new Columns element, which later steps append to and clear.
            Dim columns = ws.Worksheet.InsertBefore(New Columns(New Column() With {.Min = 3UI, .Max = 5UI, .Width = 30, .CustomWidth = True}), ws.Worksheet.GetFirstChild(Of SheetData)())
            ' A definition from the first column copied over, and one around it.
            XMLExcel.XLCopyColumns(ws, 2, 2, 3)
            ' Column B has no definition, so copying it onto C takes C out of 3-5, leaving 4-5.
            Assert.Equal("4-5", ColumnSpans(ws))
            columns.Append(New Column() With {.Min = 7UI, .Max = 9UI, .Width = 30, .CustomWidth = True})
            ' Copying onto 8, inside 7-9, cuts a hole and leaves 7-7 and 9-9.
            XMLExcel.XLCopyColumns(ws, 2, 2, 8)
            Assert.Equal("4-5 7-7 9-9", ColumnSpans(ws))
            ' Deleted from its first column, it keeps its other columns.
            XMLExcel.XLDeleteColumns(ws, 4, 4)
            ' Column 4 goes, so 4-5 keeps only its old column 5, now 4, and 7 and 9 move down to 6
            ' and 8.
            Assert.Equal("4-4 6-6 8-8", ColumnSpans(ws))
            ' A collapsed definition around the copied column is copied to its destination.
            columns.RemoveAllChildren()
            columns.Append(New Column() With {.Min = 1UI, .Max = 3UI, .Width = 25, .CustomWidth = True, .Collapsed = True})
            ' Column 5 has no definition before the copy and holds one of its own after it, while
            ' 1-3 stays whole.
            XMLExcel.XLCopyColumns(ws, 2, 2, 5)
            Assert.Equal("1-3 5-5", ColumnSpans(ws))
        End Using
    End Sub

    <Fact>
    Public Sub PageBreaksGoAfterEveryConditionalFormatting()
        ' Two conditional formattings are added after the sheet data; the validator reports any
        ' element out of the schema's order, so an empty result means both break lists were placed
        ' after them.
        Dim file = CreateWorkbook(Path.Combine(NewFolder(), "w.xlsx"), OneSheet("A1=#1", "A2=#2"))
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim ws = SheetPart(doc)
            For i = 1 To 2
                ws.Worksheet.Append(New ConditionalFormatting(New ConditionalFormattingRule(New Formula("A" & i & ">1")) With {.Type = ConditionalFormatValues.Expression, .Priority = i}) With {.SequenceOfReferences = New ListValue(Of StringValue)() With {.InnerText = "A" & i}})
            Next
            XMLExcel.XLInsertColumnPageBreak(ws, 2)
            XMLExcel.XLInsertRowPageBreak(ws, 2)
            Assert.Empty(New OpenXmlValidator().Validate(ws))
        End Using
    End Sub

    <Fact>
    Public Sub PicturesAreReadFromAReadOnlyFile()
        Dim dir = NewFolder()
        Dim png = Path.Combine(dir, "p.png")
        Using bmp As New System.Drawing.Bitmap(20, 10)
            bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        IO.File.SetAttributes(png, FileAttributes.ReadOnly)
        Dim file = CreateWorkbook(Path.Combine(dir, "w.xlsx"), OneSheet("A1=x"))
        ' An administrator may open a read-only file for writing, so the picture is also held
        ' open by a reader that lets others only read it.
        Using doc = SpreadsheetDocument.Open(file, True), reader As New FileStream(png, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim ws = SheetPart(doc)
            ' The insert has to open the picture with read access only to succeed while the reader
            ' holds it, and the single anchor shows the picture was added.
            XMLExcel.XLInsertImage(ws, 2, 2, png, 0, True)
            Assert.Single(ws.DrawingsPart.WorksheetDrawing.Elements(Of Xdr.TwoCellAnchor)())
        End Using
    End Sub

    <Fact>
    Public Sub RangesAndColumnNamesAreParsed()
        ' B3 to D7 after a quoted sheet name gives rows 3 and 7, columns 2 and 4, a height of
        ' 7-3+1 = 5 and a width of 4-2+1 = 3.
        Dim range = XMLExcel.XLGetRange("'My Sheet'!$B$3:D7")
        Assert.Equal({3, 2, 7, 4, 5, 3}, {range.BeginCell.RowIndex, range.BeginCell.ColumnIndex, range.EndCell.RowIndex, range.EndCell.ColumnIndex, range.Height, range.Width})
        Assert.True(range.BeginCell.IsAbsoluteRow)
        Assert.True(XMLExcel.XLGetRange("2:3").IsEntireRow)
        ' An entire-row range with its sheet name and $ signs is written back exactly as it was
        ' read.
        Assert.Equal("Sheet1!$3:$5", XMLExcel.XLRangeToString(XMLExcel.XLGetRange("Sheet1!$3:$5")))
        Assert.True(XMLExcel.XLGetRange("B:C").IsEntireColumn)
        ' Column names count in base 26 with A as 1, so 28 is 1×26+2, AB, and 16384 is XFD, the
        ' last column a sheet can have; the name is read back without regard to case.
        Assert.Equal({"A", "Z", "AB", "XFD"}, {1, 26, 28, 16384}.Select(Function(n) XMLExcel.ColumnNumberToName(n)))
        Assert.Equal(16384UI, XMLExcel.ColumnNameToNumber("xfd"))
    End Sub

End Class
