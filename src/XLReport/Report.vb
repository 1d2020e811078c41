' Fills an Open XML worksheet template with the rows of a DbDataReader, driven by option strings
' set before Run. Run checks the part and the reader, then parses the options in a fixed order,
' each parse using what the earlier ones set. When no groups exist or all ranges share one span
' along the fill direction, records are read in batches of up to 50000. Each batch resizes the
' template area, is written, gets page breaks and shifts Range forward. Otherwise records are
' placed one at a time from the template range of the level where their group values change.
' CompleteReport then handles empty results.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging

Namespace XLReport
''' <summary>
''' One instance holds a single report's options, parsed layout and read state; Initialize resets
''' the options and counters so the instance can be set up again for another part and reader.
''' </summary>
Public Class Report

    ''' <summary>
    ''' VarTable lets AdjustRange insert and delete copies of the template range to match the record
    ''' count. FixTable never inserts: it copies the range only when IsCopyRange is set, Run forces
    ''' RangeCount to 1 for it, and ParseGroupRange rejects group ranges of differing span.
    ''' </summary>
    Friend Enum ReportTypeValues
        VarTable = 0
        FixTable = 1
    End Enum

    ''' <summary>
    ''' Result of GetDataType for each reader column; every type code not listed there becomes
    ''' OtherType.
    ''' </summary>
    Public Enum DataTypeValues
        OtherType = 0
        NumericType = 1
        StringType = 2
        DateType = 3
    End Enum

    ''' <summary>
    ''' Kept as a Short and compared with the enum by value; CompleteReport applies NoDataAction
    ''' only when this is VarTable.
    ''' </summary>
    Friend ReportType As Short = ReportTypeValues.VarTable
    ''' <summary>
    ''' 0 lays records down the sheet, one range height per record; the else branches lay them
    ''' across columns, while ParseGroupRange, Run and PutDataForNotSameRange test for 1 explicitly.
    ''' </summary>
    Friend FillOrder As Short = 0

    ''' <summary>
    ''' Index is the 0-based position of the field in Fields, which matches the reader's column
    ''' order.
    ''' </summary>
    Friend Structure GroupFieldStruct
        Dim Index As Short
    End Structure

    ''' <summary>
    ''' Fields of one group level; Groups holds one entry per GROUP entry plus a last entry for
    ''' every field that is in no group.
    ''' </summary>
    Friend Structure GroupStruct
        Dim Fields() As GroupFieldStruct
    End Structure

    ''' <summary>
    ''' Placement read from the template cell by ParseImageFormat: Type is 0, 1 or 2 for MAS, MNS or
    ''' NMS, and Width and Height stay -1 unless a W or H word gives a number.
    ''' </summary>
    Friend Structure ImageFormatStruct
        Dim Type As Integer
        Dim Stretch As Boolean
        Dim Width As Single
        Dim Height As Single
    End Structure

    ''' <summary>
    ''' Size of the fixed arrays that StringPro.SplitList fills for the CELL, GROUP and image lists.
    ''' </summary>
    Private Const MaxItemsOfListCount As Short = 1024

    ''' <summary>
    ''' One entry per reader column, in reader order; ParseField creates them, the later parses add
    ''' cells, group membership and image flags, and CalculatePosition moves the cells after each
    ''' batch.
    ''' </summary>
    Dim Fields() As FieldStruct
    ''' <summary>
    ''' Cells for the fields in reader order, split by StringPro.SplitList; empty entries and fields
    ''' past the end of the list continue from the previous field's cell.
    ''' </summary>
    Friend CellListString As String = ""
    ''' <summary>
    ''' Optional explicit detail range; when empty, ParseRange uses the bounding box of the detail
    ''' field cells.
    ''' </summary>
    Friend RangeString As String = ""
    ''' <summary>
    ''' Index 0 is the outermost group's range and the last index the detail range; each group range
    ''' encloses the inner ones, and the fill steps move all of them forward as records are written.
    ''' </summary>
    Dim Range() As RangeStruct
    ''' <summary>
    ''' Layout taken after parsing; PutDataForNotSameRange uses it as the source of every placement
    ''' and recognises its first batch by Range(0) still matching it.
    ''' </summary>
    Dim InitRange() As RangeStruct
    Friend ImageListString As String = ""
    ''' <summary>
    ''' One format per field, indexed like Fields; only image fields get values from
    ''' ParseImageFormat.
    ''' </summary>
    Dim ImageFormats() As ImageFormatStruct
    ''' <summary>
    ''' Folder of the actual template file; image paths that are not URLs are combined with it.
    ''' </summary>
    Dim TemplateFolder As String

    ''' <summary>
    ''' Parsed by ParsePageBreak, for example 50R for a break every 50 records or 2G1 for one every
    ''' 2 groups of level 1.
    ''' </summary>
    Friend PageBreakString As String
    ''' <summary>
    ''' These three are set by ParsePageBreak; 0 disables record or group breaks, and
    ''' PageBreakGroupLevel is 1-based while DataGroupLevel is 0-based, hence the -1 in the
    ''' comparisons.
    ''' </summary>
    Dim PageBreakByRecord As Integer
    Dim PageBreakByGroup As Integer
    Dim PageBreakGroupLevel As Integer
    ''' <summary>
    ''' Built by ParseGroup with GroupString.Count + 1 entries so that Groups(h) lines up with
    ''' Range(h).
    ''' </summary>
    Private Groups() As GroupStruct
    ''' <summary>
    ''' True when every group range covers the same rows as Range(0); with row fill this lets Run
    ''' take the batch path.
    ''' </summary>
    Dim IsSameRowRange As Boolean

    ''' <summary>
    ''' Column counterpart of IsSameRowRange, used with column fill.
    ''' </summary>
    Dim IsSameColumnRange As Boolean
    ''' <summary>
    ''' Both counters persist across batches so breaks keep counting from one buffer to the next; a
    ''' group break resets the record counter.
    ''' </summary>
    Dim GroupCounterForPageBreak As Integer
    Dim RecordCounterForPageBreak As Integer

    ''' <summary>
    ''' Number of copies of the template range already on the sheet; AdjustRange inserts only beyond
    ''' this count and deletes the surplus when fewer records arrive.
    ''' </summary>
    Friend RangeCount As Short = 1
    ''' <summary>
    ''' What CompleteReport does with a VarTable report that read no record: keep the template,
    ''' delete Range(0), or delete the whole worksheet.
    ''' </summary>
    Friend Enum NoDataActionValues
        DoNothing = 0
        DeleteRange = 1
        DeleteSheet = 2
    End Enum
    Friend NoDataAction As Short = NoDataActionValues.DoNothing
    ''' <summary>
    ''' Passed to the insert helpers, and for FixTable decides whether AdjustRange copies the
    ''' template range onto the following positions.
    ''' </summary>
    Friend IsCopyRange As Boolean = False

    Friend WorksheetPart As WorksheetPart
    ''' <summary>
    ''' Must be open when Run starts; between batches the buffer readers leave it on the next unread
    ''' row.
    ''' </summary>
    Friend DataReader As System.Data.Common.DbDataReader
    Dim FieldsType() As DataTypeValues
    Dim RecordCount As Integer
    ''' <summary>
    ''' Records in the current batch; RecordCount is the running total over all batches read so far.
    ''' </summary>
    Dim RecordCountInBuffer As Integer
    ''' <summary>
    ''' Largest batch; ReadData and ReadGroupData stop after this many rows with ReadFinished left
    ''' False.
    ''' </summary>
    Const BufferMaxRow As Integer = 50000
    ''' <summary>
    ''' First index is the record within the batch, second the field; nulls are stored as empty
    ''' strings, and in grouped reads the unchanged group fields stay Nothing.
    ''' </summary>
    Dim DataBuffer(,) As Object
    ''' <summary>
    ''' Per buffered record, the level whose group values changed: 0 for the outermost, Range.Count
    ''' - 1 when only detail values differ.
    ''' </summary>
    Dim DataGroupLevel() As Short
    ''' <summary>
    ''' Set by the buffer readers when Read returns False; the fill loops stop on it and
    ''' CalculatePosition skips the shift after the last batch.
    ''' </summary>
    Dim ReadFinished As Boolean = False
    ''' <summary>
    ''' Values of the previous record, kept across batches so GetGroupLevel can compare a batch's
    ''' first record with the last record of the previous batch.
    ''' </summary>
    Dim FieldValueForGroup() As Object
    Dim DefaultCellsValue() As Object

    ' Used in the messages between REPORT functions and in the log file.
    Dim RecordIntervalInLog As Integer

    Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Resets options and counters to their defaults; Range, Groups and InitRange are rebuilt by
    ''' the parses that Run calls.
    ''' </summary>
    Friend Sub Initialize()
        WorksheetPart = Nothing
        DataReader = Nothing

        ReportType = ReportTypeValues.VarTable
        FillOrder = 0
        ReDim Fields(-1)
        CellListString = ""
        RangeString = ""
        ImageListString = ""
        ReDim ImageFormats(-1)
        RangeCount = 1
        NoDataAction = NoDataActionValues.DoNothing
        IsCopyRange = False
        PageBreakString = ""
        RecordCount = 0
        RecordCountInBuffer = 0
        ReadFinished = False
        RecordIntervalInLog = 0
        ReDim DefaultCellsValue(-1)
        ' Empty arrays make ParseGroup and ParseGroupRange see no groups unless the caller fills
        ' them.
        ReDim GroupString(-1)
        ReDim GroupRangeString(-1)
        ' Both start True so a report without groups takes the batch path.
        IsSameRowRange = True
        IsSameColumnRange = True
        GroupCounterForPageBreak = 0
        RecordCounterForPageBreak = 0
    End Sub

    ''' <summary>
    ''' Returns the 0-based position of the reader column named strTarget, or -1 when no name
    ''' matches or the reader throws; intCompare goes to StrComp, where 1 compares without regard to
    ''' case, as ParseGroup and ParseImageList request.
    ''' </summary>
    Private Function IndexInFields(ByRef dataReader As System.Data.Common.DbDataReader, _
                                    ByVal strTarget As String, Optional ByVal intCompare As Short = 0) As Short

        Dim intCounter As Short
        Dim intResult As Short = -1
        Try

            For intCounter = 0 To dataReader.FieldCount - 1
                If StrComp(dataReader.GetName(intCounter), strTarget, intCompare) = 0 Then
                    intResult = intCounter
                    Exit For
                End If
            Next

        Catch ex As Exception
        End Try

        Return intResult

    End Function

    ''' <summary>
    ''' Maps a column's CLR type to a report data type through its TypeCode; Boolean, Object, DBNull
    ''' and any other unlisted code fall to OtherType.
    ''' </summary>
    Private Function GetDataType(ByRef objType As Type) As DataTypeValues

        Dim DataType As DataTypeValues = DataTypeValues.OtherType

        Select Case System.Type.GetTypeCode(objType)
            Case TypeCode.Byte, TypeCode.Decimal, TypeCode.Double, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.SByte, TypeCode.Single, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                DataType = DataTypeValues.NumericType

            Case TypeCode.Char, TypeCode.String
                DataType = DataTypeValues.StringType

            Case TypeCode.DateTime
                DataType = DataTypeValues.DateType

            Case Else
                DataType = DataTypeValues.OtherType

        End Select

        Return DataType

    End Function

    ''' <summary>
    ''' Rebuilds Fields from the reader's columns with no image or group flags; it runs first
    ''' because every later parse indexes Fields.
    ''' </summary>
    Protected Sub ParseField()

        Dim i As Integer

        ReDim Fields(DataReader.FieldCount - 1)
        For i = 0 To DataReader.FieldCount - 1
            Fields(i).Index = i
            Fields(i).Type = GetDataType(DataReader.GetFieldType(i))
            Fields(i).IsImage = False
            Fields(i).InGroup = False
        Next

    End Sub

    ''' <summary>
    ''' Gives every field a 1-based row and column. An explicit entry is converted with GetRowIndex
    ''' and GetColumnIndex; an empty or missing entry is placed next to the previous field, one
    ''' column to the right with FillOrder 0 and one row down otherwise. Example with FillOrder 0,
    ''' three fields and the list B3: cells B3, C3 and D3.
    ''' </summary>
    Private Sub ParseCellList()
        Dim iItemCount As Integer
        Dim strArrItems(MaxItemsOfListCount - 1) As String
        Dim bMustParse As Boolean
        Dim i As Integer

        StringPro.SplitList(CellListString, iItemCount, strArrItems)
        If iItemCount = 0 Then
            Throw New ApplicationException("Syntax error. There is a lack of the parameter ""CELL"".")
        End If

        ' Empty cell list
        If strArrItems(0) = "" Then
            ' The first entry must be a cell because later empty entries are derived from Fields(i
            ' - 1), and field 0 has no predecessor.
            Throw New ApplicationException("Syntax error. It is not a valid cell """" for the parameter ""CELL"".")
        End If

        ' Entries beyond the number of fields are ignored.
        For i = 0 To Fields.Count - 1
            bMustParse = True
            If i < iItemCount Then
                If strArrItems(i) <> "" Then bMustParse = False
            End If
            If Not bMustParse Then ' The cell is not empty
                Fields(i).Cell.RowIndex = GetRowIndex(strArrItems(i))
                Fields(i).Cell.ColumnIndex = GetColumnIndex(strArrItems(i))
                ' A non-positive row or column from the conversion stops the report with a syntax
                ' error naming the entry.
                If Fields(i).Cell.RowIndex <= 0 Or Fields(i).Cell.ColumnIndex <= 0 Then
                    Throw New ApplicationException("Syntax error. It is not a valid cell """ & strArrItems(i) & """ for the parameter ""CELL"".")
                End If
            Else
                If FillOrder = 0 Then
                    Fields(i).Cell.RowIndex = Fields(i - 1).Cell.RowIndex
                    Fields(i).Cell.ColumnIndex = Fields(i - 1).Cell.ColumnIndex + 1
                Else
                    Fields(i).Cell.RowIndex = Fields(i - 1).Cell.RowIndex + 1
                    Fields(i).Cell.ColumnIndex = Fields(i - 1).Cell.ColumnIndex
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Computes the bounding box of the fields in no group and stores it, or a validated explicit
    ''' RangeString, as the detail range in the last slot of Range. Range gets GroupString.Count + 1
    ''' slots, so ParseGroup must already have trimmed GroupString and set InGroup. Example: detail
    ''' fields at B3, C3 and D3 give begin B3, end D3, Height 1, Width 3.
    ''' </summary>
    Private Sub ParseRange()
        ' If the range isn't entire row or column, then it is a absolute invariable position.
        Dim TempRange As RangeStruct
        Dim i As Integer
        Dim SuggestedRangeString As String

        ' Zero marks an unset bound, so the first detail field sets all four.
        With TempRange
            .BeginCell.RowIndex = 0
            .BeginCell.ColumnIndex = 0
            .EndCell.RowIndex = 0

            .EndCell.ColumnIndex = 0
        End With

        ReDim Range(GroupString.Count)
        ' Get the excatly range of the fields.
        For i = 0 To Fields.Count - 1
            If Not Fields(i).InGroup Then
                If TempRange.BeginCell.RowIndex = 0 Or TempRange.BeginCell.RowIndex > Fields(i).Cell.RowIndex Then TempRange.BeginCell.RowIndex = Fields(i).Cell.RowIndex
                If TempRange.EndCell.RowIndex = 0 Or TempRange.EndCell.RowIndex < Fields(i).Cell.RowIndex Then TempRange.EndCell.RowIndex = Fields(i).Cell.RowIndex
                If TempRange.BeginCell.ColumnIndex = 0 Or TempRange.BeginCell.ColumnIndex > Fields(i).Cell.ColumnIndex Then TempRange.BeginCell.ColumnIndex = Fields(i).Cell.ColumnIndex
                If TempRange.EndCell.ColumnIndex = 0 Or TempRange.EndCell.ColumnIndex < Fields(i).Cell.ColumnIndex Then TempRange.EndCell.ColumnIndex = Fields(i).Cell.ColumnIndex
            End If
        Next
        With TempRange
            .Height = .EndCell.RowIndex - .BeginCell.RowIndex + 1
            .Width = .EndCell.ColumnIndex - .BeginCell.ColumnIndex + 1
        End With

        ' Without a range option the detail range is exactly the bounding box.
        If RangeString = "" Then
            Range(Range.Count - 1).BeginCell.RowIndex = TempRange.BeginCell.RowIndex
            Range(Range.Count - 1).BeginCell.ColumnIndex = TempRange.BeginCell.ColumnIndex
            Range(Range.Count - 1).EndCell.RowIndex = TempRange.EndCell.RowIndex
            Range(Range.Count - 1).EndCell.ColumnIndex = TempRange.EndCell.ColumnIndex
            Range(Range.Count - 1).Height = TempRange.Height
            Range(Range.Count - 1).Width = TempRange.Width
        Else
            ' The parsed range is rejected when it carries a sheet name or any bound is not
            ' positive.
            Range(Range.Count - 1) = XLGetRange(RangeString)

            ' Invalid range
            If Range(Range.Count - 1).SheetName <> "" Or _
            Range(Range.Count - 1).BeginCell.RowIndex <= 0 Or _
            Range(Range.Count - 1).EndCell.RowIndex <= 0 Or _
            Range(Range.Count - 1).BeginCell.ColumnIndex <= 0 Or _
            Range(Range.Count - 1).EndCell.ColumnIndex <= 0 Then

                Throw New System.Exception("Syntax error. Failed to parse range '" & RangeString & "'. ")
            End If

            ' The explicit range must contain every detail cell; otherwise the message suggests
            ' the bounding box, written as whole rows or whole columns when the given range was
            ' written that way. Example: fields B3 to D3 with range B3:C3 under FillOrder 0 give
            ' the message that the range should be B3:D3.
            If Range(Range.Count - 1).BeginCell.RowIndex > TempRange.BeginCell.RowIndex Or _
               Range(Range.Count - 1).BeginCell.ColumnIndex > TempRange.BeginCell.ColumnIndex Or _
               Range(Range.Count - 1).EndCell.RowIndex < TempRange.EndCell.RowIndex Or _
               Range(Range.Count - 1).EndCell.ColumnIndex < TempRange.EndCell.ColumnIndex Then

                If FillOrder = 0 Then
                    If Range(Range.Count - 1).IsEntireRow Then
                        SuggestedRangeString = TempRange.BeginCell.RowIndex.ToString & ":" & _
                                              TempRange.EndCell.RowIndex.ToString
                    Else
                        SuggestedRangeString = _
                                          XMLExcel.ColumnNumberToName(TempRange.BeginCell.ColumnIndex) & _
                                          TempRange.BeginCell.RowIndex.ToString & ":" & _
                                          XMLExcel.ColumnNumberToName(TempRange.EndCell.ColumnIndex) & _
                                          TempRange.EndCell.RowIndex.ToString
                    End If

                Else
                    If Range(Range.Count - 1).IsEntireColumn Then
                        SuggestedRangeString = XMLExcel.ColumnNumberToName(TempRange.BeginCell.ColumnIndex) & ":" & _
                                        XMLExcel.ColumnNumberToName(TempRange.EndCell.ColumnIndex)
                    Else
                        SuggestedRangeString = _
                                         XMLExcel.ColumnNumberToName(TempRange.BeginCell.ColumnIndex) & _
                                         TempRange.BeginCell.RowIndex.ToString & ":" & _
                                         XMLExcel.ColumnNumberToName(TempRange.EndCell.ColumnIndex) & _
                                         TempRange.EndCell.RowIndex.ToString
                    End If
                End If
                Throw New ApplicationException("The range or copyrange should be " & SuggestedRangeString & ".")
            End If


            If FillOrder = 0 Then
                TempRange.BeginCell.RowIndex = Range(Range.Count - 1).BeginCell.RowIndex
                TempRange.EndCell.RowIndex = Range(Range.Count - 1).EndCell.RowIndex
                TempRange.Height = Range(Range.Count - 1).Height
            Else
                TempRange.BeginCell.ColumnIndex = Range(Range.Count - 1).BeginCell.ColumnIndex
                TempRange.EndCell.ColumnIndex = Range(Range.Count - 1).EndCell.ColumnIndex
                TempRange.Width = Range(Range.Count - 1).Width
            End If

        End If

        ' InitRange keeps this layout for now; ParseGroupRange assigns it again once the group
        ' ranges are final.
        InitRange = Range.Clone

    End Sub

    ''' <summary>
    ''' One entry per group level, outermost first; ParseGroup drops the entries from the first
    ''' blank one on.
    ''' </summary>
    Friend GroupString() As String

    ''' <summary>
    ''' Optional explicit range per group level, in the same order as GroupString; a blank entry
    ''' keeps the computed range.
    ''' </summary>
    Friend GroupRangeString() As String

    ''' <summary>
    ''' Resolves each group entry to field indexes, by 1-based column number when its first item is
    ''' numeric and by case-insensitive column name otherwise, and marks those fields with their
    ''' level. The remaining fields form the detail level at index GroupString.Count. Example with
    ''' five fields and groups 1 and 2,3: Groups(0) = {0}, Groups(1) = {1, 2}, Groups(2) = {3, 4},
    ''' and GroupLevel 0, 1, 1, 2, 2.
    ''' </summary>
    Private Sub ParseGroup()
        Dim DetailFieldsCount As Short
        Dim ItemCount As Short
        Dim StrArrItems(MaxItemsOfListCount - 1) As String
        Dim IsNumericType As Boolean
        Dim i, j As Integer

        ' Finds the first blank entry; i ends at GroupString.Count when there is none.
        For i = 0 To GroupString.Count - 1
            If GroupString(i).Trim = "" Then Exit For
        Next
        If i < GroupString.Count Then
            ' Keeps only the entries before the blank one; a blank first entry leaves GroupString
            ' empty.
            ReDim Preserve GroupString(i - 1)
        End If

        ReDim Groups(GroupString.Count)
        ReDim FieldValueForGroup(Fields.Count - 1)

        DetailFieldsCount = Fields.Count
        For i = 0 To GroupString.Count - 1
            StringPro.SplitList(GroupString(i), ItemCount, StrArrItems)
            If ItemCount <= 0 Then
                Exit For
            End If
            ReDim Groups(i).Fields(ItemCount - 1)
            IsNumericType = False
            ' The first item decides how every item of this entry is read, numbers or names.
            If IsNumeric(StrArrItems(0)) Then
                IsNumericType = True
            End If
            For j = 0 To ItemCount - 1
                If IsNumericType Then
                    ' Converted to a 0-based index; the bounds check below rejects 0 and numbers
                    ' past the last column.
                    Groups(i).Fields(j).Index = CShort(StrArrItems(j)) - 1
                Else
                    Groups(i).Fields(j).Index = IndexInFields(DataReader, StrArrItems(j), 1)
                End If
                If Groups(i).Fields(j).Index < 0 Or Groups(i).Fields(j).Index >= Fields.Count Then
                    Throw New ApplicationException("Syntax error. " & _
                    "Failed to parse group " & i + 1 & _
                    ". Can not find field """ & StrArrItems(j) & """.")
                End If

                Fields(Groups(i).Fields(j).Index).InGroup = True
                Fields(Groups(i).Fields(j).Index).GroupLevel = i
            Next
            ' Tracks how many fields remain for the detail level.
            DetailFieldsCount = DetailFieldsCount - Groups(i).Fields.Count
        Next
        ' The detail level sits after the last group, at the same index as the detail slot of
        ' Range.
        ReDim Groups(GroupString.Count).Fields(DetailFieldsCount - 1)
        j = 0
        For i = 0 To Fields.Count - 1
            If Not Fields(i).InGroup Then
                Fields(i).GroupLevel = GroupString.Count
                Groups(GroupString.Count).Fields(j).Index = i
                j = j + 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds every group level's range from the inside out: each starts as the next inner range
    ''' and grows to cover its own group field cells, so Range(0) encloses all others. An explicit
    ''' group range may replace it when it contains the computed one. It then records whether all
    ''' ranges share Range(0)'s rows and columns, which picks the fill path in Run. Example: detail
    ''' range B5:D5 and a level-1 field at B4 give Range(1) = B4:D5, Height 2.
    ''' </summary>
    Private Sub ParseGroupRange()
        Dim i, j As Integer
        Dim TempRange As RangeStruct
        Dim SuggestedRangeString As String

        IsSameRowRange = True
        IsSameColumnRange = True

        ' Without groups Range has a single slot and both flags stay True.
        If GroupString.Count = 0 Then Exit Sub

        If GroupRangeString.Count < GroupString.Count Then
            ' Padding keeps GroupRangeString(i) valid for every level; the new entries are
            ' Nothing, which VB string comparison treats as empty.
            ReDim Preserve GroupRangeString(GroupString.Count - 1)
        End If

        ' Runs from the innermost group outward so Range(i + 1) is final before Range(i) starts
        ' from it.
        For i = Range.Count - 2 To 0 Step -1
            Range(i) = Range(i + 1)
            For j = 0 To Groups(i).Fields.Count - 1
                If Range(i).BeginCell.RowIndex = 0 Or _
                    Range(i).BeginCell.RowIndex > Fields(Groups(i).Fields(j).Index).Cell.RowIndex Then
                    Range(i).BeginCell.RowIndex = Fields(Groups(i).Fields(j).Index).Cell.RowIndex
                End If
                If Range(i).EndCell.RowIndex = 0 Or _
                    Range(i).EndCell.RowIndex < Fields(Groups(i).Fields(j).Index).Cell.RowIndex Then
                    Range(i).EndCell.RowIndex = Fields(Groups(i).Fields(j).Index).Cell.RowIndex
                End If

                If Range(i).BeginCell.ColumnIndex = 0 Or _
                    Range(i).BeginCell.ColumnIndex > Fields(Groups(i).Fields(j).Index).Cell.ColumnIndex Then
                    Range(i).BeginCell.ColumnIndex = Fields(Groups(i).Fields(j).Index).Cell.ColumnIndex
                End If
                If Range(i).EndCell.ColumnIndex = 0 Or _
                    Range(i).EndCell.ColumnIndex < Fields(Groups(i).Fields(j).Index).Cell.ColumnIndex Then
                    Range(i).EndCell.ColumnIndex = Fields(Groups(i).Fields(j).Index).Cell.ColumnIndex
                End If
            Next

            Range(i).Height = Range(i).EndCell.RowIndex - Range(i).BeginCell.RowIndex + 1

            Range(i).Width = Range(i).EndCell.ColumnIndex - Range(i).BeginCell.ColumnIndex + 1

            ' An explicit group range is checked like the detail range: no sheet name, positive
            ' bounds, and it must contain the computed range, else the message suggests the
            ' computed one.
            If GroupRangeString(i) <> "" Then
                TempRange = XLGetRange(GroupRangeString(i))
                ' Invalid range
                If TempRange.SheetName <> "" Or _
                TempRange.BeginCell.RowIndex <= 0 Or _
                TempRange.EndCell.RowIndex <= 0 Or _
                TempRange.BeginCell.ColumnIndex <= 0 Or _
                TempRange.EndCell.ColumnIndex <= 0 Then

                    Throw New ApplicationException("Syntax error. Failed to parse grouprange '" & _
                                                   GroupRangeString(i) & "'.")
                End If
                ' Too small
                If TempRange.BeginCell.RowIndex > Range(i).BeginCell.RowIndex Or _
                   TempRange.BeginCell.ColumnIndex > Range(i).BeginCell.ColumnIndex Or _
                   TempRange.EndCell.RowIndex < Range(i).EndCell.RowIndex Or _
                   TempRange.EndCell.ColumnIndex < Range(i).EndCell.ColumnIndex Then

                    If FillOrder = 0 Then
                        If TempRange.IsEntireRow Then
                            SuggestedRangeString = Range(i).BeginCell.RowIndex.ToString & ":" & _
                                              Range(i).EndCell.RowIndex.ToString
                        Else
                            SuggestedRangeString = XMLExcel.ColumnNumberToName(Range(i).BeginCell.ColumnIndex) & _
                                              Range(i).BeginCell.RowIndex.ToString & ":" & _
                                              XMLExcel.ColumnNumberToName(Range(i).EndCell.ColumnIndex) & _
                                              Range(i).EndCell.RowIndex.ToString
                        End If
                    Else
                        If TempRange.IsEntireColumn Then
                            SuggestedRangeString = XMLExcel.ColumnNumberToName(Range(i).BeginCell.ColumnIndex) & ":" & _
                                              XMLExcel.ColumnNumberToName(Range(i).EndCell.ColumnIndex)
                        Else
                            SuggestedRangeString = XMLExcel.ColumnNumberToName(Range(i).BeginCell.ColumnIndex) & _
                                              Range(i).BeginCell.RowIndex.ToString & ":" & _
                                              XMLExcel.ColumnNumberToName(Range(i).EndCell.ColumnIndex) & _
                                              Range(i).EndCell.RowIndex.ToString
                        End If
                    End If
                    Throw New ApplicationException("The grouprange of group" & _
                                                    i + 1 & " should be " & _
                                                    SuggestedRangeString & ".")
                End If

                ' The explicit range replaces the computed one and is what the next outer level
                ' starts from.
                Range(i) = TempRange
            End If
        Next

        IsSameRowRange = True
        ' With row fill, group ranges with different rows turn off the batch path; RangeCount
        ' drops to 1 and FixTable reports are rejected.
        For i = 1 To Range.Count - 1
            If (Range(0).BeginCell.RowIndex <> Range(i).BeginCell.RowIndex) Or _
                (Range(0).EndCell.RowIndex <> Range(i).EndCell.RowIndex) Then
                IsSameRowRange = False
                If FillOrder = 0 Then
                    RangeCount = 1
                    If ReportType <> ReportTypeValues.FixTable Then Exit For
                    Throw New ApplicationException("The grouprange of groups should be same as the range in the fix table report.")
                End If

            End If
        Next

        IsSameColumnRange = True
        ' Column counterpart: with column fill, differing columns turn off the batch path, reset
        ' RangeCount and reject FixTable reports.
        For i = 1 To Range.Count - 1
            If (Range(0).BeginCell.ColumnIndex <> Range(i).BeginCell.ColumnIndex) Or _
               (Range(0).EndCell.ColumnIndex <> Range(i).EndCell.ColumnIndex) Then
                IsSameColumnRange = False
                If FillOrder = 1 Then
                    RangeCount = 1
                    If ReportType <> ReportTypeValues.FixTable Then Exit For
                    Throw New ApplicationException("The grouprange of groups should be same as the range in the fix table report.")
                End If
            End If
        Next

        ' Taken after all group ranges are final, so this is the template layout
        ' PutDataForNotSameRange places records from.
        InitRange = Range.Clone

    End Sub

    ''' <summary>
    ''' Reads image settings from the words of a template cell: MAS, MNS and NMS select Type 0, 1 or
    ''' 2, STRETCH sets Stretch, and a word such as W120 or H80 sets Width or Height when the rest
    ''' of it is numeric. Unknown words are ignored, and an exception keeps whatever was set before
    ''' it.
    ''' </summary>
    Private Sub ParseImageFormat(ByVal strImageFormat As String, ByRef ifImageField As ImageFormatStruct)
        Dim iPos As Integer
        Dim strTemp As String
        Dim strKeyWord As String

        Try
            ifImageField.Type = 0
            ifImageField.Stretch = False
            ifImageField.Width = -1
            ifImageField.Height = -1

            ' Only strGetWordBySymbol changes iPos, so the loop depends on it to move past each
            ' word.
            iPos = 1
            Do While iPos <= Microsoft.VisualBasic.Len(strImageFormat)
                ' UCase makes the keywords case-insensitive.
                strKeyWord = UCase(StringPro.strGetWordBySymbol(strImageFormat, iPos, False))
                Select Case strKeyWord
                    Case "MAS"
                        ifImageField.Type = 0

                    Case "MNS"
                        ifImageField.Type = 1

                    Case "NMS"
                        ifImageField.Type = 2

                    Case "STRETCH"
                        ifImageField.Stretch = True

                    Case Else
                        If Microsoft.VisualBasic.Left(strKeyWord, 1) = "W" Then
                            strTemp = Microsoft.VisualBasic.Mid(strKeyWord, 2)
                            If IsNumeric(strTemp) Then ifImageField.Width = CSng(strTemp)
                        ElseIf Microsoft.VisualBasic.Left(strKeyWord, 1) = "H" Then
                            strTemp = Microsoft.VisualBasic.Mid(strKeyWord, 2)
                            If IsNumeric(strTemp) Then ifImageField.Height = CSng(strTemp)
                        End If

                End Select

            Loop

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Marks the listed fields as images, reads each one's format from the text of its template
    ''' cell and then blanks that cell. It needs the cells from ParseCellList. ApplicationException
    ''' passes through unchanged; other errors are wrapped in a syntax error message.
    ''' </summary>
    Private Sub ParseImageList()
        Dim bIsNumericType As Boolean
        Dim iFieldIndex As Integer
        Dim iItemCount As Integer
        Dim strArrItems(MaxItemsOfListCount - 1) As String
        Dim i As Integer

        ReDim ImageFormats(Fields.Count - 1)

        Try
            StringPro.SplitList(ImageListString, iItemCount, strArrItems)

            If iItemCount > 0 Then
                bIsNumericType = False
                ' As in ParseGroup, the first item decides whether the list holds 1-based column
                ' numbers or column names.
                If IsNumeric(strArrItems(0)) Then
                    bIsNumericType = True
                End If
                For i = 0 To iItemCount - 1
                    If bIsNumericType Then
                        iFieldIndex = CShort(strArrItems(i)) - 1
                    Else
                        iFieldIndex = IndexInFields(DataReader, strArrItems(i), 1)
                    End If
                    If iFieldIndex < 0 Or iFieldIndex >= Fields.Count Then
                        Throw New ApplicationException( _
                        "Syntax error. Failed to parse image. Can not find field """ & strArrItems(i) & """ in the image list.")
                    End If
                    Fields(iFieldIndex).IsImage = True
                    ParseImageFormat(XLGetCellValue(WorksheetPart, Fields(iFieldIndex).Cell.RowIndex, Fields(iFieldIndex).Cell.ColumnIndex), ImageFormats(iFieldIndex))
                    XLInsertStringIntoCell(WorksheetPart, Fields(iFieldIndex).Cell, "")
                Next
                ' Set only when there is at least one image field, the only case in which the
                ' image code combines paths with it.
                TemplateFolder = My.Computer.FileSystem.GetParentPath(StartUp.xrf.ActualTemplateName)
            End If
        Catch ex As ApplicationException
            Throw ex

        Catch ex As Exception
            Throw New Exception( _
                    "Syntax error. Failed to parse image. " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Splits PageBreakString into words and keeps the first valid group setting and the first
    ''' valid record setting. A word with G reads as count G level, where a missing level means 1
    ''' and the level must lie between 1 and the number of groups; any other word is a record count
    ''' with an optional trailing R. Example: 3G2 breaks every 3 groups of level 2, and 100R or 100
    ''' every 100 records. An empty string means no breaks; otherwise at least one valid word is
    ''' required.
    ''' </summary>
    Private Function ParsePageBreak() As Boolean
        Dim PageBreakValue As String
        Dim iPos As Integer
        Dim strTemp As String
        Dim Symbol As String = ""
        Dim PageBreakNumberText As String
        Dim iGroupCharPos As Integer

        ParsePageBreak = False

        PageBreakByRecord = 0
        PageBreakByGroup = 0
        PageBreakGroupLevel = 0


        If Not PageBreakString = "" Then
            iPos = 1
            Do While iPos <= Microsoft.VisualBasic.Len(PageBreakString)
                strTemp = StringPro.strGetWordBySymbol(PageBreakString, iPos, True)
                ' Two commas in a row give an empty value, which sets nothing.
                If strTemp = "," And Symbol = "," Then
                    PageBreakValue = ""
                Else
                    Symbol = StringPro.strTrimQuotation(strTemp)
                    If Symbol <> "," Then
                        PageBreakValue = Microsoft.VisualBasic.UCase(Symbol)
                        iGroupCharPos = Microsoft.VisualBasic.InStr(PageBreakValue, "G")
                        ' Once a valid group setting exists, later words containing G fall to the
                        ' record branch instead.
                        If iGroupCharPos > 0 And PageBreakByGroup <= 0 Then
                            strTemp = Microsoft.VisualBasic.Mid(PageBreakValue, iGroupCharPos + 1)
                            If strTemp = "" Then
                                PageBreakGroupLevel = 1
                            ElseIf IsNumeric(strTemp) Then
                                PageBreakGroupLevel = CType(strTemp, Int16)
                            End If
                            strTemp = Microsoft.VisualBasic.Left(PageBreakValue, iGroupCharPos - 1)
                            If IsNumeric(strTemp) Then
                                ' Counts beyond the Int16 range make this conversion throw.
                                PageBreakByGroup = CType(strTemp, Int16)
                            End If
                            ' An invalid group word resets both values, so a later G word can
                            ' still be taken.
                            If PageBreakByGroup > 0 And PageBreakGroupLevel > 0 And PageBreakGroupLevel <= GroupString.Count Then
                                ParsePageBreak = True
                            Else
                                PageBreakByGroup = 0
                                PageBreakGroupLevel = 0
                            End If
                        ElseIf PageBreakByRecord <= 0 Then
                            ' The trailing R is optional, so 50R and 50 mean the same.
                            If Microsoft.VisualBasic.Right(PageBreakValue, 1) = "R" Then
                                PageBreakNumberText = Microsoft.VisualBasic.Left(PageBreakValue, Microsoft.VisualBasic.Len(PageBreakValue) - 1)
                            Else
                                PageBreakNumberText = PageBreakValue
                            End If
                            If IsNumeric(PageBreakNumberText) Then
                                PageBreakByRecord = CType(PageBreakNumberText, Int16)
                            End If
                            If PageBreakByRecord > 0 Then
                                ParsePageBreak = True
                            Else
                                PageBreakByRecord = 0
                            End If
                        End If
                    End If
                End If
            Loop
        Else
            ' An empty option counts as success.
            ParsePageBreak = True 'No PageBreak
        End If

        If Not ParsePageBreak Then
            Throw New ApplicationException("Syntax error. Error in pagebreak """ & PageBreakString & """.")
        End If

    End Function

    ''' <summary>
    ''' Sizes the template area for the current batch before FillData writes it. With more records
    ''' than RangeCount, VarTable reports insert copies of Range(0) right after it; while more
    ''' batches follow, one extra copy is inserted so an unfilled copy remains where
    ''' CalculatePosition moves Range(0) next. With fewer records the surplus copies are deleted
    ''' from Range(0) onward. Example: RangeCount 1 and a full batch of 50000 inserts 50000 copies;
    ''' a final batch of 10 inserts 9.
    ''' </summary>
    Private Sub AdjustRange()
        Dim delta As Integer

        If FillOrder = 0 Then
            If RecordCountInBuffer > RangeCount Then
                Dim nToInsert As Integer
                If ReadFinished Then
                    nToInsert = RecordCountInBuffer - RangeCount
                Else
                    nToInsert = RecordCountInBuffer
                End If

                If ReportType = ReportTypeValues.VarTable Then
                    If Range(0).IsEntireRow Then
                        XLInsertRowsFrom(WorksheetPart, Range(0).BeginCell.RowIndex, Range(0).EndCell.RowIndex, Range(0).EndCell.RowIndex + 1, nToInsert, IsCopyRange)
                    Else
                        XLInsertRangeByRowFrom(WorksheetPart, Range(0), Range(0).EndCell.RowIndex + 1, nToInsert, IsCopyRange)
                    End If
                ElseIf IsCopyRange Then
                    If RecordCountInBuffer > 1 Then
                        If Range(0).IsEntireRow Then
                            XLCopyRows(WorksheetPart, Range(0).BeginCell.RowIndex, Range(0).EndCell.RowIndex, Range(0).EndCell.RowIndex + 1, nToInsert)
                        Else
                            XLCopyRangeByRow(WorksheetPart, Range(0), Range(0).EndCell.RowIndex + 1, nToInsert)
                        End If
                    End If
                End If
            ElseIf RecordCountInBuffer < RangeCount Then
                ' Eliminate the additional row.
                If RecordCount = RecordCountInBuffer Then
                    ' On the first batch an empty result still keeps one range for CompleteReport.
                    ' Example: RangeCount 5, Height 1, Range(0) at row 3 and 2 records give delta
                    ' 3, deleting rows 3 to 5.
                    delta = RangeCount - IIf(RecordCountInBuffer = 0, 1, RecordCountInBuffer)
                Else
                    delta = RangeCount - RecordCountInBuffer
                End If
                If delta > 0 Then
                    If Range(0).IsEntireRow Then
                        ' Deletes delta range heights starting at Range(0)'s first row, leaving
                        ' exactly as many copies as records.
                        XLDeleteRows(WorksheetPart, Range(0).BeginCell.RowIndex, Range(0).EndCell.RowIndex + Range(0).Height * (delta - 1))
                    Else
                        XLDeleteRangeByRow(WorksheetPart, Range(0).BeginCell.RowIndex, Range(0).BeginCell.ColumnIndex, Range(0).EndCell.RowIndex + Range(0).Height * (delta - 1), Range(0).EndCell.ColumnIndex)
                    End If
                End If
            End If
        Else
            If RecordCountInBuffer > RangeCount Then
                Dim nToInsert As Integer
                If ReadFinished Then
                    nToInsert = RecordCountInBuffer - RangeCount
                Else
                    nToInsert = RecordCountInBuffer
                End If

                If ReportType = ReportTypeValues.VarTable Then
                    If Range(0).IsEntireColumn Then
                        XLInsertColumnsFrom(WorksheetPart, Range(0).BeginCell.ColumnIndex, Range(0).EndCell.ColumnIndex, Range(0).EndCell.ColumnIndex + 1, nToInsert, IsCopyRange)
                    Else
                        XLInsertRangeByColumnFrom(WorksheetPart, Range(0), Range(0).EndCell.ColumnIndex + 1, nToInsert, IsCopyRange)
                    End If
                ElseIf IsCopyRange Then
                    If RecordCountInBuffer > 1 Then
                        If Range(0).IsEntireColumn Then
                            XLCopyColumns(WorksheetPart, Range(0).BeginCell.ColumnIndex, Range(0).EndCell.ColumnIndex, Range(0).EndCell.ColumnIndex + 1, nToInsert)
                        Else
                            XLCopyRangeByColumn(WorksheetPart, Range(0), Range(0).EndCell.ColumnIndex + 1, nToInsert)
                        End If
                    End If
                End If

            ElseIf RecordCountInBuffer < RangeCount Then
                ' Eliminate the additional column.
                If RecordCount = RecordCountInBuffer Then
                    ' Same rule as for rows, counted in range widths.
                    delta = RangeCount - IIf(RecordCountInBuffer = 0, 1, RecordCountInBuffer)
                Else
                    delta = RangeCount - RecordCountInBuffer
                End If
                If delta > 0 Then
                    If Range(0).IsEntireColumn Then
                        XLDeleteColumns(WorksheetPart, Range(0).BeginCell.ColumnIndex, Range(0).EndCell.ColumnIndex + Range(0).Width * (delta - 1))
                    Else
                        XLDeleteRangeByColumn(WorksheetPart, _
                                                    Range(0).BeginCell.RowIndex, _
                                                    Range(0).BeginCell.ColumnIndex, _
                                                    Range(0).EndCell.RowIndex, _
                                                    Range(0).EndCell.ColumnIndex + Range(0).Width * (delta - 1))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a batch that is not the last, moves every range and field cell forward by the space
    ''' the batch used, so the next batch starts on the spare copy left by AdjustRange. Example:
    ''' Range(0) at row 3 with Height 2 and 50000 records moves to row 100003.
    ''' </summary>
    Private Sub CalculatePosition()
        Dim i As Integer
        Dim h As Short

        If Not ReadFinished Then

            If FillOrder = 0 Then
                For h = 0 To Range.Count - 1
                    Range(h).BeginCell.RowIndex = Range(h).BeginCell.RowIndex + RecordCountInBuffer * Range(h).Height
                    Range(h).EndCell.RowIndex = Range(h).BeginCell.RowIndex + Range(h).Height - 1
                Next

                For i = 0 To Fields.Count - 1
                    ' Field cells move by Range(0)'s height, the step each record takes in the
                    ' batch path.
                    Fields(i).Cell.RowIndex = Fields(i).Cell.RowIndex + RecordCountInBuffer * Range(0).Height
                Next
            Else
                For h = 0 To Range.Count - 1
                    Range(h).BeginCell.ColumnIndex = Range(h).BeginCell.ColumnIndex + RecordCountInBuffer * Range(h).Width
                    Range(h).EndCell.ColumnIndex = Range(h).BeginCell.ColumnIndex + Range(h).Width - 1
                Next

                For i = 0 To Fields.Count - 1
                    Fields(i).Cell.ColumnIndex = Fields(i).Cell.ColumnIndex + RecordCountInBuffer * Range(0).Width
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Page-break check for record i of the per-record path, called after the record is placed and
    ''' before the destination ranges advance, so Range(DataGroupLevel(i)) still begins where that
    ''' record starts. Group breaks count records whose change level is PageBreakGroupLevel - 1 and
    ''' fall before counted record PageBreakByGroup + 1, 2 * PageBreakByGroup + 1 and so on; record
    ''' breaks follow the same pattern with PageBreakByRecord.
    ''' </summary>
    Private Sub AddOnePageBreak(ByVal i As Integer)


        If PageBreakByGroup > 0 Then
            If PageBreakGroupLevel - 1 = DataGroupLevel(i) Then
                If GroupCounterForPageBreak > 0 And _
                    GroupCounterForPageBreak Mod PageBreakByGroup = 0 Then

                    If FillOrder = 0 Then
                        XLInsertRowPageBreak(WorksheetPart, Range(DataGroupLevel(i)).BeginCell.RowIndex)
                    Else
                        XLInsertColumnPageBreak(WorksheetPart, Range(DataGroupLevel(i)).BeginCell.ColumnIndex)

                    End If
                    ' A group break starts a new page, so record counting restarts from it.
                    RecordCounterForPageBreak = 0
                End If

                GroupCounterForPageBreak = GroupCounterForPageBreak + 1
            End If
        End If

        If PageBreakByRecord > 0 Then
            If RecordCounterForPageBreak > 0 And _
                RecordCounterForPageBreak = PageBreakByRecord Then

                If FillOrder = 0 Then
                    XLInsertRowPageBreak(WorksheetPart, Range(DataGroupLevel(i)).BeginCell.RowIndex)
                Else
                    XLInsertColumnPageBreak(WorksheetPart, Range(DataGroupLevel(i)).BeginCell.ColumnIndex)
                End If
                RecordCounterForPageBreak = 0
            End If

            RecordCounterForPageBreak = RecordCounterForPageBreak + 1
        End If
    End Sub

    ''' <summary>
    ''' Batch counterpart of AddOnePageBreak: walks the batch from Range(0)'s first row or column,
    ''' one range height or width per record, applying the same group and record rules. It must run
    ''' before CalculatePosition moves Range(0) past the batch.
    ''' </summary>
    Private Sub AddPageBreaks()
        Dim i, iRowIndex, iColumnIndex As Integer

        If PageBreakByRecord > 0 Or PageBreakByGroup > 0 Then
            If FillOrder = 0 Then
                iRowIndex = Range(0).BeginCell.RowIndex
                For i = 0 To RecordCountInBuffer - 1
                    If PageBreakByGroup > 0 Then
                        If PageBreakGroupLevel - 1 = DataGroupLevel(i) Then
                            If GroupCounterForPageBreak > 0 And _
                                GroupCounterForPageBreak Mod PageBreakByGroup = 0 Then
                                XLInsertRowPageBreak(WorksheetPart, iRowIndex)
                                RecordCounterForPageBreak = 0
                            End If

                            GroupCounterForPageBreak = GroupCounterForPageBreak + 1
                        End If

                    End If

                    If PageBreakByRecord > 0 Then
                        If RecordCounterForPageBreak > 0 And _
                            RecordCounterForPageBreak = PageBreakByRecord Then

                            XLInsertRowPageBreak(WorksheetPart, iRowIndex)
                            RecordCounterForPageBreak = 0
                        End If

                        RecordCounterForPageBreak = RecordCounterForPageBreak + 1
                    End If

                    iRowIndex = iRowIndex + Range(0).Height
                Next
            Else
                iColumnIndex = Range(0).BeginCell.ColumnIndex
                For i = 0 To RecordCountInBuffer - 1
                    If PageBreakByGroup > 0 Then
                        If PageBreakGroupLevel - 1 = DataGroupLevel(i) Then
                            If GroupCounterForPageBreak > 0 And _
                                GroupCounterForPageBreak Mod PageBreakByGroup = 0 Then
                                XLInsertColumnPageBreak(WorksheetPart, iColumnIndex)
                                RecordCounterForPageBreak = 0
                            End If
                            GroupCounterForPageBreak = GroupCounterForPageBreak + 1
                        End If

                    End If

                    If PageBreakByRecord > 0 Then
                        If RecordCounterForPageBreak > 0 And _
                            RecordCounterForPageBreak = PageBreakByRecord Then

                            XLInsertColumnPageBreak(WorksheetPart, iColumnIndex)
                            RecordCounterForPageBreak = 0
                        End If
                        RecordCounterForPageBreak = RecordCounterForPageBreak + 1
                    End If
                    iColumnIndex = iColumnIndex + Range(0).Width
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs once after all data. A VarTable report with no record may lose Range(0) or its whole
    ''' sheet according to NoDataAction; after a sheet deletion nothing else touches the part.
    ''' Otherwise table column names are updated, and completion is logged when interval logging is
    ''' active outside window mode.
    ''' </summary>
    Private Sub CompleteReport()
        If RecordCount = 0 AndAlso ReportType = ReportTypeValues.VarTable Then
            If NoDataAction = NoDataActionValues.DeleteRange Then
                If FillOrder = 0 Then
                    If Range(0).IsEntireRow Then
                        XLDeleteRows(WorksheetPart, Range(0).BeginCell.RowIndex, Range(0).EndCell.RowIndex)
                    Else
                        XLDeleteRangeByRow(WorksheetPart, Range(0).BeginCell.RowIndex, Range(0).BeginCell.ColumnIndex, Range(0).EndCell.RowIndex, Range(0).EndCell.ColumnIndex)
                    End If
                Else
                    If Range(0).IsEntireColumn Then
                        XLDeleteColumns(WorksheetPart, Range(0).BeginCell.ColumnIndex, Range(0).EndCell.ColumnIndex)
                    Else
                        XLDeleteRangeByColumn(WorksheetPart, Range(0).BeginCell.RowIndex, Range(0).BeginCell.ColumnIndex, Range(0).EndCell.RowIndex, Range(0).EndCell.ColumnIndex)
                    End If
                End If
            ElseIf NoDataAction = NoDataActionValues.DeleteSheet Then
                XLDeleteSheet(StartUp.xrf.Document, WorksheetPart)
                Exit Sub
            End If
        End If
        XLUpdateTableColumnNames(WorksheetPart)

        If RecordCount > 0 Then
            If Not (StartUp.isInWinMode) And RecordIntervalInLog > 0 Then
                StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "Process complete.", True)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns the outermost level whose group values differ from the previous record, or
    ''' Range.Count - 1 when only detail values change. The very first record of the report (i = 0
    ''' while no batch has been counted) returns 0 so every field gets written; in later batches
    ''' record 0 is compared with the last record of the previous batch. Example with groups region
    ''' and city: a new city in the same region gives 1, a new region gives 0.
    ''' </summary>
    Private Function GetGroupLevel(ByVal i As Integer) As Short

        Dim m As Integer
        Dim h As Integer


        If i = 0 AndAlso RecordCountInBuffer = 0 Then
            GetGroupLevel = 0
            Exit Function
        End If

        ' Default when no group value changed: the detail level.
        GetGroupLevel = Range.Count - 1
        ' Levels are scanned outermost first, so the first difference found is the outermost one.
        For h = 0 To Range.Count - 1
            For m = 0 To Groups(h).Fields.Count - 1
                ' A null is compared as the empty string it is kept as, and Equals compares a number
                ' or date with that string without converting it.
                If Fields(Groups(h).Fields(m).Index).InGroup AndAlso Not Object.Equals(IIf(DataReader.IsDBNull(Groups(h).Fields(m).Index), "", DataReader.GetValue(Groups(h).Fields(m).Index)), FieldValueForGroup(Groups(h).Fields(m).Index)) Then
                    GetGroupLevel = h
                    Exit Function
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Copies up to BufferMaxRow records into DataBuffer, storing nulls as empty strings. Each
    ''' copied record is followed by a Read, so when the buffer fills the reader already stands on
    ''' the first record of the next batch, which the next call copies without reading again.
    ''' ReadFinished turns True only when Read returns False.
    ''' </summary>
    Private Sub ReadData()
        Dim i, j As Integer

        ReDim DataBuffer(BufferMaxRow - 1, Fields.Count - 1)
        i = 0
        Do While True
            ' Only the first call of the report needs this initial Read; an empty reader ends here
            ' with a zero-record batch.
            If RecordCount = 0 And i = 0 Then
                If Not DataReader.Read() Then
                    ReadFinished = True
                    Exit Do
                End If
            End If

            For j = 0 To Fields.Count - 1
                If DataReader.IsDBNull(j) Then
                    DataBuffer(i, j) = ""
                Else
                    DataBuffer(i, j) = DataReader.GetValue(j)
                End If
            Next
            i = i + 1
            If Not DataReader.Read() Then
                ReadFinished = True
                Exit Do
            Else
                If i >= BufferMaxRow Then
                    ReadFinished = False
                    Exit Do
                End If
            End If
        Loop
        ' RecordCount sums all batches; FillData and the progress display use both counts.
        RecordCountInBuffer = i
        RecordCount = RecordCount + RecordCountInBuffer
        StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & StartUp.xrfun.FunctionLabel & "]    Returns " & RecordCountInBuffer & IIf(RecordCountInBuffer > 1, " records", " record") & " from the data source.", True)
    End Sub

    ''' <summary>
    ''' Like ReadData, but also stores each record's change level in DataGroupLevel and writes into
    ''' DataBuffer only the fields of that level and the inner ones, so outer group values appear
    ''' only when they change. Example: a record at level 1 gets the values of Groups(1) and deeper,
    ''' while the Groups(0) fields stay Nothing.
    ''' </summary>
    Private Sub ReadGroupData()
        Dim i As Integer
        Dim m, j, l As Short


        ReDim DataBuffer(BufferMaxRow - 1, Fields.Count - 1)
        ReDim DataGroupLevel(BufferMaxRow - 1)

        i = 0
        Do While True
            If RecordCount = 0 And i = 0 Then
                If Not DataReader.Read() Then
                    ReadFinished = True
                    Exit Do
                End If
            End If

            ' The level must be found before FieldValueForGroup is overwritten with this record's
            ' values.
            DataGroupLevel(i) = GetGroupLevel(i)

            For m = 0 To Fields.Count - 1
                If DataReader.IsDBNull(m) Then
                    FieldValueForGroup(m) = ""
                Else
                    FieldValueForGroup(m) = DataReader.GetValue(m)
                End If
            Next

            For l = Range.Count - 1 To DataGroupLevel(i) Step -1
                For j = 0 To Groups(l).Fields.Count - 1
                    DataBuffer(i, Groups(l).Fields(j).Index) = FieldValueForGroup(Groups(l).Fields(j).Index)
                Next
            Next

            i = i + 1

            If Not DataReader.Read() Then
                ReadFinished = True
                Exit Do
            Else
                If i >= BufferMaxRow Then
                    ReadFinished = False
                    Exit Do
                End If
            End If

        Loop
        RecordCountInBuffer = i
        RecordCount = RecordCount + RecordCountInBuffer
        StartUp.xrf.WriteLog(StartUp.xrf.LogWriter, "[" & StartUp.xrfun.FunctionLabel & "]    Returns " & RecordCountInBuffer & IIf(RecordCountInBuffer > 1, " records", " record") & " from the data source.", True)
    End Sub

    ''' <summary>
    ''' Writes the current batch from Range(0) onward, adds its images and reports progress.
    ''' RecordIntervalInLog is fixed on the first call: a setting above 1 is used as is, and a
    ''' positive setting up to 1 is multiplied by RecordCount, which then holds only the first
    ''' batch's records.
    ''' </summary>
    Private Sub FillData()

        If RecordIntervalInLog = 0 Then
            If StartUp.recordIntervalInLog > 0 Then
                If StartUp.recordIntervalInLog > 1 Then
                    RecordIntervalInLog = StartUp.recordIntervalInLog
                Else
                    RecordIntervalInLog = RecordCount * StartUp.recordIntervalInLog
                End If
            Else
                RecordIntervalInLog = 0
            End If
        End If

        ' Progress shows the 1-based numbers of the first and last record of this batch.
        StartUp.xrf.ShowProcessRecords(1 + RecordCount - RecordCountInBuffer, RecordCount, RecordIntervalInLog)

        If FillOrder = 0 Then
            XLPutDataByRow(WorksheetPart, DataBuffer, RecordCountInBuffer, Fields, Range(0))
        Else
            XLPutDataByColumn(WorksheetPart, DataBuffer, RecordCountInBuffer, Fields, Range(0))
        End If
        AddImages()

        StartUp.xrf.ShowProcessRecords(RecordCount, RecordCount, RecordIntervalInLog)

    End Sub

    ''' <summary>
    ''' Inserts the images of the current batch: blank values are skipped, paths that are not URLs
    ''' are combined with TemplateFolder, and the cell is the field's cell shifted by one range
    ''' height or width per record. A failing image is logged when a log exists and the rest
    ''' continue. Example with FillOrder 0: a field at C3, Height 2 and record index 4 goes to row
    ''' 11.
    ''' </summary>
    Private Sub AddImages()
        Dim FieldIndexOfImages(Fields.Count - 1) As Short
        Dim j As Short = 0
        Dim i, k As Integer

        For i = 0 To Fields.Count - 1
            If Fields(i).IsImage Then
                FieldIndexOfImages(j) = i
                j = j + 1
            End If
        Next


        For k = 0 To j - 1
            For i = 0 To RecordCountInBuffer - 1
                Dim strTemp As String = Trim(DataBuffer(i, FieldIndexOfImages(k)))
                Dim iColumnIndex As Integer
                Dim iRowIndex As Integer
                If strTemp = "" Then Continue For
                Try
                    If StringPro.IsURL(strTemp) = 0 Then
                        ' The image path is relative to the template folder.
                        strTemp = My.Computer.FileSystem.CombinePath(TemplateFolder, strTemp)
                    End If

                    If FillOrder = 0 Then
                        iRowIndex = Fields(FieldIndexOfImages(k)).Cell.RowIndex + Range(0).Height * i
                        iColumnIndex = Fields(FieldIndexOfImages(k)).Cell.ColumnIndex
                    Else
                        iRowIndex = Fields(FieldIndexOfImages(k)).Cell.RowIndex
                        iColumnIndex = Fields(FieldIndexOfImages(k)).Cell.ColumnIndex + Range(0).Width * i
                    End If
                    XLInsertImage(WorksheetPart, _
                                        iRowIndex, _
                                        iColumnIndex, _
                                        strTemp, _
                                        ImageFormats(FieldIndexOfImages(k)).Type, _
                                        ImageFormats(FieldIndexOfImages(k)).Stretch, _
                                        ImageFormats(FieldIndexOfImages(k)).Width, _
                                        ImageFormats(FieldIndexOfImages(k)).Height)


                Catch ex As Exception
                    If StartUp.xrf.LogWriter IsNot Nothing Then
                        StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Failed to insert the image file """ & strTemp & """. " & ex.Message, "")
                    End If
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Inserts the images of one record in the per-record path. Each image field at the record's
    ''' change level or deeper goes to its template cell moved by the offset between destRange and
    ''' sourceRange. Example: a field at C5, source begin row 4 and destination begin row 10 give
    ''' row 11 in column C.
    ''' </summary>
    Friend Sub AddImageOfRecord(ByRef wsPart As WorksheetPart, _
                                ByRef dataBuffer(,) As Object, _
                                ByVal recordNumber As Integer, _
                                ByVal dataGroupLevel As Short, _
                                ByRef fields() As FieldStruct, _
                                ByVal sourceRange As RangeStruct, _
                                ByVal destRange As RangeStruct, _
                                ByVal baseDir As String, _
                                ByVal imfFormats() As ImageFormatStruct)

        Dim i As Integer
        Dim strTemp As String

        For i = 0 To fields.Count - 1
            If fields(i).IsImage Then
                ' Outer-level fields that did not change hold no value for this record, so they
                ' get no image.
                If fields(i).GroupLevel >= dataGroupLevel Then
                    strTemp = Trim(dataBuffer(recordNumber, i))
                    If strTemp <> "" Then
                        Try
                            If Not (StringPro.IsURL(strTemp)) Then
                                ' The image path is relative to the template folder.
                                strTemp = My.Computer.FileSystem.CombinePath(baseDir, strTemp)
                            End If

                            Dim iRowIndex As UInt32
                            Dim iColumnIndex As UInt32
                            iRowIndex = fields(i).Cell.RowIndex + destRange.BeginCell.RowIndex - sourceRange.BeginCell.RowIndex
                            iColumnIndex = fields(i).Cell.ColumnIndex + destRange.BeginCell.ColumnIndex - sourceRange.BeginCell.ColumnIndex

                            XLInsertImage(wsPart, iRowIndex, iColumnIndex, strTemp, imfFormats(i).Type, imfFormats(i).Stretch, imfFormats(i).Width, imfFormats(i).Height)
                        Catch ex As Exception
                            If StartUp.xrf.LogWriter IsNot Nothing Then
                                StartUp.xrf.WriteErrLog(StartUp.xrf.LogWriter, "Failed to insert the image file """ & strTemp & """. " & ex.Message, "")
                            End If
                        End Try
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Places each record of the batch for row fill with whole-row ranges. While destRange(0) is
    ''' still at the template position, the record is written into the template itself; otherwise
    ''' the rows of the record's level range are inserted at that level's destination and filled,
    ''' then its images are added. Example: levels at rows 3-5, 4-5 and 5 move to 6-8, 6-7 and 6
    ''' after the first record, and to 7-9, 7-8 and 7 after a detail-only record at row 6.
    ''' </summary>
    Friend Sub PutDataByRowWithNotSameRows(ByRef wsPart As WorksheetPart, _
                            ByRef sourceRows As List(Of Row), _
                            ByRef dataBuffer(,) As Object, _
                            ByRef dataGroupLevel() As Short, _
                            ByVal recordCount As Integer, _
                            ByRef fields() As FieldStruct, _
                            ByRef sourceRange() As RangeStruct, _
                            ByRef destRange() As RangeStruct, _
                            ByVal copy As Boolean, _
                            ByVal baseDir As String, _
                            ByVal imfFormats() As ImageFormatStruct)

        Dim i, k, m As Integer

        For i = 0 To recordCount - 1
            StartUp.xrf.ShowProcessRecords(1 + i + Me.RecordCount - RecordCountInBuffer, Me.RecordCount, RecordIntervalInLog)
            If sourceRange(0).BeginCell.RowIndex = destRange(0).BeginCell.RowIndex Then
                ' This branch writes buffer record 0 through Me.Range(0), which is destRange(0) in
                ' the calls from PutDataForNotSameRange; its images are added after that method's
                ' loop.
                XLPutRecordsByRow(wsPart, dataBuffer, 0, 0, fields, Range(0))
            Else
                XLPutRecordByRowWithInsertingRows(wsPart, sourceRows, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)).BeginCell.RowIndex, copy)
                AddImageOfRecord(wsPart, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)), baseDir, imfFormats)
            End If
            AddOnePageBreak(i)
            ' Re-bases every level on the offset of the level just written, so outer and inner
            ' ranges stay aligned with it.
            For k = 0 To destRange.Count - 1
                destRange(k).BeginCell.RowIndex = sourceRange(k).BeginCell.RowIndex + destRange(dataGroupLevel(i)).BeginCell.RowIndex - sourceRange(dataGroupLevel(i)).BeginCell.RowIndex
                destRange(k).EndCell.RowIndex = destRange(k).BeginCell.RowIndex + destRange(k).Height - 1
            Next
            ' Each range then moves past itself, giving the next position for a record of that
            ' level.
            For m = 0 To destRange.Count - 1
                destRange(m).BeginCell.RowIndex = destRange(m).BeginCell.RowIndex + destRange(m).Height
                destRange(m).EndCell.RowIndex = destRange(m).EndCell.RowIndex + destRange(m).Height
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same placement, re-basing and advance as PutDataByRowWithNotSameRows, for row ranges that do
    ''' not span whole rows.
    ''' </summary>
    Friend Sub PutDataByRowWithNotSameRange(ByRef wsPart As WorksheetPart, _
                            ByRef sourceRows As List(Of Row), _
                            ByRef dataBuffer(,) As Object, _
                            ByRef dataGroupLevel() As Short, _
                            ByVal recordCount As Integer, _
                            ByRef fields() As FieldStruct, _
                            ByRef sourceRange() As RangeStruct, _
                            ByRef destRange() As RangeStruct, _
                            ByVal copy As Boolean, _
                            ByVal baseDir As String, _
                            ByVal imfFormats() As ImageFormatStruct)
        Dim i, k As Integer
        Dim m As Integer

        For i = 0 To recordCount - 1
            StartUp.xrf.ShowProcessRecords(1 + i + Me.RecordCount - RecordCountInBuffer, Me.RecordCount, RecordIntervalInLog)
            If sourceRange(0).BeginCell.RowIndex = destRange(0).BeginCell.RowIndex Then
                XLPutRecordsByRow(wsPart, dataBuffer, 0, 0, fields, Range(0))
            Else
                XLPutRecordByRowWithInsertingRange(wsPart, sourceRows, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)).BeginCell.RowIndex, True)
                AddImageOfRecord(wsPart, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)), baseDir, imfFormats)
            End If
            AddOnePageBreak(i)
            For k = 0 To destRange.Count - 1
                destRange(k).BeginCell.RowIndex = sourceRange(k).BeginCell.RowIndex + destRange(dataGroupLevel(i)).BeginCell.RowIndex - sourceRange(dataGroupLevel(i)).BeginCell.RowIndex
                destRange(k).EndCell.RowIndex = destRange(k).BeginCell.RowIndex + destRange(k).Height - 1
            Next
            For m = 0 To destRange.Count - 1
                destRange(m).BeginCell.RowIndex = destRange(m).BeginCell.RowIndex + destRange(m).Height
                destRange(m).EndCell.RowIndex = destRange(m).EndCell.RowIndex + destRange(m).Height
            Next
        Next
    End Sub

    ''' <summary>
    ''' Column-fill counterpart for whole-column ranges: template-first placement, insertion from
    ''' sourceColumns and sourceRows, then re-basing and advance in column indexes and widths.
    ''' </summary>
    Friend Sub PutDataByColumnWithNotSameColumns(ByRef wsPart As WorksheetPart, _
                            ByRef sourceColumns As List(Of DocumentFormat.OpenXml.Spreadsheet.Column), _
                            ByRef sourceRows As List(Of DocumentFormat.OpenXml.Spreadsheet.Row), _
                            ByRef dataBuffer(,) As Object, _
                            ByRef dataGroupLevel() As Short, _
                            ByVal recordCount As Integer, _
                            ByRef fields() As FieldStruct, _
                            ByRef sourceRange() As RangeStruct, _
                            ByRef destRange() As RangeStruct, _
                            ByVal copy As Boolean, _
                            ByVal baseDir As String, _
                            ByVal imfFormats() As ImageFormatStruct)
        Dim i, k, m As Integer

        For i = 0 To recordCount - 1
            StartUp.xrf.ShowProcessRecords(1 + i + Me.RecordCount - RecordCountInBuffer, Me.RecordCount, RecordIntervalInLog)
            If sourceRange(0).BeginCell.ColumnIndex = destRange(0).BeginCell.ColumnIndex Then
                XLPutRecordsByColumn(wsPart, dataBuffer, 0, 0, fields, Range(0))
            Else
                XLPutRecordByColumnWithInsertingColumns(wsPart, sourceColumns, sourceRows, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)).BeginCell.ColumnIndex, copy)
                AddImageOfRecord(wsPart, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)), baseDir, imfFormats)
            End If
            AddOnePageBreak(i)
            For k = 0 To destRange.Count - 1
                destRange(k).BeginCell.ColumnIndex = sourceRange(k).BeginCell.ColumnIndex + destRange(dataGroupLevel(i)).BeginCell.ColumnIndex - sourceRange(dataGroupLevel(i)).BeginCell.ColumnIndex
                destRange(k).EndCell.ColumnIndex = destRange(k).BeginCell.ColumnIndex + destRange(k).Width - 1
            Next
            For m = 0 To destRange.Count - 1
                destRange(m).BeginCell.ColumnIndex = destRange(m).BeginCell.ColumnIndex + destRange(m).Width
                destRange(m).EndCell.ColumnIndex = destRange(m).EndCell.ColumnIndex + destRange(m).Width
            Next
        Next
    End Sub

    ''' <summary>
    ''' Column-fill counterpart for ranges that do not span whole columns.
    ''' </summary>
    Friend Sub PutDataByColumnWithNotSameRange(ByRef wsPart As WorksheetPart, _
                ByRef sourceRows As List(Of Row), _
                ByRef dataBuffer(,) As Object, _
                ByRef dataGroupLevel() As Short, _
                ByVal recordCount As Integer, _
                ByRef fields() As FieldStruct, _
                ByRef sourceRange() As RangeStruct, _
                ByRef destRange() As RangeStruct, _
                ByVal copy As Boolean, _
                ByVal baseDir As String, _
                ByVal imfFormats() As ImageFormatStruct)

        Dim i, k, m As Integer

        For i = 0 To recordCount - 1
            StartUp.xrf.ShowProcessRecords(1 + i + Me.RecordCount - RecordCountInBuffer, Me.RecordCount, RecordIntervalInLog)
            If sourceRange(0).BeginCell.ColumnIndex = destRange(0).BeginCell.ColumnIndex Then
                XLPutRecordsByColumn(wsPart, dataBuffer, 0, 0, fields, Range(0))
            Else
                XLPutRecordByColumnWithInsertingRange(wsPart, sourceRows, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)).BeginCell.ColumnIndex, copy)
                AddImageOfRecord(wsPart, dataBuffer, i, dataGroupLevel(i), fields, sourceRange(dataGroupLevel(i)), destRange(dataGroupLevel(i)), baseDir, imfFormats)
            End If
            AddOnePageBreak(i)
            For k = 0 To destRange.Count - 1
                destRange(k).BeginCell.ColumnIndex = sourceRange(k).BeginCell.ColumnIndex + destRange(dataGroupLevel(i)).BeginCell.ColumnIndex - sourceRange(dataGroupLevel(i)).BeginCell.ColumnIndex
                destRange(k).EndCell.ColumnIndex = destRange(k).BeginCell.ColumnIndex + destRange(k).Width - 1
            Next
            For m = 0 To destRange.Count - 1
                destRange(m).BeginCell.ColumnIndex = destRange(m).BeginCell.ColumnIndex + destRange(m).Width
                destRange(m).EndCell.ColumnIndex = destRange(m).EndCell.ColumnIndex + destRange(m).Width
            Next
        Next
    End Sub

    ''' <summary>
    ''' Per-record path, used when group ranges differ in span. Each batch is read with
    ''' ReadGroupData; on the first batch, recognised by Range(0) still matching InitRange(0), the
    ''' template rows (and columns for column fill) are collected and record 0's values saved for
    ''' its images. Range is passed as destRange, so the next positions carry into the following
    ''' batch.
    ''' </summary>
    Private Sub PutDataForNotSameRange()
        Dim Rows As List(Of Row)
        Dim Columns As List(Of Column)
        Dim imageTable(0, Fields.Count - 1) As Object


        Rows = New List(Of Row)
        Columns = New List(Of Column)

        Do
            ReadGroupData()

            If RecordIntervalInLog = 0 Then
                If StartUp.recordIntervalInLog > 0 Then
                    If StartUp.recordIntervalInLog > 1 Then
                        RecordIntervalInLog = CType(StartUp.recordIntervalInLog, Integer)
                    Else
                        RecordIntervalInLog = CType(RecordCount * StartUp.recordIntervalInLog, Integer)
                    End If
                Else
                    RecordIntervalInLog = 0
                End If
            End If

            ' Rows is filled here, before the first record is written into the template and before
            ' any record is inserted from it.
            If InitRange(0).BeginCell.RowIndex = Range(0).BeginCell.RowIndex Then
                If RecordCount > 0 Then
                    XLPutNullRecord(WorksheetPart, Fields)
                End If
                XLCloneRowsWithFields(WorksheetPart, Fields, InitRange(0), IsCopyRange, Rows)
                If FillOrder = 1 Then
                    XLCloneColumns(WorksheetPart, Range(0), Columns)
                End If
                ' Record 0 is written into the template without images, so its values are kept for
                ' the image call after the loop.
                For i As Integer = 0 To Fields.Count - 1
                    imageTable(0, i) = DataBuffer(0, i)
                Next
            End If

            If FillOrder = 0 Then
                If Range(0).IsEntireRow Then
                    PutDataByRowWithNotSameRows(WorksheetPart, Rows, DataBuffer, DataGroupLevel, RecordCountInBuffer, Fields, InitRange, Range, IsCopyRange, TemplateFolder, ImageFormats)
                Else
                    PutDataByRowWithNotSameRange(WorksheetPart, Rows, DataBuffer, DataGroupLevel, RecordCountInBuffer, Fields, InitRange, Range, IsCopyRange, TemplateFolder, ImageFormats)
                End If
            Else
                If Range(0).IsEntireColumn Then
                    PutDataByColumnWithNotSameColumns(WorksheetPart, Columns, Rows, DataBuffer, DataGroupLevel, RecordCountInBuffer, Fields, InitRange, Range, IsCopyRange, TemplateFolder, ImageFormats)
                Else
                    PutDataByColumnWithNotSameRange(WorksheetPart, Rows, DataBuffer, DataGroupLevel, RecordCountInBuffer, Fields, InitRange, Range, IsCopyRange, TemplateFolder, ImageFormats)
                End If
            End If

        Loop Until ReadFinished

        ' Insert the images
        AddImageOfRecord(WorksheetPart, imageTable, 0, 0, Fields, InitRange(0), InitRange(0), TemplateFolder, ImageFormats)
    End Sub

    ''' <summary>
    ''' Entry point: requires a worksheet part and an open reader, parses the options, fills the
    ''' sheet by batches or record by record, and finishes with CompleteReport. Parse errors escape
    ''' before the Try; inside it ApplicationException passes through and other errors are wrapped
    ''' with a REPORT prefix.
    ''' </summary>
    Public Sub Run()

        If WorksheetPart Is Nothing Then
            Throw New ApplicationException("The WorksheetPart object is not set.")
        End If

        If DataReader Is Nothing OrElse DataReader.IsClosed Then
            Throw New ApplicationException("The DataReader object is closed.")
        End If

        ' A fixed table always starts from a single template range.
        If ReportType = ReportTypeValues.FixTable Then RangeCount = 1

        ' Order matters: Fields must exist before cells, groups set InGroup before ParseRange
        ' takes the detail box, Range must exist before ParseGroupRange grows it outward, and
        ' image formats are read from the cells ParseCellList set.
        ParseField()
        ParseCellList()
        ParseGroup()
        ParseRange()
        ParseGroupRange()
        ParseImageList()
        ParsePageBreak()

        Try
            ' The batch path moves every record by Range(0)'s height or width, which is only
            ' correct when all ranges share that span along the fill direction.
            If GroupString.Count = 0 Or _
                (FillOrder = 0 And IsSameRowRange) Or _
                (FillOrder = 1 And IsSameColumnRange) Then

                Do
                    If GroupString.Count <= 0 Then
                        ReadData()
                    Else
                        ReadGroupData()
                    End If

                    ' Only on the first batch, and only if it has records.
                    If RecordCount = RecordCountInBuffer AndAlso RecordCount > 0 Then
                        XLPutNullRecord(WorksheetPart, Fields)
                    End If
                    ' Space is made before writing, page breaks are added while Range(0) still
                    ' marks the batch start, and CalculatePosition moves it on last.
                    AdjustRange()

                    FillData()
                    AddPageBreaks()
                    CalculatePosition()

                Loop Until ReadFinished

            Else
                PutDataForNotSameRange()
            End If

            CompleteReport()
        Catch ex As ApplicationException
            Throw ex
        Catch ex As Exception
            Throw New Exception("Failed to execute function REPORT. " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
