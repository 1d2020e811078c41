''' <summary>
''' REPORT layouts, run end to end from the command-line start.
''' </summary>
Public Class ReportRunTests

    ''' <summary>
    ''' Row 2 is the record template (text x, number 0, text d) and row 3 holds Total with an empty
    ''' value and a formula summing B2, so where Total ends up shows how many rows were inserted.
    ''' </summary>
    Private ReadOnly Template As String() = {"A1=Name", "B1=Qty", "C1=Day", "A2=x", "B2=#0", "C2=d", "A3=Total", "B3=|=SUM(B2:B2)"}

    ''' <summary>
    ''' Each call gets a new folder, so the database and t.xlsx start fresh; passing cells replaces
    ''' the whole template, and ordering by qty gives apple 3, pear 5, plum 7.
    ''' </summary>
    Private Function NewData(Optional cells As String() = Nothing) As String
        Dim dir = NewFolder()
        Execute(dir, "create table t (grp text, name text, qty integer, day date)",
                "insert into t values ('A', 'apple', 3, '2024-01-05')",
                "insert into t values ('A', 'pear', 5, '2024-02-06')",
                "insert into t values ('B', 'plum', 7, '2024-03-07')")
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet(If(cells, Template)))
        Return dir
    End Function

    <Fact>
    Public Sub ReportVarByRowInsertsARowPerRecord()
        Dim dir = NewData()
        ' The first of the three records fills row 2 and the other two get rows 3 and 4 inserted
        ' below it, which pushes Total from row 3 to row 5 while its formula text stays
        ' =SUM(B2:B2).
        Dim log = RunReport(dir, "@1 = REPORT(SHEET=Sheet1 TYPE=VAR FILLORDER=ROW CELL=A2,,C2) select name, qty, day from t order by qty")
        Assert.Contains("Returns 3 records", log)
        Assert.DoesNotContain("Error", log)
        ' The blank CELL entry puts qty beside name; dates are serial numbers.
        Assert.Equal({"apple", "3", "45296", "pear", "5", "plum", "7", "45358", "Total", "=SUM(B2:B2)"},
                     Cells(dir, "A2", "B2", "C2", "A3", "B3", "A4", "B4", "C4", "A5", "B5"))
    End Sub

    <Fact>
    Public Sub ReportFixWritesIntoExistingCellsAndCopiesOnlyWithCopyRange()
        Dim dir = NewData()
        ' FIX writes each record one row further down without inserting rows, so C3 gets nothing
        ' from the template.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 TYPE=FIX CELL=A2,B2) select name, qty from t order by qty")
        Assert.Equal({"pear", "5", "", "plum", "7"}, Cells(dir, "A3", "B3", "C3", "A4", "B4"))

        ' With COPYRANGE the template's d in C2 is copied into C3 and C4 beside each written
        ' record.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 TYPE=FIX COPYRANGE=A2:C2 CELL=A2,B2) select name, qty from t order by qty")
        Assert.Equal({"pear", "d", "plum", "d"}, Cells(dir, "A3", "C3", "A4", "C4"))
    End Sub

    <Fact>
    Public Sub ReportVarInsertsWholeRowsForRangeAndCopiesCellsForCopyRange()
        Dim dir = NewData()
        ' RANGE=2:2 inserts a whole row for each further record, moving Total to row 5, yet C3 and
        ' C4 stay empty; only the COPYRANGE run fills them.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 RANGE=2:2 CELL=A2,B2) select name, qty from t order by qty")
        Assert.Equal({"pear", "", "plum", "", "Total"}, Cells(dir, "A3", "C3", "A4", "C4", "A5"))

        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 COPYRANGE=A2:C2 CELL=A2,B2) select name, qty from t order by qty")
        Assert.Equal({"pear", "d", "plum", "d", "Total"}, Cells(dir, "A3", "C3", "A4", "C4", "A5"))
    End Sub

    <Fact>
    Public Sub ReportByColumnInsertsAColumnPerRecord()
        Dim dir = NewData({"A1=Name", "B1=x", "A2=Qty", "B2=#0", "C1=end", "C2=|=SUM(B2:B2)"})
        ' The second field, past the end of the CELL list, goes below the first.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 FILLORDER=COL RANGE=B:B CELL=B1) select name, qty from t order by qty")
        ' Each record takes a column from B on, so end and the formula move two columns right,
        ' from C to E, and the formula text is not rewritten.
        Assert.Equal({"apple", "3", "pear", "5", "plum", "7", "end", "=SUM(B2:B2)"}, Cells(dir, "B1", "B2", "C1", "C2", "D1", "D2", "E1", "E2"))
    End Sub

    <Fact>
    Public Sub RangeCountFillsTheReservedSlotsFirst()
        Dim dir = NewData({"A2=x", "A3=y", "A4=Total"})
        ' The reserved slots are rows 2 and 3: apple and pear overwrite x and y, and only plum
        ' needs an inserted row, which moves Total from A4 to A5.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 RANGECOUNT=2 CELL=A2) select name from t order by qty")
        Assert.Equal({"apple", "pear", "plum", "Total"}, Cells(dir, "A2", "A3", "A4", "A5"))
    End Sub

    <Fact>
    Public Sub GroupsWriteTheirFieldsOncePerGroup()
        ' Group and detail in one row: each record takes the same range.
        Dim dir = NewData({"A2=g", "B2=n", "C2=#0", "A3=Total"})
        ' GRP in capitals still finds the grp field; pear shares group A with apple, so A3 stays
        ' empty, while plum starts group B in A4.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B2,C2 GROUP=GRP) select grp, name, qty from t order by qty")
        Assert.Equal({"A", "apple", "", "pear", "B", "plum", "Total"}, Cells(dir, "A2", "B2", "A3", "B3", "A4", "B4", "A5"))

        ' A null group value starts a group of its own, after a number and before one.
        Execute(dir, "update t set qty = null where name = 'pear'")
        ' Ordering by name puts pear's null qty between 3 and 7, and its group cell A3 is written
        ' as empty.
        Assert.DoesNotContain("Error", RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B2 GROUP=qty) select qty, name from t order by name"))
        Assert.Equal({"3", "apple", "", "pear", "7", "plum", "Total"}, Cells(dir, "A2", "B2", "A3", "B3", "A4", "B4", "A5"))

        ' Two levels on rows of their own: each record is inserted at the range of its level.
        dir = NewData({"A2=g", "B3=n", "C4=#0", "A5=Total"})
        ' Apple fills rows 2 to 4; pear keeps group A, so the two-row name range goes in at rows 5
        ' and 6; plum starts group B, so the three-row group range goes in at rows 7 to 9, and
        ' Total moves five rows down to A10.
        RunReport(dir, "@1 = REPORT(SHEET=Sheet1 CELL=A2,B3,C4 GROUP=grp GROUPRANGE=A2:C4 GROUP=name GROUPRANGE=A3:C4) select grp, name, qty from t order by qty")
        Assert.Equal({"A", "apple", "3", "pear", "5", "B", "plum", "7", "Total"}, Cells(dir, "A2", "B3", "C4", "B5", "C6", "A7", "B8", "C9", "A10"))
    End Sub

End Class
