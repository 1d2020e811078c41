'****************************
'*  Chart Report Exlsheet   *
'*  Jul, 18, 2004           *
'****************************

Imports System.Data.Common

Namespace XLReport
    ''' <summary>
    ''' Holds one function read from the xrf text and runs it. GetFunction feeds lines to ParseLine,
    ''' which fills the Friend fields and SQL. Execute then picks an executor by FunctionIndex; the
    ''' executor finds the data source, runs SQL, and either writes values into StartUp.xrf.Document
    ''' or hands the reader to StartUp.xlrpt. Each GetFunction call begins with Initialize, so
    ''' values from the previous function do not carry over.
    ''' </summary>
    Public Class XRFunction

        Friend FunctionLabel As String
        ''' <summary>
        ''' Set from the function-name token. It decides which parameter names CheckParameterName
        ''' accepts and which executor Execute calls. Functions.None never reaches Execute from a
        ''' parsed header, because an unknown name throws first.
        ''' </summary>
        Friend FunctionIndex As Functions
        Friend FunctionName As String
        ''' <summary>
        ''' Raw TYPE value. Execution accepts "FIX", "VAR" or blank in any case; anything else makes
        ''' ExecuteReport and ExecuteChart fail.
        ''' </summary>
        Friend ReportType As String
        Friend SheetName As String
        ''' <summary>
        ''' Raw FILLORDER value. It is mapped to 0 or 1 at execution, with blank meaning row order.
        ''' </summary>
        Friend FillOrder As String
        ''' <summary>
        ''' Full text of the CELL parameter, including the commas between items, because CELL may
        ''' take a comma list.
        ''' </summary>
        Friend CellListString As String
        ''' <summary>
        ''' 'N' after RANGE, 'Y' after COPYRANGE, and Char.MinValue when neither appeared. Both
        ''' parameters write RangeString, so whichever comes later in the header wins.
        ''' </summary>
        Friend IsCopyRange As Char
        Friend RangeString As String
        ''' <summary>
        ''' Number of GROUP names accepted so far. CheckParameterName raises it as a side effect, so
        ''' the current group's slot is GroupLevelCounter - 1.
        ''' </summary>
        Private GroupLevelCounter As Short
        ''' <summary>
        ''' Upper bound on GROUP parameters. Parsing arrays are sized to it, and an 11th GROUP
        ''' throws before anything is stored.
        ''' </summary>
        Private Const MaxGroupsCount As Short = 10
        ''' <summary>
        ''' One entry per GROUP in header order. It has 10 slots while parsing, and GetFunction
        ''' shrinks it to GroupLevelCounter entries at the end.
        ''' </summary>
        Friend GroupString() As String
        ''' <summary>
        ''' Parallel to GroupString. Each slot holds the GROUPRANGE that followed that GROUP, or ""
        ''' when none did.
        ''' </summary>
        Friend GroupRangeString() As String
        Friend ImageListString As String
        ''' <summary>
        ''' Kept as text and converted only at execution. Both RESERVE and RANGECOUNT write it, so
        ''' the later one in the header wins.
        ''' </summary>
        Friend RangeCount As String
        Friend PageBreak As String
        Friend NoData As String
        ''' <summary>
        ''' CONNECT value. GetDataSourceIndex reads it as a data source name, a 1-based index, or
        ''' blank for the first source.
        ''' </summary>
        Friend DataSource As String
        ''' <summary>
        ''' Full NAME value, including commas. ExecuteName splits it into the names that receive the
        ''' columns of the first row.
        ''' </summary>
        Friend NameListString As String
        ''' <summary>
        ''' Capacity of the array handed to StringPro.SplitList in ExecuteName.
        ''' </summary>
        Private Const MaxItemsOfListCount As Short = 1024
        ''' <summary>
        ''' SQL text gathered after the closing parenthesis of the header. Further lines are joined
        ''' with vbNewLine, and GetFunction trims trailing whitespace at the end.
        ''' </summary>
        Friend SQL As String

        ''' <summary>
        ''' Current state of the header parser. It is kept between ParseLine calls, which is what
        ''' lets a header span several lines. It is reset to None after any syntax error.
        ''' </summary>
        Private ParsingStatus As ParsingFlags
        Private CommentFlag As Boolean
        ''' <summary>
        ''' Uppercased echo of the header as it was parsed, e.g. "REPORT(SHEET=Data TYPE=VAR)". It
        ''' is written to the log by Execute and after parse errors.
        ''' </summary>
        Private FunctionString As String
        ''' <summary>
        ''' Uppercased name of the parameter currently being read. ParameterValue holds the
        ''' quote-trimmed token, and ParameterFullValue holds the raw token or the accumulated comma
        ''' list.
        ''' </summary>
        Private ParameterName As String
        Private ParameterValue As String
        Private ParameterFullValue As String
        ''' <summary>
        ''' Set when a complete function with its SQL has been read. GetFunction stops reading when
        ''' it sees it.
        ''' </summary>
        Friend IsReady As Boolean

        ''' <summary>
        ''' Functions recognised in the header, plus None for "not yet set or unknown".
        ''' </summary>
        Friend Enum Functions
            None
            ExecSQL
            [Name]
            Report
            Chart
        End Enum

        Friend Enum ParsingFlags
            None
            FunctionFlag
            FunctionLabel
            FunctionName
            FunctionEqual
            LeftParenthesis
            RightParenthesis
            ParameterName
            ParameterEqual
            ParameterValue
            ParameterSeparator
            Comment
            SQL
        End Enum

        Public Sub New()
            ' Arrays start out with zero length here. They are only sized to MaxGroupsCount when
            ' GetFunction starts or a new "@" line is seen.
            Initialize()
        End Sub

        '=================================================================
        'Initialize the variable
        '=================================================================
        Friend Sub Initialize()

            FunctionLabel = ""
            FunctionName = ""
            ReportType = ""
            SheetName = ""
            FillOrder = ""
            CellListString = ""
            RangeString = ""
            ' Char.MinValue stands for "neither RANGE nor COPYRANGE given", which lets
            ' ExecuteReport apply the default for the report type.
            IsCopyRange = Char.MinValue
            GroupLevelCounter = 0
            ' ReDim to -1 leaves zero-length arrays. Callers that parse a header resize them to
            ' MaxGroupsCount straight after calling Initialize.
            ReDim GroupString(-1)
            ReDim GroupRangeString(-1)
            ImageListString = ""
            RangeCount = ""
            PageBreak = ""
            NoData = ""
            DataSource = ""
            NameListString = ""
            SQL = ""

            ' Clearing ParsingStatus and CommentFlag here means a new function never inherits an
            ' open comment or a half-read header from the previous one.
            ParsingStatus = ParsingFlags.None
            CommentFlag = False
            FunctionString = ""
            IsReady = False
            ParameterName = ""
            ParameterValue = ""
            ParameterFullValue = ""
        End Sub

        '================================================================================
        'Function:      CheckParameterName
        'Description:   Check validation of function name and parameter name.
        'Parameter:     intFunctionIdx -- index of a function
        '               strParameterName -- parameter name
        'Return Value:  Returns true if "strParameterName" is a legal parameter name
        '               of the function "intFunctionIdx"; returns false if it is not.
        'Modify History:
        'Date           Reason
        '12/13/2004     Add parameter "RANGECOUNT" for function "REPORT".
        '06/22/2014     Add parameter "NODATA" for function "REPORT".
        '================================================================================
        Private Function CheckParameterName(ByRef intFunctionIdx As Short, _
                                            ByRef strParameterName As String) As Boolean

            ' Names arrive uppercased from ParseLine, so the comparisons below are case-sensitive
            ' against uppercase literals. A name not listed for the current function returns
            ' False, and ParseLine then throws.
            Dim blnRtn As Boolean = False

            Select Case intFunctionIdx
                Case Functions.ExecSQL
                    If strParameterName = "CONNECT" Then
                        blnRtn = True
                    End If
                Case Functions.Name
                    ' NAME accepts NAME and CONNECT. EXECSQL accepts only CONNECT. REPORT and
                    ' CHART share one list.
                    If strParameterName = "NAME" Or strParameterName = "CONNECT" Then
                        blnRtn = True
                    End If
                Case Functions.Report, Functions.Chart
                    Select Case strParameterName
                        Case "SHEET", "TYPE", "FILLORDER", "CELL", "RANGE", "COPYRANGE", _
                                "RESERVE", "RANGECOUNT", "GROUPRANGE", "IMAGE", "PAGEBREAK", "NODATA", "CONNECT"
                            blnRtn = True
                        ' Accepting GROUP also counts it. ParseLine checks the new count against
                        ' MaxGroupsCount right after this returns, before any slot is written.
                        Case "GROUP"
                            GroupLevelCounter += 1
                            blnRtn = True
                    End Select
            End Select

            Return blnRtn

        End Function

        '================================================================================
        'Function:      GetLineOfSQL
        'Description:   Get a line of sql statement and trim right spaces. 
        'Parameter:     strSentence -- Source string from which the Function gets the line
        '               blnCommentFlag -- Comment flag. If it is true, we are in comments.
        'Return Value:  A line of sql statement.
        'Modify History:
        '   Data             Reason
        '   12/08/2004       Replace parameters with environment variables and pass values of parameters
        '================================================================================
        Public Function GetLineOfSQL(ByRef strSentence As String, _
                                     ByRef blnCommentFlag As Boolean) As String

            Dim strChar As String
            Dim strLine As String = ""
            Dim i As Integer
            Dim blnInQuote As Boolean

            blnCommentFlag = False
            i = 1
            ' Mid is 1-based, so i runs from 1 to Len. Each branch below leaves i on the last
            ' character it consumed, and the shared i += 1 at the bottom moves past it.
            While (i <= Len(strSentence))
                strChar = Mid(strSentence, i, 1)
                Select Case strChar
                    ' A double-quoted run ends at a quote that is not immediately followed by
                    ' another quote. If the line ends first, the run is simply cut off at the end
                    ' of the string.
                    Case Chr(34) '"
                        blnInQuote = True
                        strLine += strChar
                        i += 1
                        Do
                            If i > Len(strSentence) Then Exit Do
                            strChar = Mid(strSentence, i, 1)
                            If Asc(strChar) <> 34 Then
                                strLine = strLine + strChar
                                i = i + 1
                            ElseIf ((i + 1) <= Len(strSentence)) Then
                                ' Two quotes in a row are an escaped quote. Both are copied and
                                ' both are skipped, so the scan stays inside the quoted text.
                                If Asc(Mid(strSentence, i + 1, 1)) = 34 Then
                                    strLine += strChar + strChar
                                    i += 2
                                Else
                                    blnInQuote = False
                                    strLine += strChar
                                End If
                            Else
                                blnInQuote = False
                                strLine += strChar
                            End If
                        Loop While (blnInQuote And i <= Len(strSentence))
                    Case "'"
                        blnInQuote = True
                        strLine += strChar
                        i = i + 1
                        Do
                            If i > Len(strSentence) Then Exit Do
                            strChar = Mid(strSentence, i, 1)
                            If Asc(strChar) = 39 Then
                                If ((i + 1) <= Len(strSentence)) Then
                                    If Asc(Mid(strSentence, i + 1, 1)) = 39 Then
                                        strLine += strChar + strChar
                                        i += 2
                                    Else
                                        blnInQuote = False
                                        strLine += strChar
                                    End If
                                Else
                                    blnInQuote = False
                                    strLine += strChar
                                End If
                            Else
                                strLine += strChar
                                i = i + 1
                            End If
                        Loop While (blnInQuote And i <= Len(strSentence))
                    Case "/"
                        If Mid(strSentence, i + 1, 1) = "*" And Not Mid(strSentence, i + 2, 1) = "+" Then    'Comment start
                            i += 2
                            Do While (i <= Len(strSentence))
                                strChar = Mid(strSentence, i, 1)
                                If (strChar = "*") Then
                                    If (Mid(strSentence, i + 1, 1) = "/") Then
                                        i += 2
                                        Continue While
                                    End If
                                End If
                                i = i + 1
                            Loop
                            'Not find "*/". Comments belongs to the star line.
                            blnCommentFlag = True
                        Else
                            strLine += strChar
                        End If
                    Case Else
                        strLine += strChar
                End Select
                i = i + 1
            End While

            ' Trailing spaces, tabs, CR and LF are trimmed before the line goes to
            ' StartUp.xrf.ReplaceParameters with the shared Parameters. The result of that call is
            ' what gets stored in SQL.
            GetLineOfSQL = StartUp.xrf.ReplaceParameters(strLine.TrimEnd(Chr(32), Chr(9), Chr(10), Chr(13)), StartUp.xrf.Parameters)

        End Function

        '================================================================================
        'Function:      ParseLine
        'Description:   Parse a line form the xrf file. Initialize "CommentFlag" as false 
        '               for a new line. Check the current status of parse procedure. 
        '               If the start symbol "/*" is found, "CommentFlag" var is set to "True". 
        '               The current line is skipped 
        '               until the end of symbol "*/" is found. 
        '               Then "CommentFlag" var is set to "False".
        'Memo:          Only a function statement can span over lines. 
        '               All the parameters including sqls must be in the same line.
        'Modify History:
        '   Data             Reason
        '   06/17/2007       Change "EXELSHEET" to "REPORT". 
        '   12/08/2007       Check @Command to determine the ending of SQL
        '================================================================================
        Friend Sub ParseLine()

            ' Parses StartUp.xrf.LineBuffer, with idx as a 1-based cursor into it. State lives in
            ' fields, so a header may continue over several calls. Once ")" is reached, the rest
            ' of that line and every later line up to the next "@" line are added to SQL. Any
            ' syntax error is logged here rather than raised, which leaves the function unready.
            Dim idx As Integer
            Dim strWord As String
            Dim strSymbol As String
            Try
                ' Empty lines are ignored in every state, so blank lines inside SQL are not copied
                ' into it.
                If StartUp.xrf.LineBuffer.Length = 0 Then Return
                idx = 1
                If CommentFlag Then
                    StringPro.SkipComment(StartUp.xrf.LineBuffer, idx, CommentFlag)
                    If CommentFlag Then Return
                Else  'not in the comment flag
                    StringPro.SkipSpace(StartUp.xrf.LineBuffer, idx)
                    ' A line whose first non-blank character is "@" starts a function. While SQL
                    ' is being collected, it ends the previous function instead: IsReady is set
                    ' and LineBuffer is left as it is, so the next GetFunction parses this same
                    ' line as the new header. Otherwise what a failed or unfinished header left
                    ' is dropped, as GetFunction does.
                    If Mid(StartUp.xrf.LineBuffer, idx, 1) = "@" Then
                        If ParsingStatus = ParsingFlags.SQL Then
                            IsReady = True
                            Return
                        Else
                            ' Starting a new header discards any half-built function, then resizes
                            ' the group arrays that Initialize emptied.
                            Initialize()
                            ReDim GroupString(MaxGroupsCount - 1)
                            ReDim GroupRangeString(MaxGroupsCount - 1)
                            ParsingStatus = ParsingFlags.FunctionFlag
                        End If
                    End If
                End If

                ' In SQL state the whole rest of the line is SQL. GetLineOfSQL may set CommentFlag
                ' so that the next line starts by skipping the rest of the comment.
                If ParsingStatus = ParsingFlags.SQL Then
                    If SQL = "" Then
                        ' The first SQL line is stored as is, and later lines are joined with
                        ' vbNewLine. This keeps line breaks in the SQL without a leading blank
                        ' line.
                        SQL = GetLineOfSQL(Mid(StartUp.xrf.LineBuffer, idx, StartUp.xrf.LineBuffer.Length - idx + 1), CommentFlag)
                    Else
                        SQL += vbNewLine & GetLineOfSQL(Mid(StartUp.xrf.LineBuffer, idx, StartUp.xrf.LineBuffer.Length - idx + 1), CommentFlag)
                    End If
                    Return
                End If

                ' Reads the header one token at a time. strWord is the raw token, and strSymbol is
                ' the form that comes back from StringPro.strTrimQuotation and is used for
                ' comparisons and single values.
                While idx <= StartUp.xrf.LineBuffer.Length
                    ' Get the next token. 
                    strWord = StringPro.strGetWordBySymbol(StartUp.xrf.LineBuffer, idx, True)
                    strSymbol = StringPro.strTrimQuotation(strWord)
                    ' An empty token means the line is used up. The state is kept, so the header
                    ' continues on the next line.
                    If strWord = "" Then
                        Return
                    ElseIf strSymbol = "/*" Then  'comment
                        StringPro.SkipComment(StartUp.xrf.LineBuffer, idx, CommentFlag)
                        If CommentFlag Then Return
                    Else  ' Not start comment
                        Select Case ParsingStatus
                            Case ParsingFlags.FunctionFlag  ' Function name parser
                                ' Only an "@" token is acted on in this state; any other token
                                ' leaves the state unchanged.
                                If Left(strSymbol, 1) = "@" Then    ' Function label
                                    FunctionLabel = Mid(strSymbol, 2, Len(strSymbol) - 1)
                                    ParsingStatus = ParsingFlags.FunctionLabel
                                End If
                            Case ParsingFlags.FunctionLabel
                                If strSymbol <> "=" Then
                                    Throw New System.ApplicationException("Syntax error. Expected " & _
                                      """" & "=" & """" & " after " & """@" & FunctionLabel & """" & ".")
                                Else
                                    ParsingStatus = ParsingFlags.FunctionEqual
                                End If
                            Case ParsingFlags.FunctionEqual
                                ' FunctionIndex comes from the uppercased name, so "report",
                                ' "Report" and "REPORT" all select Functions.Report.
                                FunctionString &= UCase(strSymbol)
                                Select Case UCase(strSymbol)
                                    Case "EXECSQL"
                                        FunctionIndex = Functions.ExecSQL
                                    Case "NAME"
                                        FunctionIndex = Functions.Name
                                    Case "REPORT"
                                        FunctionIndex = Functions.Report
                                    Case "CHART"
                                        FunctionIndex = Functions.Chart
                                    Case Else
                                        FunctionIndex = Functions.None
                                        Throw New System.ApplicationException("Syntax error. Unknown function name " & _
                                          """" & strSymbol & """" & ".")
                                End Select
                                ParsingStatus = ParsingFlags.FunctionName
                            Case ParsingFlags.FunctionName
                                If strSymbol = "(" Then
                                    FunctionString &= strSymbol
                                    ParsingStatus = ParsingFlags.LeftParenthesis
                                Else
                                    Throw New System.ApplicationException("Syntax error. Expected " & _
                                      """" & "(" & """" & " after a function name.")
                                End If
                            Case ParsingFlags.LeftParenthesis
                                ' "(" directly followed by ")" is a function with no parameters.
                                ' The rest of this line is the first line of SQL.
                                If strSymbol = ")" Then ' the right parenthesis is met. It stands for SQL statement is ready.
                                    FunctionString &= strSymbol
                                    ParsingStatus = ParsingFlags.SQL
                                    SQL = GetLineOfSQL(Mid(StartUp.xrf.LineBuffer, idx, StartUp.xrf.LineBuffer.Length - idx + 1), CommentFlag)
                                    Return
                                Else
                                    ' The first parameter name follows "(". Later parameter names
                                    ' are handled in the ParameterValue branch.
                                    ParameterName = UCase(strSymbol)
                                    FunctionString &= ParameterName
                                    ParsingStatus = ParsingFlags.ParameterName
                                    If Not CheckParameterName(FunctionIndex, ParameterName) Then
                                        Throw New System.ApplicationException("Syntax error. Unknown parameter name " & _
                                          """" & strSymbol & """" & ".")
                                    End If
                                    ' CheckParameterName has already counted this GROUP. An 11th
                                    ' GROUP makes the count 11 and throws here, before slot 10 of
                                    ' a 10-slot array could be written.
                                    If GroupLevelCounter > MaxGroupsCount Then
                                        Throw New System.ApplicationException("Too much parameter name " & _
                                           """" & "GROUP" & """" & ". The number of parameter " & _
                                           """" & "GROUP" & """" & " can not be more than " & MaxGroupsCount & ".")
                                    End If
                                End If
                            Case ParsingFlags.ParameterName
                                If strSymbol <> "=" Then
                                    Throw New System.ApplicationException("Syntax error. Expected " & _
                                      """" & "=" & """" & " after the parameter name " & _
                                      """" & ParameterName & """" & ".")
                                Else
                                    FunctionString &= strSymbol
                                    ParsingStatus = ParsingFlags.ParameterEqual
                                End If
                            Case ParsingFlags.ParameterEqual
                                ' The value is not stored into its field yet. That happens when
                                ' the next token shows whether a comma list continues or the
                                ' parameter is finished.
                                ParameterValue = strSymbol
                                ParameterFullValue = strWord
                                FunctionString &= strWord
                                ParsingStatus = ParsingFlags.ParameterValue
                            Case ParsingFlags.ParameterValue
                                ' Runs on the token after a value and stores the pending value.
                                ' List parameters store ParameterFullValue, so after "CELL = A1 ,
                                ' B2 )" the ")" token stores "A1,B2". The others store only the
                                ' last quote-trimmed token.
                                Select Case ParameterName
                                    Case "CONNECT"
                                        DataSource = ParameterValue
                                    Case "NAME"
                                        NameListString = ParameterFullValue
                                    Case "SHEET"
                                        SheetName = ParameterValue
                                    Case "TYPE"
                                        ReportType = ParameterValue
                                    Case "FILLORDER"
                                        FillOrder = ParameterValue
                                    Case "CELL"
                                        CellListString = ParameterFullValue
                                    Case "RANGE"
                                        IsCopyRange = "N"c
                                        RangeString = ParameterValue
                                    Case "COPYRANGE"
                                        IsCopyRange = "Y"c
                                        RangeString = ParameterValue
                                    ' RESERVE and RANGECOUNT share one field, so the later one in
                                    ' the header wins.
                                    Case "RESERVE", "RANGECOUNT"
                                        RangeCount = ParameterValue
                                    Case "GROUP"
                                        ' Each GROUP takes its own slot and clears that slot's
                                        ' range, so a GROUPRANGE only ever attaches to the GROUP
                                        ' just before it.
                                        GroupString(GroupLevelCounter - 1) = ParameterFullValue
                                        GroupRangeString(GroupLevelCounter - 1) = ""
                                    Case "GROUPRANGE"
                                        ' A GROUPRANGE before any GROUP has no slot to fill. Index
                                        ' GroupLevelCounter - 1 would be -1.
                                        If GroupLevelCounter = 0 Then
                                            Throw New System.ApplicationException("Syntax error. Parameter " & _
                                            """" & "GROUPRANGE" & """" & " must follow parameter " & _
                                            """" & "GROUP" & """" & ".")
                                        End If
                                        GroupRangeString(GroupLevelCounter - 1) = ParameterValue
                                    Case "IMAGE"
                                        ImageListString = ParameterFullValue
                                    Case "PAGEBREAK"
                                        PageBreak = ParameterFullValue
                                    Case "NODATA"
                                        NoData = ParameterValue
                                End Select
                                ' Only NAME, CELL, GROUP, IMAGE and PAGEBREAK accept comma lists.
                                ' The comma is added to the full value, and the next token is read
                                ' as another item.
                                If strSymbol = "," Then
                                    Select Case ParameterName
                                        Case "NAME", "CELL", "GROUP", "IMAGE", "PAGEBREAK"
                                            ParameterFullValue += strWord
                                            FunctionString &= strWord
                                            ParsingStatus = ParsingFlags.ParameterSeparator
                                        Case Else
                                            Throw New System.ApplicationException("Syntax error. " & _
                                              "Unexpected character " & """" & "," & """" & " for the parameter " & _
                                              """" & ParameterName & """" & ".")
                                    End Select
                                Else
                                    ' ")" closes the header, and whatever follows it on this line
                                    ' starts the SQL.
                                    If strSymbol = ")" Then 'SQL statement starts from here
                                        ParsingStatus = ParsingFlags.SQL
                                        FunctionString &= strSymbol
                                        SQL = GetLineOfSQL(Mid(StartUp.xrf.LineBuffer, idx, StartUp.xrf.LineBuffer.Length - idx + 1), CommentFlag)
                                        Return
                                    Else
                                        ' Any other token begins the next parameter. Parameters
                                        ' are separated only by whitespace, and the echo puts a
                                        ' space before each name.
                                        ParameterName = UCase(strSymbol)
                                        FunctionString &= " " & ParameterName
                                        ParsingStatus = ParsingFlags.ParameterName
                                        If Not CheckParameterName(FunctionIndex, ParameterName) Then
                                            Throw New System.ApplicationException("Syntax error. Unknown parameter name " & _
                                            """" & strSymbol & """" & ".")
                                        End If
                                        If GroupLevelCounter > MaxGroupsCount Then
                                            Throw New System.ApplicationException("Too much parameter name " & _
                                               """" & "GROUP" & """" & ". The number of parameter " & _
                                               """" & "GROUP" & """" & " can not be more than " & MaxGroupsCount & ".")
                                        End If
                                    End If
                                End If
                            ' The token after a comma is added to the list, and the state returns
                            ' to ParameterValue. Further commas keep it in this state, so "A1,,B2"
                            ' is added to the list as written.
                            Case ParsingFlags.ParameterSeparator
                                ParameterValue = strSymbol
                                ParameterFullValue += strWord
                                FunctionString &= strWord
                                If strSymbol <> "," Then ParsingStatus = ParsingFlags.ParameterValue
                            ' Before any "@" line, or after an error, tokens are ignored until the
                            ' next "@" line starts a new function.
                            Case ParsingFlags.None
                                Return
                            ' Tokens that reach a state with no rule, such as a second "=", end
                            ' the parse with an "Unexpected" error.
                            Case Else
                                Throw New System.ApplicationException("Syntax error. " & _
                                           "Unexpected " & """" & strSymbol & """" & ".")
                        End Select 'ParsingStatus
                    End If
                End While
            Catch ex As Exception
                ' After an error the state drops to None, so the rest of the broken function is
                ' skipped. IsReady stays False, and GetFunction keeps reading until a new "@" line
                ' or the end of input.
                ParsingStatus = ParsingFlags.None
                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & FunctionString, True)
                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Parse error in [" & FunctionLabel & "].", ex.Message)
            End Try

        End Sub '=== End of ParseLine

        '================================================================================
        'Function:      GetFunction
        'Description:   Read an excel function from the content of xrf file.
        'Parameter:     srText -- a StreamReader object of xrf file
        '               txtText -- a text control in "Start window" mode
        '================================================================================
        Friend Sub GetFunction(ByRef srText As System.IO.StreamReader, ByRef txtText As System.Windows.Forms.RichTextBox)

            ' Reads until one function is complete. The first ParseLine works on the line already
            ' in LineBuffer, which is how an "@" line that ended the previous function becomes the
            ' header of this one.
            Try
                ' Resets all fields, including IsReady and the parse state, then gives the group
                ' arrays their 10 parsing slots.
                Initialize()
                ReDim GroupString(MaxGroupsCount - 1)
                ReDim GroupRangeString(MaxGroupsCount - 1)

                While True
                    ParseLine()
                    ' IsReady is set either by ParseLine, when the next "@" line ends the SQL, or
                    ' below at end of input.
                    If IsReady Then Exit While
                    If StartUp.isInWinMode Then
                        ' In window mode LineCounter is the index of the next line to take from
                        ' the text box. For example, with 3 lines, indexes 0 to 2 are read and the
                        ' fourth check ends the input.
                        If StartUp.xrf.LineCounter >= txtText.Lines.Count Then
                            StartUp.xrf.ReadFinished = True
                            ' Input has run out. A function that reached its SQL is complete. One
                            ' still inside its header, or after an error, is not made ready.
                            If ParsingStatus = ParsingFlags.SQL Then
                                IsReady = True
                            End If
                            Exit While
                        Else
                            ' Lines from the text box are used as they are, while lines from the
                            ' stream are trimmed. In both cases LineCounter counts the lines read.
                            StartUp.xrf.LineBuffer = txtText.Lines(StartUp.xrf.LineCounter)
                            StartUp.xrf.LineCounter += 1
                        End If
                    Else
                        If srText.EndOfStream Then
                            StartUp.xrf.ReadFinished = True
                            If ParsingStatus = ParsingFlags.SQL Then
                                IsReady = True
                            End If
                            Exit While
                        Else
                            StartUp.xrf.LineBuffer = srText.ReadLine.Trim()
                            StartUp.xrf.LineCounter += 1
                        End If
                    End If
                End While

                ' Removes whitespace left at the end of the last SQL line before the SQL is run
                ' and logged.
                SQL = (SQL.TrimEnd(Chr(32), Chr(9), Chr(10), Chr(13)))
                ' Shrinks the arrays to the number of GROUPs read, e.g. two GROUPs leave two
                ' slots. With none, the size of -1 leaves zero-length arrays.
                ReDim Preserve GroupString(GroupLevelCounter - 1)
                ReDim Preserve GroupRangeString(GroupLevelCounter - 1)
            Catch ex As Exception
                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & FunctionString, True)
                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Parse error in [" & FunctionLabel & "].", ex.Message)
            End Try

        End Sub '=== End of GetFunction

        '================================================================================
        'Function:      GetDataSourceIndex
        'Description:   Return the index representing a data source.
        'Parameter:     strTarget -- name or index 
        'Return Value:  Return the index that refers to a data source. Returns 0 if the 
        '               input "strTarget" equals ""; returns -1 if it is neither a name 
        '               of a data source nor a legal index.
        '================================================================================
        Private Function GetDataSourceIndex(ByVal strTarget As String) As Short

            ' A blank CONNECT selects the first data source.
            If strTarget = "" Then
                GetDataSourceIndex = 0
            Else
                Dim i As Short
                ' A name match is tried first, so a data source literally named "2" wins over the
                ' second data source.
                For i = 0 To StartUp.xrf.DataSources.Count - 1
                    If StartUp.xrf.DataSources(i).Name = strTarget Then
                        GetDataSourceIndex = i
                        Exit Function
                    End If
                Next

                Dim iIndex As Short
                ' This point is reached only when no name matched. A numeric value is then read as
                ' a 1-based index, e.g. "2" with three sources gives 1, while "0" or "4" gives -1.
                If i >= StartUp.xrf.DataSources.Count Then
                    ' It is not a name of data source. Try it as an index of data source.
                    If IsNumeric(strTarget) Then
                        ' A numeric value outside the Short range throws here. The exception
                        ' reaches the caller's Catch and is logged as a failure.
                        iIndex = CShort(strTarget) - 1
                        If iIndex >= 0 And iIndex <= StartUp.xrf.DataSources.Count - 1 Then
                            GetDataSourceIndex = iIndex
                            Exit Function
                        End If
                    End If
                End If

                ' -1 tells every caller to log "Can not find data source" and return False.
                GetDataSourceIndex = -1
            End If

        End Function '=== End of GetDataSourceIndex

        '================================================================================
        'Function:      ExecuteSQL
        'Description:   Execute a sql statement.
        'Return Value:  Return true if any error is not met; Otherwise, return false.
        '================================================================================
        Private Function ExecuteSQL() As Boolean

            ' Returns True only if the data source resolves, is connected, and the command runs
            ' without an exception. Every failure is logged before returning False.
            Dim blnRtn As Boolean = False
            Dim db As Short

            Try
                db = GetDataSourceIndex(DataSource)
                If db < 0 Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Connection error in [" & _
                    FunctionLabel & "]. Can not find data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If
                ' The index must also be connected in StartUp.xrf. Resolving a name alone is not
                ' enough to run the command.
                If Not StartUp.xrf.DSConnected(db) Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Connection error in [" & _
                    FunctionLabel & "]. Can not connect to the data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If

                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, SQL, False)
                Using cmdTmp As DbCommand = StartUp.xrf.Connection(db).CreateCommand()
                    cmdTmp.CommandText = SQL
                    ' A CommandTimeout of 0 lets the command run without a time limit.
                    cmdTmp.CommandTimeout = 0
                    cmdTmp.ExecuteNonQuery()
                End Using

                blnRtn = True
            Catch ex As Exception
                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Failed to execute function " & "EXECSQL" & ".", ex.Message)
            End Try

            ExecuteSQL = blnRtn

        End Function '=== End of ExecuteSQL

        '================================================================================
        'Function:      ExecuteName
        'Description:   Execute sql and fills data to cells.
        'Return Value:  Return true if success; Otherwise, return false.
        '================================================================================
        Private Function ExecuteName() As Boolean

            ' Runs SQL and copies the first row into named items of StartUp.xrf.Document. Column j
            ' goes to the j-th name in the NAME list. Returns True only when a row was read.
            Dim blnRtn As Boolean = False
            Dim db As Short

            Try
                db = GetDataSourceIndex(DataSource)
                If db < 0 Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Connection error in [" & _
                    FunctionLabel & "]. Can not find data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If
                If Not StartUp.xrf.DSConnected(db) Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Connection error in [" & _
                    FunctionLabel & "]. Can not connect to the data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If

                Dim intNameCount As Integer, arrName() As String
                ' SplitList fills at most this preallocated array. intNameCount reports how many
                ' names it found.
                ReDim arrName(MaxItemsOfListCount - 1)
                ' intNameCount receives the number of names found.
                StringPro.SplitList(NameListString, intNameCount, arrName)
                If intNameCount = 0 Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Syntax error. There is a lack of the parameter " & _
                                            """" & "NAME" & """" & ".", "")
                    Exit Function
                ElseIf arrName(0) = "" Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Syntax error. It is not a valid name " & _
                                            """" & """" & " for the parameter " & _
                                            """" & "NAME" & """" & ".", "")
                    Exit Function
                End If

                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, SQL, False)
                Using cmdTmp As DbCommand = StartUp.xrf.Connection(db).CreateCommand()
                    cmdTmp.CommandText = SQL
                    cmdTmp.CommandTimeout = 0
                    Using reader As DbDataReader = cmdTmp.ExecuteReader()
                        Dim j As Short
                        ' Only the first row is used, which is why the record count shown is 1.
                        ' Any later rows are not read.
                        If reader.Read Then
                            If StartUp.isInWinMode Then StartUp.frmRun.lblRecordCnt.Text = 1
                            StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & _
                                                 "Returns 1 record from the data source.", True)
                            ' Stops at the shorter of the column list and the name list. Extra
                            ' columns are ignored, and extra names keep their old values.
                            For j = 0 To reader.FieldCount - 1
                                If j >= intNameCount Then Exit For
                                ' The column's declared type picks the value kind for
                                ' XLUpdateName. Columns of other types, such as Boolean or binary,
                                ' are skipped without error.
                                Select Case System.Type.GetTypeCode(reader.GetFieldType(j))
                                    Case TypeCode.String, TypeCode.Char
                                        XMLExcel.XLUpdateName(StartUp.xrf.Document, _
                                                              arrName(j), reader.GetValue(j), XMLExcel.DataTypeValues.StringType)
                                    Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, _
                                        TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, _
                                        TypeCode.Int64, TypeCode.UInt64, _
                                        TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                                        XMLExcel.XLUpdateName(StartUp.xrf.Document, _
                                                              arrName(j), reader.GetValue(j), XMLExcel.DataTypeValues.NumericType)
                                    Case TypeCode.DateTime
                                        XMLExcel.XLUpdateName(StartUp.xrf.Document, _
                                                              arrName(j), reader.GetValue(j), XMLExcel.DataTypeValues.DateType)
                                End Select
                            Next
                            ' True is set only after the row was copied. An empty result is logged
                            ' as 0 records, and the function reports Failure.
                            blnRtn = True
                        Else
                            StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & _
                                                 "Returns 0 record from the data source.", True)
                        End If
                        ' Closes the reader explicitly before the Using blocks dispose it and its
                        ' command.
                        If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then reader.Close()
                    End Using
                End Using

            Catch ex As Exception
                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Failed to execute function " & "NAME" & ".", ex.Message)
            End Try

            ExecuteName = blnRtn

        End Function '=== End of ExecuteName

        '================================================================================
        'Function:      ExecuteReport
        'Description:   Execute sql and fills data to cells.
        'Return Value:  Return true if success; Otherwise, return false.
        '================================================================================
        Friend Function ExecuteReport()

            ' Checks run in a fixed order: data source, sheet, TYPE, FILLORDER. Each check logs
            ' and returns False on failure. Only then are the settings copied to StartUp.xlrpt and
            ' the SQL reader handed to its Run.
            ExecuteReport = False
            Dim db As Short

            Try
                ' Clears the shared report object first, so settings from an earlier REPORT or
                ' CHART are not reused.
                StartUp.xlrpt.Initialize()

                db = GetDataSourceIndex(DataSource)
                If db < 0 Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Connection error in [" & _
                    FunctionLabel & "]. Can not find data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If
                If Not StartUp.xrf.DSConnected(db) Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Connection error in [" & _
                    FunctionLabel & "]. Can not connect to the data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If

                ' SheetName must name an existing worksheet in the document, otherwise nothing is
                ' run.
                StartUp.xlrpt.WorksheetPart = XMLExcel.XLGetWorksheetPart(StartUp.xrf.Document, SheetName)
                If StartUp.xlrpt.WorksheetPart Is Nothing Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                    "Syntax error. The sheet " & SheetName & " does not exist.", "")
                    Exit Function
                End If

                '-- 1. Get ReportType
                Select Case ReportType.ToUpper
                    ' FIX copies the range only with COPYRANGE. For example, TYPE=FIX with no
                    ' range parameter leaves IsCopyRange at Char.MinValue, which gives False.
                    Case "FIX"
                        StartUp.xlrpt.ReportType = Report.ReportTypeValues.FixTable
                        If IsCopyRange = "Y" Then
                            StartUp.xlrpt.IsCopyRange = True
                        Else
                            StartUp.xlrpt.IsCopyRange = False
                        End If
                    ' VAR or blank copies the range unless RANGE was given. For example, a header
                    ' with neither RANGE nor COPYRANGE gives True.
                    Case "VAR", ""
                        StartUp.xlrpt.ReportType = Report.ReportTypeValues.VarTable
                        If IsCopyRange = "N" Then
                            StartUp.xlrpt.IsCopyRange = False
                        Else
                            StartUp.xlrpt.IsCopyRange = True
                        End If
                    Case Else
                        StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                        "Syntax error. Unknown value " & """" & ReportType & """" & " for the parameter " & _
                        """" & "TYPE" & """" & ".", "")
                        Exit Function
                End Select

                '-- 2. Get FillOrder
                Select Case FillOrder.ToUpper
                    ' "ROW", "ROWRANGE" or blank give 0, and "COL" or "COLRANGE" give 1, in any
                    ' case.
                    Case "ROW", "ROWRANGE", ""
                        StartUp.xlrpt.FillOrder = 0
                    Case "COL", "COLRANGE"
                        StartUp.xlrpt.FillOrder = 1
                    Case Else
                        StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                        "Syntax error. Unknown value " & """" & FillOrder & """" & " for the parameter " & _
                        """" & "FILLORDER" & """" & ".", "")
                        Exit Function
                End Select

                '-- 3. Set other parameters
                StartUp.xlrpt.CellListString = CellListString
                StartUp.xlrpt.RangeString = RangeString
                StartUp.xlrpt.GroupString = GroupString
                StartUp.xlrpt.GroupRangeString = GroupRangeString
                StartUp.xlrpt.ImageListString = ImageListString
                StartUp.xlrpt.PageBreakString = PageBreak
                ' Non-numeric text leaves the value set by Initialize. The next line then forces
                ' anything other than 2 to 1, so "3", "0" or blank all give 1.
                If IsNumeric(RangeCount) Then StartUp.xlrpt.RangeCount = CShort(RangeCount)
                If StartUp.xlrpt.RangeCount <> 2 Then StartUp.xlrpt.RangeCount = 1
                ' DELRANGE and DELSHEET are matched in any case. Every other value, including
                ' blank, means no action when there is no data.
                Select Case NoData.ToUpper
                    Case "DELRANGE"
                        StartUp.xlrpt.NoDataAction = Report.NoDataActionValues.DeleteRange
                    Case "DELSHEET"
                        StartUp.xlrpt.NoDataAction = Report.NoDataActionValues.DeleteSheet
                    Case Else
                        StartUp.xlrpt.NoDataAction = Report.NoDataActionValues.DoNothing
                End Select

                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, SQL, False)
                Using cmdTmp As DbCommand = StartUp.xrf.Connection(db).CreateCommand()
                    cmdTmp.CommandText = SQL
                    cmdTmp.CommandTimeout = 0
                    ' The open reader is handed to StartUp.xlrpt, whose Run reads the rows from
                    ' it.
                    StartUp.xlrpt.DataReader = cmdTmp.ExecuteReader()
                    Try
                        StartUp.xlrpt.Run()
                    Finally
                        ' The Finally closes the reader even when Run throws. The exception then
                        ' goes on to the outer Catch, which logs it, and the function returns
                        ' False.
                        If Not (StartUp.xlrpt.DataReader Is Nothing) AndAlso Not StartUp.xlrpt.DataReader.IsClosed Then StartUp.xlrpt.DataReader.Close()
                    End Try
                End Using

                ExecuteReport = True
            Catch ex As Exception
                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Failed to execute function " & "REPORT" & ".", ex.Message)
            End Try

        End Function '=== End of ExecuteReport

        '================================================================================
        'Function:      ExecuteChart
        'Description:   Execute sql and fills data to cells.
        'Return Value:  Return true if success; Otherwise, return false.
        '================================================================================
        Friend Function ExecuteChart()

            ' Follows the same steps and parameter mapping as ExecuteReport through the same
            ' StartUp.xlrpt object. Only the text of the final error message differs.
            ExecuteChart = False
            Dim db As Short

            Try
                ' Resets the shared report object so that an earlier REPORT's settings do not leak
                ' into this CHART.
                StartUp.xlrpt.Initialize()

                db = GetDataSourceIndex(DataSource)
                If db < 0 Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                    "Connection error in [" & FunctionLabel & _
                    "]. Can not find data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If
                If Not StartUp.xrf.DSConnected(db) Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                    "Connection error in [" & FunctionLabel & _
                    "]. Can not connect to the data source " & """" & DataSource & """" & ".", "")
                    Exit Function
                End If

                StartUp.xlrpt.WorksheetPart = XMLExcel.XLGetWorksheetPart(StartUp.xrf.Document, SheetName)
                If StartUp.xlrpt.WorksheetPart Is Nothing Then
                    StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                    "Syntax error. The sheet " & SheetName & " does not exist.", "")
                    Exit Function
                End If

                '-- 1. Get ReportType
                Select Case ReportType.ToUpper
                    Case "FIX"
                        StartUp.xlrpt.ReportType = Report.ReportTypeValues.FixTable
                        If IsCopyRange = "Y" Then
                            StartUp.xlrpt.IsCopyRange = True
                        Else
                            StartUp.xlrpt.IsCopyRange = False
                        End If
                    Case "VAR", ""
                        StartUp.xlrpt.ReportType = Report.ReportTypeValues.VarTable
                        If IsCopyRange = "N" Then
                            StartUp.xlrpt.IsCopyRange = False
                        Else
                            StartUp.xlrpt.IsCopyRange = True
                        End If
                    Case Else
                        StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                        "Syntax error. Unknown value " & """" & ReportType & """" & " for the parameter " & _
                        """" & "TYPE" & """" & ".", "")
                        Exit Function
                End Select

                '-- 2. Get FillOrder
                Select Case FillOrder.ToUpper
                    Case "ROW", "ROWRANGE", ""
                        StartUp.xlrpt.FillOrder = 0
                    Case "COL", "COLRANGE"
                        StartUp.xlrpt.FillOrder = 1
                    Case Else
                        StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, _
                        "Syntax error. Unknown value " & """" & FillOrder & """" & " for the parameter " & _
                        """" & "FILLORDER" & """" & ".", "")
                        Exit Function
                End Select

                '-- 3. Set other parameters
                StartUp.xlrpt.CellListString = CellListString
                StartUp.xlrpt.RangeString = RangeString
                StartUp.xlrpt.GroupString = GroupString
                StartUp.xlrpt.GroupRangeString = GroupRangeString
                StartUp.xlrpt.ImageListString = ImageListString
                StartUp.xlrpt.PageBreakString = PageBreak
                ' RangeCount gets the same normalisation as in ExecuteReport: only 2 stays 2, and
                ' every other value becomes 1.
                If IsNumeric(RangeCount) Then StartUp.xlrpt.RangeCount = CShort(RangeCount)
                If StartUp.xlrpt.RangeCount <> 2 Then StartUp.xlrpt.RangeCount = 1
                Select Case NoData.ToUpper
                    Case "DELRANGE"
                        StartUp.xlrpt.NoDataAction = Report.NoDataActionValues.DeleteRange
                    Case "DELSHEET"
                        StartUp.xlrpt.NoDataAction = Report.NoDataActionValues.DeleteSheet
                    Case Else
                        StartUp.xlrpt.NoDataAction = Report.NoDataActionValues.DoNothing
                End Select

                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, SQL, False)
                Using cmdTmp As DbCommand = StartUp.xrf.Connection(db).CreateCommand()
                    cmdTmp.CommandText = SQL
                    cmdTmp.CommandTimeout = 0
                    ' As in ExecuteReport, the reader is passed to StartUp.xlrpt.Run and closed in
                    ' the Finally.
                    StartUp.xlrpt.DataReader = cmdTmp.ExecuteReader()
                    Try
                        StartUp.xlrpt.Run()
                    Finally
                        If Not (StartUp.xlrpt.DataReader Is Nothing) AndAlso Not StartUp.xlrpt.DataReader.IsClosed Then StartUp.xlrpt.DataReader.Close()
                    End Try
                End Using

                ExecuteChart = True
            Catch ex As Exception
                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Failed to execute function " & "CHART" & ".", ex.Message)
            End Try

        End Function '=== End of ExecuteChart

        '================================================================================
        'Function:      Execute
        'Description:   Execute the function according to the function name.
        '================================================================================
        Friend Sub Execute()

            ' Logs the header, counts the call, then runs the matching executor and logs Success
            ' or Failure from its result.
            Dim blnRtn As Boolean

            Try
                blnRtn = False
                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & FunctionString, True)
                ' Every call is counted, including calls that fail or are skipped. The count is
                ' shown in the window as "#,###", so 1200 appears as "1,200".
                StartUp.xrf.SQLsCount += 1
                If StartUp.isInWinMode Then
                    StartUp.frmRun.lblSQLsCount.Text = StartUp.xrf.SQLsCount.ToString("#,###")
                    StartUp.frmRun.lblFunctionNo.Text = FunctionLabel
                    StartUp.frmRun.lblRecordCnt.Text = 0
                End If
                ' From the 11th call on, the function is logged as not executed and the Sub
                ' returns. Neither Success nor Failure is logged for these calls.
                If StartUp.xrf.SQLsCount > 10 Then
                    StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & _
                                         "The sql statement is not executed for the limit of " & 10 & _
                                         " SQL statements. " & _
                                         "Please purchase a standard edition or professional edition.", True)
                    Exit Sub
                End If

                Select Case FunctionIndex
                    Case Functions.ExecSQL
                        ' When StartUp.isExpired is True, no executor runs, blnRtn stays False,
                        ' and the function is logged as Failure.
                        If Not StartUp.isExpired Then blnRtn = ExecuteSQL()
                    Case Functions.Name
                        If Not StartUp.isExpired Then blnRtn = ExecuteName()
                    Case Functions.Report
                        If Not StartUp.isExpired Then blnRtn = ExecuteReport()
                    Case Functions.Chart
                        If Not StartUp.isExpired Then blnRtn = ExecuteChart()
                End Select

                ' Reports only the executor's Boolean result. The detailed reasons were already
                ' logged by the executor.
                If blnRtn Then
                    StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & "Success.", True)
                Else
                    StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & FunctionLabel & "]    " & "Failure.", True)
                End If
            Catch ex As Exception
                ' Catches errors from the logging and window updates themselves. Errors inside the
                ' executors are caught and logged there.
                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Failed to excute function.", ex.Message)
            End Try

        End Sub '=== End of Execute

    End Class
End Namespace
