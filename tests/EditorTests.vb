Imports XLReportGen.XLReport

''' <summary>
''' The editor's jobs through its forms, on the display run.sh gives them. No test closes a RunForm
''' while StartUp.isExpired is set, since its FormClosed would End the test process.
''' </summary>
Public Class EditorTests

    ''' <summary>A shown editor with StartUp as Sub Main leaves it for the window.</summary>
    Private Function NewEditor(Optional text As String = "") As EditForm
        ' Fresh StartUp globals for each editor, so data sources, file names and run state from an
        ' earlier test do not carry over.
        StartUp.xrf = New XrfFile
        StartUp.xrfun = New XRFunction
        StartUp.xlrpt = New Report
        StartUp.isInWinMode = True
        ' Cleared so that RunFromEditor's check after cmdStart sees only what its own run set.
        StartUp.isExpired = False
        Dim edit As New EditForm
        edit.Show()
        edit.txtEdit.Text = text
        ' Caret at offset 0, so the first Find searches from the very start of the text.
        edit.txtEdit.Select(0, 0)
        Return edit
    End Function

    <Fact>
    Public Sub FindReplaceAndReplaceAll()
        Dim edit = NewEditor("select Name, name_1 from t" & vbLf & "where name = 1 or name = 2")
        ' Find opens a FindForm owned by the editor with its replace buttons hidden. Replace later
        ' reuses that same owned form and shows them.
        edit.mnuEditFind.PerformClick()
        Dim find = CType(edit.OwnedForms(0), FindForm)
        Assert.False(find.cmdReplace.Visible)
        find.txtFindWhat.Text = "name"
        find.chkWholeWord.Checked = True
        find.cmdFind.PerformClick()
        ' The case-insensitive whole-word search first hits "Name" at 7, since "select " is 7
        ' characters. "name_1" is not a whole word and never matches.
        Assert.Equal(7, edit.txtEdit.SelectionStart)
        find.chkMatchCase.Checked = True
        find.cmdFind.PerformClick()
        ' With Match Case the next hit is the lower-case "name" after "where ". The first line has
        ' 26 characters, plus the line feed, plus the 6 of "where ", which gives 33.
        Assert.Equal(33, edit.txtEdit.SelectionStart)
        find.cboDirection.SelectedIndex = 1
        find.cmdFind.PerformClick()
        ' Direction index 1 carries the search on from 33 to the second "name" of that line, at
        ' 45.
        Assert.Equal(45, edit.txtEdit.SelectionStart)
        Assert.False(edit.FindString("names", 0, False, False, True))
        find.txtFindWhat.Text = ""
        find.cmdFind.PerformClick()
        ' An empty search text moves nothing, so the selection stays at 45.
        Assert.Equal(45, edit.txtEdit.SelectionStart)

        edit.mnuEditReplace.PerformClick()
        Assert.True(find.cmdReplace.Visible)
        find.txtFindWhat.Text = "name"
        find.txtReplaceWith.Text = "qty"
        find.cboDirection.SelectedIndex = 0
        ' The replace acts on the match still selected at 45. It then selects the next match in
        ' direction 0, the one at 33.
        find.cmdReplace.PerformClick()
        Assert.Equal("where name = 1 or qty = 2", edit.txtEdit.Lines(1))
        Assert.Equal(33, edit.txtEdit.SelectionStart)
        find.cmdReplaceAll.PerformClick()
        ' Replace All changes only what the current options match: "Name" fails Match Case and
        ' "name_1" fails Whole Word, so both stay.
        Assert.Equal("select Name, name_1 from t" & vbLf & "where qty = 1 or qty = 2", edit.txtEdit.Text)
        edit.mnuEditFind.PerformClick()
        ' Opening the shared form as Find again hides Replace All.
        Assert.False(find.cmdReplaceAll.Visible)
        edit.Dispose()
    End Sub

    <Fact>
    Public Sub SaveThenOpenKeepsHeadAndText()
        Dim file = Path.Combine(NewFolder(), "r.xrf")
        ' With EncryptPassword=Y, the saved file must not show the PWD of source 1 or the password
        ' given to source 2. Source 2 is an entry with only a name and a user.
        IO.File.WriteAllText(file, "ExcelReport Version 5.0" & vbCrLf & "[Data Source]" & vbCrLf & "EncryptPassword=Y" & vbCrLf &
            "Name1=Db" & vbCrLf & "ConnectionString1=Driver=SQLite3;UID=bob;PWD=secret" & vbCrLf & "Name2=Dsn" & vbCrLf & "User2=ann" & vbCrLf & "[File]" & vbCrLf &
            "ReportTemplateFileName=t.xlsx" & vbCrLf & "[SQL]" & vbCrLf & "@1 = EXECSQL(CONNECT=1)" & vbCrLf & "select 1" & vbCrLf)
        Dim edit = NewEditor()
        Assert.True(edit.OpenReport(file))
        ' The [SQL] section becomes the editor text, with its CRLF line ends turned into LF.
        Assert.Equal("@1 = EXECSQL(CONNECT=1)" & vbLf & "select 1" & vbLf, edit.txtEdit.Text)
        StartUp.xrf.DataSources(1).Password = "hidden"
        edit.mnuFileSave.PerformClick()
        Dim saved = IO.File.ReadAllText(file)
        Assert.StartsWith("ExcelReport Version 5.0", saved)
        Assert.DoesNotContain("secret", saved)
        Assert.DoesNotContain("hidden", saved)
        ' The SQL body is written back with CRLF line ends after the rewritten head sections.
        Assert.EndsWith("@1 = EXECSQL(CONNECT=1)" & vbCrLf & "select 1" & vbCrLf, saved)

        edit = NewEditor()
        Assert.True(edit.OpenReport(file))
        Assert.Equal("t.xlsx", StartUp.xrf.TemplateFileName)
        ' Reading the file back restores the connection string in full, with its keys in lower
        ' case and its values in their own case.
        Assert.Equal("driver=SQLite3;uid=bob;pwd=secret", StartUp.xrf.DataSources(0).ConString)
        Assert.Equal("hidden", StartUp.xrf.DataSources(1).Password)
        Assert.Equal("@1 = EXECSQL(CONNECT=1)" & vbLf & "select 1" & vbLf, edit.txtEdit.Text)
        edit.mnuFileSave.PerformClick()
        ' A second save of the same content writes the identical text, so the saved form is
        ' repeatable.
        Assert.Equal(saved, IO.File.ReadAllText(file))
        edit.mnuFileNew.PerformClick()
        ' New clears the text and both file names; joining all three checks them at once.
        Assert.Equal("", edit.txtEdit.Text & StartUp.xrf.XrfFileName & StartUp.xrf.TemplateFileName)
        edit.Dispose()
    End Sub

    ''' <summary>Opens a report on a new SQLite file, starts a run of text on it and returns its log.</summary>
    Private Function RunFromEditor(text As String, display As Boolean, Optional endAtFirstRecord As Boolean = False) As String
        Dim dir = NewFolder()
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet("A1=Name"))
        IO.File.WriteAllText(Path.Combine(dir, "r.xrf"), "ExcelReport Version 5.0" & vbCrLf & "[Data Source]" & vbCrLf &
            "Name1=Db" & vbCrLf & "ConnectionString1=Driver=SQLite3;Database=" & Path.Combine(dir, "d.db") & vbCrLf & "[File]" & vbCrLf &
            "ReportTemplateFileName=t.xlsx" & vbCrLf & "ReportFileName=r.xlsx" & vbCrLf & "[SQL]" & vbCrLf)
        Dim edit = NewEditor()
        ' OpenReport loads the data source and the template. The editor text then replaces the
        ' empty [SQL] body.
        edit.OpenReport(Path.Combine(dir, "r.xrf"))
        edit.txtEdit.Text = text
        StartUp.frmRun = New RunForm
        StartUp.frmRun.Show(edit)
        StartUp.frmRun.chkDispReport.Checked = display
        ' End answered Yes while the first record shows.
        If endAtFirstRecord Then AddHandler StartUp.frmRun.lblRecordCnt.TextChanged, Sub() StartUp.xrf.IsCanceled = True
        StartUp.frmRun.cmdStart.PerformClick()
        ' These asserts read the run's final state right after the click, so the run completes
        ' inside PerformClick.
        Assert.Equal("Done", StartUp.frmRun.lblStatus.Text)
        Assert.True(StartUp.frmRun.cmdClose.Enabled)
        ' The run leaves isExpired set, and it must be cleared before the form closes on the next
        ' line.
        Assert.True(StartUp.isExpired)
        StartUp.isExpired = False
        StartUp.frmRun.Close()
        edit.Dispose()
        ' The log is named after the report: r.log, next to r.xrf.
        Return IO.File.ReadAllText(Path.Combine(dir, "r.log"))
    End Function

    <Fact>
    Public Sub RunOfTheEditorsText()
        Dim log = RunFromEditor("@1 = EXECSQL(CONNECT=1) create table t(name text)" & vbLf & "@2 = EXECSQL(CONNECT=1)" & vbLf &
            "insert into t values('pear')" & vbLf & "@3 = REPORT(SHEET=Sheet1 TYPE=VAR FILLORDER=ROW CELL=A2) select name from t", True)
        ' Three SQLs and three functions ran, and the one row inserted into t gives the record
        ' count "1 / 1".
        Assert.Equal("3", StartUp.frmRun.lblSQLsCount.Text)
        Assert.Equal("1", StartUp.frmRun.lblErrorsCount.Text)
        Assert.Equal("3", StartUp.frmRun.lblFunctionNo.Text)
        Assert.Equal("1 / 1", StartUp.frmRun.lblRecordCnt.Text)
        Assert.Contains("[3]    Success.", StartUp.frmRun.txtLog.Text)
        ' Process.Start refuses to open a document under Mono; the refusal is the run's one error.
        Assert.Contains("Error: Access denied", log)
    End Sub

    <Fact>
    Public Sub EndStopsTheRun()
        Dim log = RunFromEditor("@1 = EXECSQL(CONNECT=1) create table t as select 'pear' as name" & vbLf &
            "@2 = REPORT(SHEET=Sheet1 TYPE=VAR FILLORDER=ROW CELL=A2) select name from t" & vbLf & "@3 = EXECSQL(CONNECT=1) drop table t", False, True)
        ' Cancelling on the first record ends the run inside @2, so @3 never runs and leaves no
        ' "[3]" line.
        Assert.Contains("Error Info: Interrupted by user.", log)
        Assert.DoesNotContain("[3]", log)
    End Sub

End Class
