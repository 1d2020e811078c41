' Keeps a worksheet's pictures in step when columns are deleted and when a block of rows or
' columns is copied. Each routine gets the sheet's WorksheetDrawing, walks a snapshot of its
' TwoCellAnchor elements and turns the zero-based marker ids into one-based indexes. An end marker
' whose offset is zero is pulled back one cell, and then the anchor is compared with the affected
' range. The deletion routine moves, shrinks or removes anchors according to their edit-as mode.
' The two copy routines append shifted clones of anchors that sit wholly inside the source block.
' Column widths are turned into EMU using a max digit width and resolution taken from the first
' image in the drawing part.
Imports System.Xml.XPath
Imports Wp = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports Pic = DocumentFormat.OpenXml.Drawing.Pictures
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DV = DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging

Partial Module XMLExcel
    ''' <summary>
    ''' Adjusts every two-cell anchor whose rows lie inside beginRowIndex..endRowIndex after columns
    ''' beginColumnIndex..endColumnIndex (one-based, inclusive) are deleted. Absolute anchors are
    ''' handled only when endRowIndex is XLMaxRowNumber. One-cell anchors are resized or shifted.
    ''' Two-cell anchors are removed, clipped or shifted.
    ''' </summary>
    Private Sub UpdateImagesWhenDeleteRangeByColumn(ByVal wsPart As WorksheetPart,
                                                    ByVal beginColumnIndex As UInt32, ByVal endColumnIndex As UInt32,
                                                    Optional ByVal beginRowIndex As UInt32 = 1,
                                                    Optional ByVal endRowIndex As UInt32 = XMLExcel.XLMaxRowNumber)
        Dim wsDrawing As DV.WorksheetDrawing = Nothing
        If wsPart.DrawingsPart IsNot Nothing Then
            wsDrawing = wsPart.DrawingsPart.WorksheetDrawing
        End If
        ' A sheet without a drawing part, or a part without a WorksheetDrawing, has no anchors to
        ' adjust.
        If wsDrawing Is Nothing Then
            Return
        End If

        ' For example, deleting columns 3 to 5 gives 3. This count is later subtracted from
        ' zero-based marker ids.
        Dim deleteColumnCount As UInt32 = endColumnIndex - beginColumnIndex + 1
        ' These fallbacks are used when the drawing part holds no image to measure.
        Dim maxDigitWidth As Single = 9
        Dim verticalResolution As Single = 96

        Dim firstImagePart As ImagePart
        If wsDrawing.DrawingsPart IsNot Nothing AndAlso wsDrawing.DrawingsPart.ImageParts IsNot Nothing Then
            firstImagePart = wsDrawing.DrawingsPart.ImageParts.FirstOrDefault()
            If firstImagePart IsNot Nothing Then

                ' Only the first image part is read. Its vertical resolution and the digit width
                ' measured with a Graphics over it are used for every anchor in the loop.
                Using imageStream = firstImagePart.GetStream(), firstBitmap As New System.Drawing.Bitmap(imageStream)
                    verticalResolution = firstBitmap.VerticalResolution
                    Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(firstBitmap)
                        maxDigitWidth = GetMaxDigitWidth(wsPart, g)
                    End Using
                End Using
            End If
        End If

        Dim anchorBeginColumnIndex As UInt32 = 0
        Dim anchorEndColumnIndex As UInt32 = 0
        Dim anchorBeginColumnOffset As System.Int64 = 0
        Dim anchorEndColumnOffset As System.Int64 = 0
        Dim anchorColumnWidth As Int64 = 0

        Dim anchorBeginRowIndex As UInt32 = 0
        Dim anchorEndRowIndex As UInt32 = 0
        Dim anchorBeginRowOffset As System.Int64 = 0
        Dim anchorEndRowOffset As System.Int64 = 0

        ' The anchors are copied to an array first, so RemoveTwoCellAnchor can detach elements
        ' without disturbing the enumeration.
        For Each anchorElement As DV.TwoCellAnchor In wsDrawing.Descendants(Of DV.TwoCellAnchor)().ToArray()
            ' Marker ids are zero-based, so one is added to compare them with the one-based column
            ' and row arguments.
            anchorBeginColumnIndex = Int32.Parse(anchorElement.FromMarker.ColumnId.Text) + 1
            anchorEndColumnIndex = Int32.Parse(anchorElement.ToMarker.ColumnId.Text) + 1
            anchorBeginColumnOffset = Int64.Parse(anchorElement.FromMarker.ColumnOffset.Text)
            anchorEndColumnOffset = Int64.Parse(anchorElement.ToMarker.ColumnOffset.Text)

            anchorBeginRowIndex = Int32.Parse(anchorElement.FromMarker.RowId.Text) + 1
            anchorEndRowIndex = Int32.Parse(anchorElement.ToMarker.RowId.Text) + 1
            anchorBeginRowOffset = Int64.Parse(anchorElement.FromMarker.RowOffset.Text)
            anchorEndRowOffset = Int64.Parse(anchorElement.ToMarker.RowOffset.Text)

            ' Total image width in EMU. The columns from the start column up to the one before the
            ' end column are converted from character width to pixels as truncate((256*w +
            ' truncate(128/mdw))/256*mdw), then to EMU, then the end offset is added and the start
            ' offset removed. For example, w 8.43 with mdw 9 gives truncate(8.4847*9) = 76 pixels.
            anchorColumnWidth = PixelsToEmu(
                CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, anchorBeginColumnIndex, anchorEndColumnIndex - 1) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)),
                verticalResolution) + anchorEndColumnOffset - anchorBeginColumnOffset

            ' An end marker with offset 0 touches only the left edge of its column, so the image
            ' does not occupy that column. The end index is pulled back to the last column it
            ' really covers.
            If anchorEndColumnOffset = 0 Then
                anchorEndColumnIndex = anchorEndColumnIndex - 1
            End If

            If anchorEndRowOffset = 0 Then
                anchorEndRowIndex = anchorEndRowIndex - 1
            End If

            ' Degenerate anchors are skipped. An example is a start at column 3 with an end at
            ' column 3, offset 0, which trims to end 2.
            If anchorBeginColumnIndex <= anchorEndColumnIndex Then
                ' Only anchors lying wholly inside the deleted row span are touched. For a
                ' full-column delete this means every anchor.
                If (beginRowIndex <= anchorBeginRowIndex) And (anchorEndRowIndex <= endRowIndex) Then
                    ' An anchor with no editAs attribute is treated as TwoCell.
                    Select Case If(anchorElement.EditAs Is Nothing, DV.EditAsValues.TwoCell, anchorElement.EditAs.Value)
                        Case DV.EditAsValues.Absolute
                            ' Absolute images are moved only when the deletion covers whole
                            ' columns. Partial-row deletions leave them as they are.
                            If endRowIndex = XMLExcel.XLMaxRowNumber Then
                                ' The deletion starts in one of the image's columns, so the image
                                ' keeps its start and its width is recomputed against the removed
                                ' columns.
                                If (beginColumnIndex >= anchorBeginColumnIndex) And (beginColumnIndex <= anchorEndColumnIndex) Then
                                    ' Bắt đầu xóa  cột nằm trong vùng ảnh
                                    ' kéo đuôi cột của ảnh lại theo vùng xóa
                                    SetImageColumnPosition(wsPart, anchorElement, anchorColumnWidth,
                                                           anchorBeginColumnIndex, anchorBeginColumnOffset,
                                                           verticalResolution, maxDigitWidth, beginColumnIndex, endColumnIndex)
                                    ' SetImageColumnPosition counts columns as they were before the
                                    ' deletion, so markers past the deleted columns move left by
                                    ' their count, as in the OneCell case below.
                                    If beginColumnIndex = anchorBeginColumnIndex Then anchorElement.FromMarker.ColumnId.Text = (CInt(anchorElement.FromMarker.ColumnId.Text) - deleteColumnCount).ToString()
                                    anchorElement.ToMarker.ColumnId.Text = (CInt(anchorElement.ToMarker.ColumnId.Text) - deleteColumnCount).ToString()
                                ElseIf beginColumnIndex < anchorBeginColumnIndex Then
                                    ' ở trước ảnh
                                    ' kéo cả ảnh sang trái theo vùng xóa
                                    Dim columnsWidthInEmu As System.Int64 = PixelsToEmu(DigitToPixels(GetColumnsWidth(wsPart, beginColumnIndex, anchorBeginColumnIndex - 1), maxDigitWidth), verticalResolution)
                                    SetImageColumnPosition(wsPart, anchorElement, anchorColumnWidth,
                                                           beginColumnIndex, columnsWidthInEmu + anchorBeginColumnOffset,
                                                           verticalResolution, maxDigitWidth, beginColumnIndex, endColumnIndex)
                                    ' Both markers are moved left by the number of deleted
                                    ' columns, because the whole image lies after the deletion
                                    ' start.
                                    anchorElement.FromMarker.ColumnId.Text = (CInt(anchorElement.FromMarker.ColumnId.Text) - deleteColumnCount).ToString()
                                    anchorElement.ToMarker.ColumnId.Text = (CInt(anchorElement.ToMarker.ColumnId.Text) - deleteColumnCount).ToString()
                                End If
                            End If

                        Case DV.EditAsValues.OneCell
                            ' The deletion starts after the image's first column but within its
                            ' span, so the start marker stays where it is.
                            If (beginColumnIndex > anchorBeginColumnIndex) And (beginColumnIndex <= anchorEndColumnIndex) Then
                                ' ảnh nằm trước vùng xóa
                                If endRowIndex = XMLExcel.XLMaxRowNumber Then
                                    ' The same resizing as the Absolute case. It is done only for
                                    ' whole-column deletes, and in that case the end marker is
                                    ' moved left by the deleted count.
                                    SetImageColumnPosition(wsPart, anchorElement, anchorColumnWidth,
                                                           anchorBeginColumnIndex, anchorBeginColumnOffset,
                                                           verticalResolution, maxDigitWidth, beginColumnIndex, endColumnIndex)
                                    ' ảnh chìm trong vùng xóa
                                    ' kéo đuôi cột của ảnh lại theo vùng xóa
                                    anchorElement.ToMarker.ColumnId.Text = (CInt(anchorElement.ToMarker.ColumnId.Text) - deleteColumnCount).ToString()
                                End If
                            ElseIf (beginColumnIndex <= anchorBeginColumnIndex) And (anchorBeginColumnIndex <= endColumnIndex) Then
                                ' ảnh nằm trong phạm vi xóa
                                ' co vùng ảnh để đưa vào phạm phí cột đầu tiên của vùng xóa
                                SetImageColumnPosition(wsPart, anchorElement, anchorColumnWidth,
                                                       beginColumnIndex, 0,
                                                       verticalResolution, maxDigitWidth, beginColumnIndex, endColumnIndex)
                                ' After the deletion, this zero-based id names the column that
                                ' follows the removed block. The start of the image snaps to that
                                ' column's left edge.
                                anchorElement.FromMarker.ColumnId.Text = (beginColumnIndex - 1).ToString()
                                anchorElement.ToMarker.ColumnId.Text = (CInt(anchorElement.ToMarker.ColumnId.Text) - deleteColumnCount).ToString()
                            ElseIf (endColumnIndex < anchorBeginColumnIndex) Then
                                ' ảnh nằm sau vùng xóa

                                anchorElement.FromMarker.ColumnId.Text = (anchorBeginColumnIndex - 1 - deleteColumnCount).ToString()
                                If anchorEndColumnOffset = 0 Then
                                    anchorElement.ToMarker.ColumnId.Text = (anchorEndColumnIndex - deleteColumnCount).ToString()
                                Else
                                    anchorElement.ToMarker.ColumnId.Text = (anchorEndColumnIndex - 1 - deleteColumnCount).ToString()
                                End If

                            End If
                        ' Two-cell images follow their cells, so the result depends only on how
                        ' the anchor overlaps the deleted columns.
                        Case DV.EditAsValues.TwoCell
                            ' xóa bỏ ảnh nếu ảnh nằm trong phạm vi xóa
                            If (beginColumnIndex <= anchorBeginColumnIndex) And (anchorEndColumnIndex <= endColumnIndex) Then
                                ' The image's columns all fall inside the deleted range, so it is
                                ' removed from the drawing.
                                RemoveTwoCellAnchor(wsDrawing, anchorElement)
                            ElseIf (beginColumnIndex <= anchorBeginColumnIndex) And (anchorBeginColumnIndex <= endColumnIndex) And (endColumnIndex < anchorEndColumnIndex) Then
                                ' ảnh nằm giữa phạm vi xóa
                                ' để set vùng ảnh đưa vào phạm vi xóa, chép phần xóa thừa ra phía sau
                                anchorElement.FromMarker.ColumnId.Text = (beginColumnIndex - 1).ToString()
                                anchorElement.FromMarker.ColumnOffset.Text = "0"
                                If anchorEndColumnOffset = 0 Then
                                    anchorElement.ToMarker.ColumnId.Text = (anchorEndColumnIndex - deleteColumnCount).ToString()
                                Else
                                    anchorElement.ToMarker.ColumnId.Text = (anchorEndColumnIndex - 1 - deleteColumnCount).ToString()
                                End If
                            ElseIf (anchorBeginColumnIndex < beginColumnIndex) And (beginColumnIndex <= anchorEndColumnIndex) And (anchorEndColumnIndex <= endColumnIndex) Then
                                ' phần cuối của ảnh nằm trong pham vi xóa
                                ' dời phần cuối của ảnh sang trái để đưa ra trước
                                anchorElement.ToMarker.ColumnId.Text = (beginColumnIndex - 1).ToString()
                                anchorElement.ToMarker.ColumnOffset.Text = "0"
                            ElseIf (anchorBeginColumnIndex <= beginColumnIndex) And (endColumnIndex < anchorEndColumnIndex) Or (anchorBeginColumnIndex < beginColumnIndex) And (endColumnIndex <= anchorEndColumnIndex) Then
                                ' ảnh bao trùm phạm vi xóa, xóa đi phần chiếm chỗ của phần xóa
                                If anchorEndColumnOffset = 0 Then
                                    anchorElement.ToMarker.ColumnId.Text = (anchorEndColumnIndex - deleteColumnCount).ToString()
                                Else
                                    anchorElement.ToMarker.ColumnId.Text = (anchorEndColumnIndex - 1 - deleteColumnCount).ToString()
                                End If
                            ElseIf anchorEndColumnIndex > beginColumnIndex Then
                                ' ảnh có những phần nằm trong vùng còn lại của bảng tính
                                ' kéo ảnh về trước bằng số cột xóa
                                anchorElement.FromMarker.ColumnId.Text = (CInt(anchorElement.FromMarker.ColumnId.Text) - deleteColumnCount).ToString()
                                anchorElement.ToMarker.ColumnId.Text = (CInt(anchorElement.ToMarker.ColumnId.Text) - deleteColumnCount).ToString()
                            End If
                    End Select
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' For each two-cell anchor lying wholly inside the source rectangle, appends count clones to
    ''' the drawing. The clones are moved down by the distance from sourceBeginRowIndex to
    ''' destBeginRowIndex plus one source height per repetition. Column markers are copied
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateImagesWhenCopyRowRange(ByVal wsPart As WorksheetPart,
                                             ByVal sourceBeginRowIndex As UInt32,
                                             ByVal sourceBeginColumnIndex As UInt32,
                                             ByVal sourceEndRowIndex As UInt32,
                                             ByVal sourceEndColumnIndex As UInt32,
                                             ByVal destBeginRowIndex As UInt32,
                                             ByVal destBeginColumnIndex As UInt32,
                                             Optional ByVal count As Int32 = 1)

        Dim wsDrawing As DV.WorksheetDrawing = Nothing
        If wsPart.DrawingsPart IsNot Nothing Then
            wsDrawing = wsPart.DrawingsPart.WorksheetDrawing
        End If
        If wsDrawing Is Nothing Then
            Return
        End If

        ' This is the height of the source block. For example, source rows 5-7 copied to row 20
        ' three times give sourceRangeHeight 3 and copies starting at rows 20, 23 and 26.
        Dim sourceRangeHeight As UInt32 = sourceEndRowIndex - sourceBeginRowIndex + 1
        ' The last destination column. Row offsets are rechecked against destination row heights
        ' only while this stays below XLMaxColumnNumber.
        Dim lastColumn As UInt32 = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex

        Dim anchorBeginRowIndex As UInt32 = 0
        Dim anchorEndRowIndex As UInt32 = 0
        Dim anchorBeginColumnIndex As UInt32 = 0
        Dim anchorEndColumnIndex As UInt32 = 0

        Dim anchorBeginRowOffset As Int64 = 0
        Dim anchorEndRowOffset As Int64 = 0
        Dim anchorBeginColumnOffset As Int64 = 0
        Dim anchorEndColumnOffset As Int64 = 0

        ' The snapshot also keeps the clones appended below from being visited and copied again
        ' within this call.
        For Each anchorElement As DV.TwoCellAnchor In wsDrawing.Descendants(Of DV.TwoCellAnchor)().ToArray()
            anchorBeginRowIndex = Int32.Parse(anchorElement.FromMarker.RowId.Text) + 1
            anchorEndRowIndex = Int32.Parse(anchorElement.ToMarker.RowId.Text) + 1

            anchorBeginRowOffset = Int64.Parse(anchorElement.FromMarker.RowOffset.Text)
            anchorEndRowOffset = Int64.Parse(anchorElement.ToMarker.RowOffset.Text)

            anchorBeginColumnIndex = Int32.Parse(anchorElement.FromMarker.ColumnId.Text) + 1
            anchorEndColumnIndex = Int32.Parse(anchorElement.ToMarker.ColumnId.Text) + 1

            anchorBeginColumnOffset = Int64.Parse(anchorElement.FromMarker.ColumnOffset.Text)
            anchorEndColumnOffset = Int64.Parse(anchorElement.ToMarker.ColumnOffset.Text)
            ' The untrimmed end row is kept for the clone's To marker, so a zero-offset end still
            ' lands on the same relative row boundary.
            Dim trueAnchorEndRowIndex = anchorEndRowIndex
            If anchorEndRowOffset = 0 Then
                anchorEndRowIndex = anchorEndRowIndex - 1
            End If

            If anchorEndColumnOffset = 0 Then
                anchorEndColumnIndex = anchorEndColumnIndex - 1
            End If
            ' Skips anchors that cover no whole cell once a zero-offset end is trimmed, in the
            ' same way as the deletion routine.
            If anchorBeginRowIndex > anchorEndRowIndex Or anchorBeginColumnIndex > anchorEndColumnIndex Then Continue For
            ' Only anchors whose trimmed cell range fits entirely inside the source rectangle are
            ' copied. Partially overlapping images are ignored.
            If sourceBeginRowIndex <= anchorBeginRowIndex And anchorEndRowIndex <= sourceEndRowIndex _
                And (sourceBeginColumnIndex <= anchorBeginColumnIndex And anchorEndColumnIndex <= sourceEndColumnIndex) Then

                ' thêm ảnh vào vùng mới
                For index = 0 To count - 1
                    ' The original anchor stays in place. Each pass works on its own clone.
                    Dim cloneTwoCellAnchor As DV.TwoCellAnchor = CType(anchorElement.Clone(), DV.TwoCellAnchor)
                    ''Ref: http://www.officeopenxml.com/drawingOverview-EditingExistingDrawings.php
                    Dim newRowBegin As UInt32 = anchorBeginRowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * index
                    Dim newRowEnd As UInt32 = trueAnchorEndRowIndex + destBeginRowIndex - sourceBeginRowIndex + sourceRangeHeight * index

                    If lastColumn < XMLExcel.XLMaxColumnNumber Then
                        ' The destination row may be shorter than the source row. When the stored
                        ' offset reaches or passes its height, the marker moves to the next row at
                        ' offset 0 and does not spill past the row's edge.
                        If anchorBeginRowOffset >= PointsToEmu(GetRowsHeight(wsPart, newRowBegin, newRowBegin)) Then
                            ' chia đôi, phần trôi ra được để vào ô mới
                            newRowBegin += 1
                            cloneTwoCellAnchor.FromMarker.RowOffset.Text = "0"
                        End If

                        If anchorEndRowOffset >= PointsToEmu(GetRowsHeight(wsPart, newRowEnd, newRowEnd)) Then
                            ' chia đôi, phần trôi ra được để vào ô mới
                            newRowEnd += 1
                            cloneTwoCellAnchor.ToMarker.RowOffset.Text = "0"
                        End If
                    End If

                    ' The ids are written only if the start has not been pushed past the end.
                    ' Otherwise the clone is dropped.
                    If newRowBegin <= newRowEnd Then
                        ' Markers are converted back to zero-based ids before the clone is
                        ' appended to the end of the drawing.
                        cloneTwoCellAnchor.FromMarker.RowId.Text = (newRowBegin - 1).ToString()
                        cloneTwoCellAnchor.ToMarker.RowId.Text = (newRowEnd - 1).ToString()

                        wsDrawing.Append(cloneTwoCellAnchor)
                    End If
                Next

            End If
        Next
    End Sub


    ''' <summary>
    ''' The column counterpart of UpdateImagesWhenCopyRowRange. Clones of anchors lying wholly
    ''' inside the source rectangle are moved right by the destination distance plus one source
    ''' width per repetition. Offsets are checked against destination column widths, measured in EMU
    ''' with the first image's digit width and resolution.
    ''' </summary>
    Private Sub UpdateImagesWhenCopyColumnRange(ByVal wsPart As WorksheetPart,
                                                ByVal sourceBeginRowIndex As UInt32,
                                                ByVal sourceBeginColumnIndex As UInt32,
                                                ByVal sourceEndRowIndex As UInt32,
                                                ByVal sourceEndColumnIndex As UInt32,
                                                ByVal destBeginRowIndex As UInt32,
                                                ByVal destBeginColumnIndex As UInt32,
                                                Optional ByVal count As Int32 = 1)
        Dim wsDrawing As DV.WorksheetDrawing = Nothing
        If wsPart.DrawingsPart IsNot Nothing Then
            wsDrawing = wsPart.DrawingsPart.WorksheetDrawing
        End If
        If wsDrawing Is Nothing Then
            Return
        End If

        ' For example, source columns 2 to 4 repeated twice at destination column 10 place the
        ' copies at columns 10 and 13.
        Dim sourceRangeWidth As UInt32 = sourceEndColumnIndex - sourceBeginColumnIndex + 1

        Dim maxDigitWidth As Single = 9
        Dim verticalResolution As Single = 96

        Dim firstImagePart As ImagePart
        If wsDrawing.DrawingsPart IsNot Nothing AndAlso wsDrawing.DrawingsPart.ImageParts IsNot Nothing Then
            firstImagePart = wsDrawing.DrawingsPart.ImageParts.FirstOrDefault()
            If firstImagePart IsNot Nothing Then

                Using imageStream = firstImagePart.GetStream(), firstBitmap As New System.Drawing.Bitmap(imageStream)
                    verticalResolution = firstBitmap.VerticalResolution
                    Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(firstBitmap)
                        maxDigitWidth = GetMaxDigitWidth(wsPart, g)
                    End Using
                End Using
            End If
        End If

        ' The last destination row. Column offsets are rechecked only while it stays below
        ' XLMaxRowNumber.
        Dim lastRow = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex

        Dim anchorBeginRowIndex As UInt32 = 0
        Dim anchorEndRowIndex As UInt32 = 0
        Dim anchorBeginColumnIndex As UInt32 = 0
        Dim anchorEndColumnIndex As UInt32 = 0

        Dim anchorBeginRowOffset As Int64 = 0
        Dim anchorEndRowOffset As Int64 = 0
        Dim anchorBeginColumnOffset As Int64 = 0
        Dim anchorEndColumnOffset As Int64 = 0

        ' Because of the snapshot, clones appended during the loop are not copied again.
        For Each anchorElement As DV.TwoCellAnchor In wsDrawing.Descendants(Of DV.TwoCellAnchor)().ToArray()

            anchorBeginRowIndex = Int32.Parse(anchorElement.FromMarker.RowId.Text) + 1
            anchorEndRowIndex = Int32.Parse(anchorElement.ToMarker.RowId.Text) + 1

            anchorBeginRowOffset = Int64.Parse(anchorElement.FromMarker.RowOffset.Text)
            anchorEndRowOffset = Int64.Parse(anchorElement.ToMarker.RowOffset.Text)

            anchorBeginColumnIndex = Int32.Parse(anchorElement.FromMarker.ColumnId.Text) + 1
            anchorEndColumnIndex = Int32.Parse(anchorElement.ToMarker.ColumnId.Text) + 1

            anchorBeginColumnOffset = Int64.Parse(anchorElement.FromMarker.ColumnOffset.Text)
            anchorEndColumnOffset = Int64.Parse(anchorElement.ToMarker.ColumnOffset.Text)

            ' The clone's end column is computed from the untrimmed index, so an end offset of 0
            ' keeps its boundary.
            Dim trueAnchorEndColumnIndex = anchorEndColumnIndex

            If anchorEndRowOffset = 0 Then
                anchorEndRowIndex = anchorEndRowIndex - 1
            End If

            If anchorEndColumnOffset = 0 Then
                anchorEndColumnIndex = anchorEndColumnIndex - 1
            End If

            If anchorBeginRowIndex > anchorEndRowIndex Or anchorBeginColumnIndex > anchorEndColumnIndex Then Continue For

            If sourceBeginRowIndex <= anchorBeginRowIndex And anchorEndRowIndex <= sourceEndRowIndex _
                And (sourceBeginColumnIndex <= anchorBeginColumnIndex And anchorEndColumnIndex <= sourceEndColumnIndex) Then

                ' thêm ảnh vào vùng mới
                For index = 0 To count - 1
                    Dim cloneTwoCellAnchor As DV.TwoCellAnchor = CType(anchorElement.Clone(), DV.TwoCellAnchor)
                    ''Ref: http://www.officeopenxml.com/drawingOverview-EditingExistingDrawings.php

                    Dim newColumnBegin As UInt32 = anchorBeginColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + sourceRangeWidth * index
                    Dim newColumnEnd As UInt32 = trueAnchorEndColumnIndex + destBeginColumnIndex - sourceBeginColumnIndex + sourceRangeWidth * index

                    If lastRow < XMLExcel.XLMaxRowNumber Then
                        ' The destination column's width is converted to pixels and then to EMU
                        ' with the same formula as the deletion routine, so it can be compared
                        ' with the stored start offset.
                        Dim columnWidthInEmu = PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, newColumnBegin, newColumnBegin) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution)
                        If anchorBeginColumnOffset >= columnWidthInEmu Then
                            ' chia đôi, phần trôi ra được để vào ô mới
                            newColumnBegin += 1
                            cloneTwoCellAnchor.FromMarker.ColumnOffset.Text = "0"
                        End If

                        columnWidthInEmu = PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, newColumnEnd, newColumnEnd) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution)

                        ' When the end offset is as wide as or wider than the destination end
                        ' column, the end marker moves to the next column at offset 0.
                        If anchorEndColumnOffset >= columnWidthInEmu Then
                            ' chia đôi, phần trôi ra được để vào ô mới
                            newColumnEnd += 1
                            cloneTwoCellAnchor.ToMarker.ColumnOffset.Text = "0"
                        End If
                    End If

                    ' A clone whose start has been pushed past its end is not appended.
                    If newColumnBegin <= newColumnEnd Then
                        cloneTwoCellAnchor.FromMarker.ColumnId.Text = (newColumnBegin - 1).ToString()
                        cloneTwoCellAnchor.ToMarker.ColumnId.Text = (newColumnEnd - 1).ToString()

                        wsDrawing.Append(cloneTwoCellAnchor)
                    End If
                Next
            End If
        Next
    End Sub

End Module
