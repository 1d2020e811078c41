''' <summary>
''' The functions of a report definition, run end to end from the command-line start.
''' </summary>
Public Class ReportRunTests

    Private Function NewData() As String
        Dim dir = NewFolder()
        Execute(dir, "create table t (name text, qty integer, day date)",
                "insert into t values ('apple', 3, '2024-01-05')",
                "insert into t values ('pear', 5, '2024-02-06')",
                "insert into t values ('plum', 7, '2024-03-07')")
        Return dir
    End Function

    <Fact>
    Public Sub ReportVarByRowInsertsARowPerRecord()
        Dim dir = NewData()
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet("A1=Name", "B1=Qty", "A2=x", "B2=#0", "A3=Total", "B3=|=SUM(B2:B2)"))
        Dim log = RunReport(dir, "@1 = REPORT(SHEET=Sheet1 TYPE=VAR FILLORDER=ROW CELL=A2,B2) select name, qty from t order by qty")
        Assert.DoesNotContain("Error", log)
        Assert.Equal({"apple", "3", "pear", "5", "plum", "7", "Total"}, Cells(dir, "A2", "B2", "A3", "B3", "A4", "B4", "A5"))
    End Sub

End Class
