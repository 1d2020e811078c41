Imports System.Data.Odbc
Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' Runs a report definition as the command line does, on a SQLite database through ODBC.
''' </summary>
Module Runs

    Function Database(dir As String) As String
        Return Path.Combine(dir, "data.db")
    End Function

    ''' <summary>
    ''' Runs each statement on the test's database.
    ''' </summary>
    Sub Execute(dir As String, ParamArray statements As String())
        Using con As New OdbcConnection("Driver=SQLite3;Database=" & Database(dir))
            con.Open()
            For Each statement In statements
                Using cmd = con.CreateCommand()
                    cmd.CommandText = statement
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes r.xrf with the data source, t.xlsx as template and r.xlsx as report, then runs it
    ''' as a fresh start of the program does, and returns the log.
    ''' </summary>
    Function RunReport(dir As String, sql As String, Optional head As String = "") As String
        File.WriteAllText(Path.Combine(dir, "r.xrf"),
            "ExcelReport Version 5.0" & vbCrLf & "[Data Source]" & vbCrLf & "Name1=db" & vbCrLf &
            "ConnectionString1=Driver=SQLite3;Database=" & Database(dir) & vbCrLf & "[File]" & vbCrLf &
            "ReportTemplateFileName=t.xlsx" & vbCrLf & "ReportFileName=r.xlsx" & vbCrLf & head & vbCrLf &
            "[SQL]" & vbCrLf & sql & vbCrLf)
        StartUp.isExpired = False
        Assert.Equal(0, StartUp.Main({Path.Combine(dir, "r.xrf")}))
        Return File.ReadAllText(Path.Combine(dir, "r.log"))
    End Function

    Function OpenReport(dir As String) As SpreadsheetDocument
        Return SpreadsheetDocument.Open(Path.Combine(dir, "r.xlsx"), False)
    End Function

    ''' <summary>
    ''' The texts of the cells, "" for an empty or absent cell.
    ''' </summary>
    Function Cells(dir As String, ParamArray refs As String()) As String()
        Using doc = OpenReport(dir)
            Return refs.Select(Function(r) If(CellText(SheetPart(doc), r), "")).ToArray()
        End Using
    End Function
End Module
