Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports C = DocumentFormat.OpenXml.Drawing.Charts

''' <summary>
''' EXECSQL, NAME and CHART, the data sources, parameters, files and errors of a run, end to end
''' from the command-line start.
''' </summary>
Public Class FunctionRunTests

    Private Function NewData() As String
        Dim dir = NewFolder()
        ' Two rows, apple with qty 3 and pear with qty 5, with day given as ISO text.
        Execute(dir, "create table t (name text, qty integer, day date)",
                "insert into t values ('apple', 3, '2024-01-05')", "insert into t values ('pear', 5, '2024-02-06')")
        Return dir
    End Function

    Private Function Scalar(dir As String, sql As String) As String
        ' Opens its own ODBC connection on the report's database to read one value after the run.
        Using con As New System.Data.Odbc.OdbcConnection("Driver=SQLite3;Database=" & Database(dir)), cmd = con.CreateCommand()
            con.Open()
            cmd.CommandText = sql
            Return cmd.ExecuteScalar().ToString()
        End Using
    End Function

    ''' <summary>
    ''' Runs as RunReport does, in a culture that writes numbers with a decimal comma.
    ''' </summary>
    Private Function RunReportInGerman(dir As String, sql As String) As String
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Return RunReport(dir, sql)
        Finally
            ' Restored in Finally so that a failing run does not leave later tests in the German
            ' culture.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Function

    <Fact>
    Public Sub ExecSqlRunsItsSqlUpToTheTenthFunction()
        Dim dir = NewData()
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet("A1=x"))
        Dim sql = ""
        For i = 1 To 11
            ' Each of the 11 EXECSQL lines inserts one row whose qty comes from parameter [Qty],
            ' which defaults to 9.
            sql &= "@" & i & " = EXECSQL(CONNECT=1) insert into t (name, qty) values ('n" & i & "', [Qty])" & vbCrLf
        Next
        Dim log = RunReport(dir, sql, "[Parameter]" & vbCrLf & "Name1=[Qty]" & vbCrLf & "Default1=9")
        ' Only 10 rows have qty 9: the 11th insert is skipped, and a log line says so.
        Assert.Equal("10", Scalar(dir, "select count(*) from t where qty = 9"))
        Assert.Contains("[11]    The sql statement is not executed for the limit of 10", log)
    End Sub

    <Fact>
    Public Sub NameWritesTheFirstRowIntoNamesByType()
        Dim dir = NewData()
        ' A row of nulls, joined below as b, so that None receives a null date.
        Execute(dir, "insert into t values ('none', null, null)")
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet("A1=|=Fruit"), {"Fruit=Sheet1!$A$1", "Qty=Sheet1!$A$2", "Day=Sheet1!$A$3", "None=Sheet1!$A$4"})
        ' Under de-DE, the text, the half qty and the two dates show how each type is written into
        ' a name.
        Dim log = RunReportInGerman(dir, "@1 = NAME(NAME=Fruit,Qty,Day,None) select a.name || ' ""ok""', a.qty / 2.0, a.day, b.day from t a, t b " &
                                    "where a.name = 'pear' and b.name = 'none'")
        Assert.DoesNotContain("Error", log)
        Using doc = OpenReport(dir)
            Dim names = doc.WorkbookPart.Workbook.Descendants(Of DefinedName)().Select(Function(d) d.Text)
            ' Text is quoted with its inner quotes doubled. 5 / 2.0 gives 2.5 with a point despite
            ' the German culture. Pear's day becomes its serial number 45328, and null becomes an
            ' empty quoted string.
            Assert.Equal({"""pear """"ok""""""", "2.5", "45328", """"""}, names)
        End Using
    End Sub

    <Fact>
    Public Sub ChartFillsItsSheetAndItsSeriesFollowTheRows()
        Dim dir = NewData()
        Execute(dir, "insert into t values ('plum', 7, '2024-03-07')")
        ' The chart's sheet has two data rows, A2:B3, under a header and above a Total row at A4.
        ' The series title points at A4 and its values at B2:B3.
        Dim file = CreateWorkbook(Path.Combine(dir, "t.xlsx"), New Dictionary(Of String, String()) From {
            {"Sheet1", {"A1=x"}}, {"My Chart", {"A1=Name", "A2=x", "B2=#0", "A3=y", "B3=#0", "A4=Total"}}})
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim drawing = SheetPart(doc, "My Chart").AddNewPart(Of DrawingsPart)()
            drawing.WorksheetDrawing = New DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing()
            drawing.AddNewPart(Of ChartPart)().ChartSpace = New C.ChartSpace(New C.Chart(New C.PlotArea(New C.BarChart(New C.BarChartSeries(
                New C.SeriesText(New C.StringReference(New C.Formula("'My Chart'!$A$4"))),
                New C.Values(New C.NumberReference(New C.Formula("'My Chart'!$B$2:$B$3"))))))))
        End Using
        ' Three rows go into a two-row range, so one row is inserted and Total moves to A5.
        Dim log = RunReportInGerman(dir, "@1 = CHART(SHEET=""My Chart"" CELL=A2,B2 RANGECOUNT=2) select name, qty / 2.0 from t order by qty")
        Assert.DoesNotContain("Error", log)
        Using doc = OpenReport(dir)
            Dim sheet = SheetPart(doc, "My Chart")
            ' The half quantities 1.5, 2.5 and 3.5 are written with points, even though the
            ' culture writes commas.
            Assert.Equal({"apple", "1.5", "pear", "2.5", "plum", "3.5", "Total"}, {"A2", "B2", "A3", "B3", "A4", "B4", "A5"}.Select(Function(r) CellText(sheet, r)))
            ' The chart references follow the inserted row: the title goes from A4 to A5 and the
            ' values from B2:B3 to B2:B4.
            Assert.Equal({"'My Chart'!$A$5", "'My Chart'!$B$2:$B$4"},
                         sheet.DrawingsPart.ChartParts.First().ChartSpace.Descendants(Of C.Formula)().Select(Function(f) f.Text))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectPicksADataSourceByNameOrNumberAndADsnComesFromOdbcIni()
        Dim dir = NewData()
        Dim dir2 = NewFolder()
        Execute(dir2, "create table u (city text)", "insert into u values ('Oslo')")
        Dim ini = Path.Combine(dir, "odbc.ini")
        ' A user DSN named cities, which the ODBC driver manager finds through the ODBCINI
        ' variable set on the next line.
        File.WriteAllText(ini, "[cities]" & vbLf & "Driver=SQLite3" & vbLf & "Database=" & Database(dir2) & vbLf)
        Environment.SetEnvironmentVariable("ODBCINI", ini)
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet("A1=x", "B1=x"))
        ' @1 picks its data source by the name "db" and @2 by the number 2.
        Dim log = RunReport(dir, "@1 = REPORT(SHEET=Sheet1 TYPE=FIX CELL=A1 CONNECT=db) select name from t" & vbCrLf &
            "@2 = REPORT(SHEET=Sheet1 TYPE=FIX CELL=B1 CONNECT=2) select city from u",
            "[Data Source]" & vbCrLf & "Name2=cities" & vbCrLf & "User2=me" & vbCrLf & "Password2=secret")
        ' Source 2 has no connection string, so its name is used as a DSN, together with the given
        ' user.
        Assert.Contains("Connect to database successfully. DSN=cities;UID=me", log)
        ' Each cell comes from a different database: apple from t in dir, Oslo from u in dir2.
        Assert.Equal({"apple", "Oslo"}, Cells(dir, "A1", "B1"))
    End Sub

    <Fact>
    Public Sub ParametersNameTheFilesAndTheLogGoesWhereLogFileNameSays()
        Dim dir = NewData()
        CreateWorkbook(Path.Combine(dir, "t_pear.xlsx"), OneSheet("A1=x"))
        ' An empty r.log in the default place must stay empty, because LogFileName sends the log
        ' elsewhere.
        File.WriteAllText(Path.Combine(dir, "r.log"), "")
        Dim log = RunReport(dir, "@1 = REPORT(SHEET=Sheet1 TYPE=FIX CELL=A1) select qty from t where name = '%F'",
            "[Parameter]" & vbCrLf & "Name1=%F" & vbCrLf & "Default1=pear" & vbCrLf & "[File]" & vbCrLf &
            "ReportTemplateFileName=t_%F.xlsx" & vbCrLf & "ReportFileName=out/r_%F.xlsx" & vbCrLf & "LogFileName=logs/%F.log")
        ' %F expands to its default, pear, in every file name. t_pear.xlsx is read, and
        ' out/r_pear.xlsx and logs/pear.log are written into subfolders that did not exist before.
        Assert.Equal("", log)
        Assert.Contains("[1]    Success.", File.ReadAllText(Path.Combine(dir, "logs", "pear.log")))
        Using doc = SpreadsheetDocument.Open(Path.Combine(dir, "out", "r_pear.xlsx"), False)
            ' Pear's qty 5, selected through the expanded '%F' in the SQL.
            Assert.Equal("5", CellText(SheetPart(doc), "A1"))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedAndCountedAndTheRunGoesOn()
        Dim dir = NewData()
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), New Dictionary(Of String, String()) From {{"Sheet1", {"A1=x"}}, {"Sheet2", {"A1=x"}}})
        ' Five functions each fail in a different way, and a last one must still write its cell.
        Dim log = RunReport(dir, "@1 = SUM(SHEET=Sheet1) select 1" & vbCrLf &
            "@2 = REPORT(SHEET=Sheet2 TYPE=FIX CELL=A1 COLOR=red) select 2" & vbCrLf &
            "@3 = REPORT(TYPE=FIX CELL=A1) select 3" & vbCrLf &
            "@4 = REPORT(SHEET=Sheet1 CELL=A) select 4" & vbCrLf &
            "@5 = EXECSQL(CONNECT=2) delete from t" & vbCrLf &
            "@6 = REPORT(SHEET=Sheet1 TYPE=FIX CELL=A1) select 'last'",
            "[Data Source]" & vbCrLf & "Name2=none" & vbCrLf & "ConnectionString2=Driver=NoSuchDriver")
        ' Source 2 names an unknown driver, so connecting to it fails, and @5 then reports that it
        ' cannot use that source.
        Assert.Contains("Failed to connect to database. DSN=none", log)
        Assert.Contains("Unknown function name ""SUM""", log)
        Assert.Contains("Unknown parameter name ""COLOR""", log)
        ' @3 has no SHEET: its log line shows the function, and the empty sheet name leaves two
        ' spaces in the message.
        Assert.Contains("[3]    REPORT(TYPE=FIX CELL=A1)" & Environment.NewLine, log)
        Assert.Contains("The sheet  does not exist.", log)
        Assert.Contains("It is not a valid cell ""A""", log)
        Assert.Contains("Can not connect to the data source ""2""", log)
        ' Six errors in all, and @6 still runs after them.
        Assert.Equal(6, StartUp.xrf.ErrorsCount)
        ' The delete of @5 never ran, so both rows remain.
        Assert.Equal("2", Scalar(dir, "select count(*) from t"))
        Using doc = OpenReport(dir)
            ' @6 wrote 'last' into Sheet1!A1. @2 failed before writing, so Sheet2 keeps its
            ' template text x.
            Assert.Equal({"last", "x"}, {"Sheet1", "Sheet2"}.Select(Function(s) CellText(SheetPart(doc, s), "A1")))
        End Using
    End Sub

End Class
