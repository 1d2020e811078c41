' Keeps a worksheet's merged ranges and drawing anchors consistent when cells are inserted or
' deleted, editing the Open XML tree of the WorksheetPart in place. Column insertion walks the
' merge list, can copy merges from a source block to its destination, then shifts merges right or
' drops those the insertion would split. Row deletion walks every two-cell anchor, turns its
' zero-based markers into the 1-based indexes of its parameters, and, by the anchor's editAs mode,
' shifts, resizes or removes it. RemoveTwoCellAnchor also deletes the picture or chart part once
' no other anchor refers to it, and GetRowsHeight and GetColumnsWidth add up sizes, falling back
' to sheet defaults.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports A = DocumentFormat.OpenXml.Drawing
Imports C = DocumentFormat.OpenXml.Drawing.Charts
Imports xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

Partial Module XMLExcel

    '************************************************************************
    '* Update merge cell range when insert range by column
    Private Sub UpdateMergeCellsWhenInsertRangeByColumn( _
                                    ByVal wsPart As WorksheetPart, _
                                    ByVal sourceBeginRowIndex As UInteger, ByVal sourceBeginColumnIndex As UInteger, _
                                    ByVal sourceEndRowIndex As UInteger, ByVal sourceEndColumnIndex As UInteger, _
                                    ByVal destBeginRowIndex As UInteger, ByVal destBeginColumnIndex As UInteger, _
                                    Optional ByVal count As Integer = 1, _
                                    Optional ByVal copy As Boolean = False)
        ' A sheet with no mergeCells element has nothing to shift, so the method returns before
        ' any index arithmetic.
        Dim mergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)
        If mergeCells Is Nothing Then
            Exit Sub
        End If

        '------------------------------------------------------------------------
        'Get merge cells
        Dim colCount As UInteger = sourceEndColumnIndex - sourceBeginColumnIndex + 1

        ' destEndRowIndex: use for insert completely row/column and next multi row/column
        Dim destEndRowIndex As UInteger = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex

        ' caculate new range after insert
        For Each mergeCell As MergeCell In mergeCells.Elements(Of MergeCell)().ToArray()
            '-----------------------------------------------------------------------
            'Update merge cells if they are within insert range by column and copy=True
            'Loop for each column
            Dim oldCellRange As RangeStruct = XLGetRange(CType(mergeCell.Reference, String))
            ' The clone is the one edited, so oldCellRange keeps the original coordinates for
            ' every comparison that follows.
            Dim newCellRange As RangeStruct = oldCellRange.Clone()
            ' Only merges lying wholly inside the source rectangle are copied; a merge that only
            ' overlaps the source is never duplicated.
            If (oldCellRange.BeginCell.RowIndex >= sourceBeginRowIndex And oldCellRange.EndCell.RowIndex <= sourceEndRowIndex _
                    And oldCellRange.BeginCell.ColumnIndex >= sourceBeginColumnIndex And oldCellRange.EndCell.ColumnIndex <= sourceEndColumnIndex) Then
                'Insert Columns When copy=True
                If copy Then
                    ' Copies sit side by side, each colCount wide. Example: source columns 2 to 4
                    ' (colCount 3), destination column 6, count 2, merge on columns 3 to 4: copy 0
                    ' lands on 7 to 8 and copy 1 on 10 to 11, with rows moved by destBeginRowIndex
                    ' minus sourceBeginRowIndex.
                    For copyIndex = 0 To count - 1
                        Dim cloneMergeCell As MergeCell = mergeCell.Clone()

                        ' The addition comes before the subtraction, and the containment test
                        ' above puts the old index at or beyond the source start, so the partial
                        ' result never drops below zero.
                        Dim beginRowIndex As UInteger = CType(oldCellRange.BeginCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex, UInteger)
                        Dim endRowIndex As UInteger = CType(oldCellRange.EndCell.RowIndex + destBeginRowIndex - sourceBeginRowIndex, UInteger)
                        Dim beginColumnIndex As UInteger = CType(oldCellRange.BeginCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + colCount * copyIndex, UInteger)
                        Dim endColumnIndex As UInteger = CType(oldCellRange.EndCell.ColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + colCount * copyIndex, UInteger)

                        cloneMergeCell.Reference.Value = CellIndexToAddress(beginRowIndex, beginColumnIndex) + ":" + CellIndexToAddress(endRowIndex, endColumnIndex)
                        ' The loop walks a ToArray snapshot, so appended clones are not visited
                        ' again by the shift and removal checks below, and the count attribute is
                        ' raised to match.
                        mergeCells.Append(cloneMergeCell)

                        'Increase count
                        mergeCells.Count.Value = mergeCells.Count.Value + 1
                    Next
                End If
            End If

            '-----------------------------------------------------------------------
            '(1) merge cells are totally in the inserting range
            '(2) make the insert range included in merge cell range
            If destBeginColumnIndex <= oldCellRange.BeginCell.ColumnIndex Then
                ' A merge whose rows all fall inside the inserted row band moves right by the full
                ' inserted width. Example: two columns inserted once at column 2, merge on columns
                ' 4 to 5 becomes 6 to 7. Merges wholly outside the band stay put.
                If destBeginRowIndex <= oldCellRange.BeginCell.RowIndex And oldCellRange.EndCell.RowIndex <= destEndRowIndex Then
                    newCellRange.BeginCell.ColumnIndex = oldCellRange.BeginCell.ColumnIndex + colCount * count
                    newCellRange.EndCell.ColumnIndex = oldCellRange.EndCell.ColumnIndex + colCount * count
                    mergeCell.Reference.Value = XLRangeToString(newCellRange)

                ElseIf (destEndRowIndex >= oldCellRange.BeginCell.RowIndex And destEndRowIndex < oldCellRange.EndCell.RowIndex) _
                Or (destBeginRowIndex > oldCellRange.BeginCell.RowIndex And destBeginRowIndex <= oldCellRange.EndCell.RowIndex) Then
                    ' The merge straddles an edge of the inserted row band, so only some of its
                    ' rows would shift; it cannot stay one rectangle and is dropped.
                    mergeCell.Remove()

                    'Reduce count
                    mergeCells.Count.Value = mergeCells.Count.Value - 1
                End If

            ElseIf (destBeginColumnIndex > oldCellRange.BeginCell.ColumnIndex And destBeginColumnIndex <= oldCellRange.EndCell.ColumnIndex) _
            AndAlso (destBeginRowIndex <= oldCellRange.EndCell.RowIndex And destEndRowIndex >= oldCellRange.BeginCell.RowIndex) Then
                ' The insertion column falls strictly inside the merge's columns on overlapping
                ' rows, which would split the merge, so it is removed instead of widened.
                mergeCell.Remove()
                'Reduce count
                mergeCells.Count.Value = mergeCells.Count.Value - 1

            End If
        Next

        ' Remove in case no merge cell
        If mergeCells.Count.Value <= 0 Then
            ' Once every merge is gone, the empty container is removed as well rather than left
            ' with a zero count.
            mergeCells.Remove()
        End If
    End Sub

    '************************************************************************
    '* Get rows height (unit: Point)
    Private Function GetRowsHeight(ByVal wsPart As WorksheetPart, _
                                   ByVal beginRowIndex As UInteger, ByVal endRowIndex As UInteger) As Double
        Dim defaultRowHeight As Double
        Dim rowsHeight As Double = 0#

        ' An empty range gives 0. Callers pass the end row minus one, so an anchor that starts and
        ' ends in the same row adds no whole-row height.
        If beginRowIndex > endRowIndex Then
            Return 0#
        End If
        ' Without sheet format properties, a row height of 15 points is assumed; otherwise the
        ' sheet's default row height is used.
        Dim sheetFormatProperties As SheetFormatProperties = wsPart.Worksheet.Elements(Of SheetFormatProperties)().FirstOrDefault()
        If sheetFormatProperties Is Nothing Then
            defaultRowHeight = 15D
        Else
            defaultRowHeight = sheetFormatProperties.DefaultRowHeight.Value
        End If
        For rowIndex As UInteger = beginRowIndex To endRowIndex
            Dim row As Row = wsPart.Worksheet.Descendants(Of Row)().Where(Function(x) x.RowIndex.Value = rowIndex).FirstOrDefault()
            ' A row with no element or no explicit height counts at the default, so rows 2 to 4
            ' with only row 3 set to 30 give 15 + 30 + 15 = 60 points.
            If Not row Is Nothing AndAlso Not row.Height Is Nothing Then
                rowsHeight = rowsHeight + row.Height.Value
            Else
                rowsHeight = rowsHeight + defaultRowHeight
            End If
        Next
        Return rowsHeight
    End Function

    '************************************************************************
    '* Get columns width
    Private Function GetColumnsWidth(ByVal wsPart As WorksheetPart, _
                                   ByVal beginColumnIndex As UInteger, ByVal endColumnIndex As UInteger) As Double
        Dim defaultColWidth As Double
        Dim columnsWidth As Double = 0#

        ' An empty range gives 0, as in GetRowsHeight.
        If beginColumnIndex > endColumnIndex Then
            Return 0#
        End If
        Dim sheetFormatProperties As SheetFormatProperties = wsPart.Worksheet.Elements(Of SheetFormatProperties)().FirstOrDefault()
        ' The default width also applies when the format element exists but gives no default
        ' column width.
        If sheetFormatProperties Is Nothing OrElse sheetFormatProperties.DefaultColumnWidth Is Nothing Then
            defaultColWidth = 8.43
        Else
            defaultColWidth = sheetFormatProperties.DefaultColumnWidth.Value
        End If
        For columnIndex As UInteger = beginColumnIndex To endColumnIndex
            ' A column element covers Min through Max, so it is found by containment: one element
            ' with min 2, max 5 and width 20 gives columns 1 to 3 a sum of 8.43 + 20 + 20 when no
            ' sheet default is set.
            Dim column As Column = wsPart.Worksheet.Descendants(Of Column)().Where(Function(x) x.Min.Value <= columnIndex AndAlso columnIndex <= x.Max.Value).FirstOrDefault()
            If Not column Is Nothing AndAlso Not column.Width Is Nothing Then
                columnsWidth = columnsWidth + column.Width.Value
            Else
                columnsWidth = columnsWidth + defaultColWidth
            End If
        Next
        Return columnsWidth
    End Function

    '************************************************************************
    '* Remove Two Cell Anchor
    Private Sub RemoveTwoCellAnchor(ByVal wsDrawing As xdr.WorksheetDrawing, ByVal twoCellAnchor As xdr.TwoCellAnchor)

        ' imageId holds the relationship id of the referenced part; imageType records its kind: 0
        ' for none found, 1 for a picture, 2 for a chart.
        Dim imageId = ""
        Dim imageType As Int16 = 0
        'Case 1: Images
        If twoCellAnchor.Elements(Of xdr.BlipFill).Count > 0 Then
            ' Only direct BlipFill children of the anchor are read, and the blip's Embed value is
            ' the relationship id of the image part.
            Dim blipFill As xdr.BlipFill = twoCellAnchor.Elements(Of xdr.BlipFill).First
            If Not blipFill Is Nothing Then
                Dim blip As A.Blip = blipFill.Blip
                If Not blip Is Nothing AndAlso Not blip.Embed Is Nothing Then
                    imageId = blip.Embed.Value
                    imageType = 1
                End If
            End If
        End If

        'Case 2: Charts
        If imageType = 0 AndAlso twoCellAnchor.Elements(Of xdr.GraphicFrame).Count > 0 Then
            ' Checked only when no picture was found; the chart reference may sit deep inside the
            ' graphic frame, hence Descendants, and its Id names the chart part.
            Dim graphicFrame As xdr.GraphicFrame = twoCellAnchor.Elements(Of xdr.GraphicFrame).First
            If Not graphicFrame Is Nothing Then
                Dim chartReference As C.ChartReference = graphicFrame.Descendants(Of C.ChartReference).FirstOrDefault
                If Not chartReference Is Nothing Then
                    imageId = chartReference.Id.Value
                    imageType = 2
                End If
            End If
        End If

        'Remove the anchor
        twoCellAnchor.Remove()

        'Remove the part if no other anchor refers to it
        If Not wsDrawing.DrawingsPart Is Nothing Then
            ' The anchor is removed before counting, so the counts cover only surviving
            ' references; imageType 0 matches neither case and deletes no part.
            Select Case imageType
                Case 1
                    ' A count of zero means no remaining anchor embeds the same image, so the
                    ' related part can be deleted from the drawings part.
                    Dim imageCount = wsDrawing.Descendants(Of xdr.BlipFill).Where(Function(x) x.Blip.Embed = imageId).Count
                    If imageCount <= 0 Then
                        wsDrawing.DrawingsPart.DeletePart(imageId)
                    End If
                Case 2
                    Dim imageCount = wsDrawing.Descendants(Of C.ChartReference).Where(Function(x) x.Id = imageId).Count
                    If imageCount <= 0 Then
                        wsDrawing.DrawingsPart.DeletePart(imageId)
                    End If
            End Select
        End If
    End Sub

    '************************************************************************
    '* Update images when delete range by row

    ''' <summary>
    ''' Update images when delete range by row
    ''' </summary>
    ''' <param name="wsPart"></param> 
    ''' <param name="beginRowIndex"></param>
    ''' <param name="endRowIndex"></param>
    ''' <param name="beginColumnIndex"></param>
    ''' <param name="endColumnIndex"></param>
    Private Sub UpdateImagesWhenDeleteRangeByRow(ByVal wsPart As WorksheetPart, _
                                                ByVal beginRowIndex As UInteger, ByVal endRowIndex As UInteger, _
                                                Optional ByVal beginColumnIndex As UInteger = 1UI, Optional ByVal endColumnIndex As UInteger = XLMaxColumnNumber)
        ' A sheet with no drawings part has no anchors, and the method then changes nothing.
        Dim wsDrawing As xdr.WorksheetDrawing = Nothing
        If Not wsPart.DrawingsPart Is Nothing Then
            wsDrawing = wsPart.DrawingsPart.WorksheetDrawing
        End If

        '------------------------------------------------------------------------
        If Not wsDrawing Is Nothing Then
            ' Number of deleted rows; deleting rows 3 to 5 gives 3.
            Dim rowCount As UInteger = endRowIndex - beginRowIndex + 1

            Dim imgBeginRowIndex As UInteger = 0UI, imgEndRowIndex As UInteger = 0UI, _
                imgBeginRowOffset As Long = 0L, imgEndRowOffset As Long = 0L
            Dim imgBeginColumnIndex As UInteger = 0UI, imgEndColumnIndex As UInteger = 0UI, _
                imgBeginColumnOffset As Long = 0L, imgEndColumnOffset As Long = 0L
            Dim imgHeight As Long = 0L
            Dim editAs As xdr.EditAsValues

            ' The anchors are copied to an array first, because RemoveTwoCellAnchor detaches them
            ' from the tree while the loop runs.
            For Each twoCellAnchor As xdr.TwoCellAnchor In wsDrawing.Descendants(Of xdr.TwoCellAnchor)().ToArray()
                ' Marker rows and columns are zero-based, and adding 1 matches them to the 1-based
                ' indexes of the parameters.
                imgBeginRowIndex = Int32.Parse(twoCellAnchor.FromMarker.RowId.Text) + 1
                imgEndRowIndex = Int32.Parse(twoCellAnchor.ToMarker.RowId.Text) + 1
                imgBeginRowOffset = Int64.Parse(twoCellAnchor.FromMarker.RowOffset.Text)
                imgEndRowOffset = Int64.Parse(twoCellAnchor.ToMarker.RowOffset.Text)
                imgBeginColumnIndex = Int32.Parse(twoCellAnchor.FromMarker.ColumnId.Text) + 1
                imgEndColumnIndex = Int32.Parse(twoCellAnchor.ToMarker.ColumnId.Text) + 1
                imgBeginColumnOffset = Int64.Parse(twoCellAnchor.FromMarker.ColumnOffset.Text)
                imgEndColumnOffset = Int64.Parse(twoCellAnchor.ToMarker.ColumnOffset.Text)
                ' Height is taken before the zero-offset adjustment below: from row 2 offset 10 to
                ' row 4 offset 30 gives rows 2 and 3 plus 30 minus 10, in the EMU units of the
                ' offsets.
                imgHeight = PointsToEmu(GetRowsHeight(wsPart, imgBeginRowIndex, imgEndRowIndex - 1)) + imgEndRowOffset - imgBeginRowOffset
                ' An end offset of 0 means the image stops at the top or left edge of that row or
                ' column, so the previous one is the last it covers: a To row marker 5 gives 6,
                ' then 5.
                If imgEndRowOffset = 0 Then imgEndRowIndex = imgEndRowIndex - 1
                If imgEndColumnOffset = 0 Then imgEndColumnIndex = imgEndColumnIndex - 1
                ' Anchors covering no whole cell after that adjustment are skipped.
                If imgBeginRowIndex <= imgEndRowIndex And imgBeginColumnIndex <= imgEndColumnIndex Then
                    ' Only images whose columns lie wholly inside the deleted column span are
                    ' changed; the default span 1 to XLMaxColumnNumber means whole rows.
                    If beginColumnIndex <= imgBeginColumnIndex And imgEndColumnIndex <= endColumnIndex Then
                        ' A missing editAs is treated as TwoCell, the mode the standard assigns
                        ' when the attribute is absent.
                        If twoCellAnchor.EditAs Is Nothing Then
                            editAs = xdr.EditAsValues.TwoCell
                        Else
                            editAs = twoCellAnchor.EditAs.Value
                        End If
                        Select Case editAs
                            Case xdr.EditAsValues.Absolute
                                ' Absolute images are handled only when whole rows are deleted; a
                                ' deletion starting below the image's last row changes nothing.
                                If endColumnIndex = XLMaxColumnNumber Then
                                    If beginRowIndex >= imgBeginRowIndex And beginRowIndex <= imgEndRowIndex Then
                                        SetImageRowPosition(wsPart, twoCellAnchor, imgHeight, _
                                                            imgBeginRowIndex, imgBeginRowOffset, _
                                                            beginRowIndex, endRowIndex)
                                        ' SetImageRowPosition counts rows as they were before the
                                        ' deletion, so markers past the deleted rows move up by
                                        ' their count, as in the OneCell case below.
                                        If beginRowIndex = imgBeginRowIndex Then twoCellAnchor.FromMarker.RowId.Text = (CType(twoCellAnchor.FromMarker.RowId.Text, Integer) - rowCount).ToString
                                        twoCellAnchor.ToMarker.RowId.Text = (CType(twoCellAnchor.ToMarker.RowId.Text, Integer) - rowCount).ToString

                                    ElseIf beginRowIndex < imgBeginRowIndex Then
                                        'Update image position
                                        Dim newImgBeginRowOffset = PointsToEmu(GetRowsHeight(wsPart, beginRowIndex, imgBeginRowIndex - 1))
                                        ' The image's start is restated from the first deleted
                                        ' row: the height of rows from there down to the image
                                        ' plus its old offset. Example: deleting rows 3 to 4 with
                                        ' the image at row 6 offset 0 and 15-point rows passes 45
                                        ' points from row 3.
                                        SetImageRowPosition(wsPart, twoCellAnchor, imgHeight, _
                                                            beginRowIndex, newImgBeginRowOffset + imgBeginRowOffset, _
                                                            beginRowIndex, endRowIndex)
                                        twoCellAnchor.FromMarker.RowId.Text = (CType(twoCellAnchor.FromMarker.RowId.Text, Integer) - rowCount).ToString
                                        twoCellAnchor.ToMarker.RowId.Text = (CType(twoCellAnchor.ToMarker.RowId.Text, Integer) - rowCount).ToString
                                    End If
                                End If
                            Case xdr.EditAsValues.OneCell
                                ' The deletion starts inside the image below its first row, so the
                                ' top stays and only the bottom marker rises by rowCount.
                                If beginRowIndex > imgBeginRowIndex And beginRowIndex <= imgEndRowIndex Then
                                    If endColumnIndex = XLMaxColumnNumber Then
                                        'Update image position

                                        SetImageRowPosition(wsPart, twoCellAnchor, imgHeight, _
                                        imgBeginRowIndex, imgBeginRowOffset, _
                                        beginRowIndex, endRowIndex)

                                        twoCellAnchor.ToMarker.RowId.Text = (CType(twoCellAnchor.ToMarker.RowId.Text, Integer) - rowCount).ToString
                                    End If
                                ElseIf beginRowIndex <= imgBeginRowIndex And imgBeginRowIndex <= endRowIndex Then
                                    'Update image position
                                    SetImageRowPosition(wsPart, twoCellAnchor, imgHeight, _
                                                        beginRowIndex, 0, _
                                                        beginRowIndex, endRowIndex)

                                    ' The deletion covers the image's top row, so the image
                                    ' restarts at the first deleted row with offset 0; deleting
                                    ' rows 3 to 5 over an image starting at row 4 sets the From
                                    ' marker to 2.
                                    twoCellAnchor.FromMarker.RowId.Text = (beginRowIndex - 1).ToString
                                    twoCellAnchor.ToMarker.RowId.Text = (CType(twoCellAnchor.ToMarker.RowId.Text, Integer) - rowCount).ToString

                                ElseIf endRowIndex < imgBeginRowIndex Then
                                    ' The deletion lies wholly above the image, so both markers
                                    ' rise by rowCount: a From marker of 9 with 3 rows deleted
                                    ' becomes 6.
                                    twoCellAnchor.FromMarker.RowId.Text = (imgBeginRowIndex - 1 - rowCount).ToString
                                    ' Both branches give the original To marker minus rowCount,
                                    ' since imgEndRowIndex was lowered earlier exactly when the
                                    ' end offset is 0.
                                    If imgEndRowOffset = 0 Then
                                        twoCellAnchor.ToMarker.RowId.Text = (imgEndRowIndex - rowCount).ToString
                                    Else
                                        twoCellAnchor.ToMarker.RowId.Text = (imgEndRowIndex - 1 - rowCount).ToString
                                    End If

                                End If
                            Case xdr.EditAsValues.TwoCell
                                ' Every row the image covers is deleted, within columns already
                                ' known to be deleted, so the anchor and, if unshared, its part
                                ' are removed.
                                If beginRowIndex <= imgBeginRowIndex And imgEndRowIndex <= endRowIndex Then
                                    'Remove image because this image  delete all
                                    RemoveTwoCellAnchor(wsDrawing, twoCellAnchor)

                                ElseIf beginRowIndex <= imgBeginRowIndex And imgBeginRowIndex <= endRowIndex And endRowIndex < imgEndRowIndex Then
                                    'Update image position
                                    twoCellAnchor.FromMarker.RowId.Text = (beginRowIndex - 1).ToString
                                    ' The deletion takes the image's top but not its bottom, so
                                    ' the top moves to the first deleted row at offset 0 and the
                                    ' bottom rises by rowCount.
                                    twoCellAnchor.FromMarker.RowOffset.Text = "0"
                                    If imgEndRowOffset = 0 Then
                                        twoCellAnchor.ToMarker.RowId.Text = (imgEndRowIndex - rowCount).ToString
                                    Else
                                        twoCellAnchor.ToMarker.RowId.Text = (imgEndRowIndex - 1 - rowCount).ToString
                                    End If

                                ElseIf imgBeginRowIndex < beginRowIndex And beginRowIndex <= imgEndRowIndex And imgEndRowIndex <= endRowIndex Then
                                    'Update image position
                                    twoCellAnchor.ToMarker.RowId.Text = (beginRowIndex - 1).ToString
                                    ' The deletion takes the image's bottom but not its top, so
                                    ' the image now ends at the top edge of the first deleted row,
                                    ' where the rows below move up.
                                    twoCellAnchor.ToMarker.RowOffset.Text = "0"

                                ElseIf (imgBeginRowIndex <= beginRowIndex And endRowIndex < imgEndRowIndex) _
                                    Or (imgBeginRowIndex < beginRowIndex And endRowIndex <= imgEndRowIndex) Then
                                    ' Reached when the deleted rows lie inside the image, so the
                                    ' image shrinks by rowCount while its top stays.
                                    If imgEndRowOffset = 0 Then
                                        twoCellAnchor.ToMarker.RowId.Text = (imgEndRowIndex - rowCount).ToString
                                    Else
                                        twoCellAnchor.ToMarker.RowId.Text = (imgEndRowIndex - 1 - rowCount).ToString
                                    End If

                                ElseIf imgEndRowIndex > beginRowIndex Then
                                    ' Reached only when the deleted rows lie wholly above the
                                    ' image, so both raw markers rise by rowCount; a deletion
                                    ' below the image fails this test and leaves it untouched.
                                    twoCellAnchor.FromMarker.RowId.Text = (CType(twoCellAnchor.FromMarker.RowId.Text, Integer) - rowCount).ToString
                                    twoCellAnchor.ToMarker.RowId.Text = (CType(twoCellAnchor.ToMarker.RowId.Text, Integer) - rowCount).ToString

                                End If

                            Case Else
                        End Select
                    End If
                End If
            Next
        End If
    End Sub

End Module
