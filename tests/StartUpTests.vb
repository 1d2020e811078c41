''' <summary>
''' The run without a window, started as the command line starts it.
''' </summary>
Public Class StartUpTests

    <Fact>
    Public Sub RunWithoutWindowLogsFailedConnectionAndCopiesTemplate()
        Dim dir = NewFolder()
        CreateWorkbook(Path.Combine(dir, "t.xlsx"), OneSheet("A1=Title"))
        File.WriteAllText(Path.Combine(dir, "r.xrf"),
            "ExcelReport Version 5.0" & vbCrLf & "[Data Source]" & vbCrLf & "Name1=Missing" & vbCrLf &
            "ConnectionString1=Driver=NoSuchDriver;Database=x" & vbCrLf & "[File]" & vbCrLf &
            "ReportTemplateFileName=t.xlsx" & vbCrLf & "ReportFileName=r.xlsx" & vbCrLf & "[SQL]" & vbCrLf &
            "@1 = EXECSQL(CONNECT=1) select 1" & vbCrLf)

        ' A failed connection still ends the run with 0: the failure goes into r.log beside the
        ' definition, and r.xlsx is still made from the template.
        Assert.Equal(0, StartUp.Main({Path.Combine(dir, "r.xrf")}))

        Dim log = File.ReadAllText(Path.Combine(dir, "r.log"))
        Assert.Contains("Failed to connect to database. DSN=Missing", log)
        Assert.True(File.Exists(Path.Combine(dir, "r.xlsx")))
        ' A run started with a file argument leaves the program out of window mode.
        Assert.False(StartUp.isInWinMode)
    End Sub

    <Fact>
    Public Sub FileThatIsNotAReportDefinitionIsRefused()
        Dim file = Path.Combine(NewFolder(), "notes.txt")
        IO.File.WriteAllText(file, "just some text" & vbCrLf)
        ' Text without the definition's first line makes Main return 1 and write no notes.log.
        Assert.Equal(1, StartUp.Main({file}))
        Assert.False(IO.File.Exists(Path.ChangeExtension(file, ".log")))
    End Sub

End Class
