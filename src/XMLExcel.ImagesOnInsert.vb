' Moves, stretches and copies the pictures of a worksheet when a block of rows or columns is
' inserted at a destination, and removes or renumbers manual row page breaks when rows are
' deleted. The row and column insert routines mirror each other: each snapshots every two-cell
' anchor, converts its 0-based markers to 1-based sheet indexes, and filters out anchors outside
' the destination band. Each then adjusts the anchor according to its editAs mode, and, when copy
' is set, appends count clones of the pictures that lie inside the source block. The new sizes
' come from GetRowsHeight or GetColumnsWidth, converted to EMU before SetImageRowPosition or
' SetImageColumnPosition is called.
Imports System.Collections.Generic
Imports System.Drawing
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DW = DocumentFormat.OpenXml.Drawing
Imports X14 = DocumentFormat.OpenXml.Office2010.Excel
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

Partial Module XMLExcel
#Region "图片处理"
    ''' <summary>
    ''' Shifts pictures down by sourceRowCount * count rows inserted at destBeginRowIndex, stretches
    ''' pictures the insertion point cuts through, and optionally clones pictures from the source
    ''' rows into each inserted copy. Only pictures whose covered columns lie within
    ''' destBeginColumnIndex..destEndColumnIndex are touched. All index parameters are 1-based.
    ''' </summary>
    Private Sub UpdateImagesWhenInsertRowRange(
           ByVal wsPart As WorksheetPart,
           ByVal sourceBeginRowIndex As UInteger,
           ByVal sourceBeginColumnIndex As UInteger,
           ByVal sourceEndRowIndex As UInteger,
           ByVal sourceEndColumnIndex As UInteger,
           ByVal destBeginRowIndex As UInteger,
           ByVal destBeginColumnIndex As UInteger,
           Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = False)
        Dim wsDrawing As Xdr.WorksheetDrawing = Nothing
        If wsPart.DrawingsPart IsNot Nothing Then
            wsDrawing = wsPart.DrawingsPart.WorksheetDrawing
        End If
        ' A worksheet without a drawings part has no anchors to move, so nothing is done.
        If wsDrawing Is Nothing Then Exit Sub
        Dim destEndColumnIndex As UInteger
        ' With source rows 4..6 this is 3, and with count 2 every picture below the insertion
        ' point moves 6 rows.
        Dim sourceRowCount = sourceEndRowIndex - sourceBeginRowIndex + 1UI 'get the source row count
        ' The branches below treat a destEndColumnIndex equal to XLMaxColumnNumber as the case
        ' where full-width rows are inserted.
        destEndColumnIndex = destBeginColumnIndex + sourceEndColumnIndex - sourceBeginColumnIndex

        Dim fromRow, toRow As UInteger
        fromRow = 0UI
        toRow = 0UI
        Dim rawToRow As UInteger
        Dim fromRowOffset As Long, toRowOffset As Long
        fromRowOffset = 0L
        toRowOffset = 0L
        Dim fromColumn As UInteger, toColumn As UInteger
        fromColumn = 0UI
        toColumn = 0UI
        Dim fromColumnOffset As Long, toColumnOffset As Long, newHeightInEmu As Long
        fromColumnOffset = 0L
        toColumnOffset = 0L
        newHeightInEmu = 0L
        Dim editAs As Xdr.EditAsValues
        ' ToArray takes a snapshot because clones are appended to wsDrawing inside the loop, and
        ' they must not be moved or cloned again in the same pass.
        For Each cellAnchor In wsDrawing.Descendants(Of Xdr.TwoCellAnchor)().ToArray
            'get the rowIndex and columnIndex by the image cell
            fromRow = CUInt(Integer.Parse(cellAnchor.FromMarker.RowId.Text) + 1)
            ' Marker ids are 0-based, so +1 brings them to the same 1-based numbering as the
            ' parameters.
            toRow = CUInt(Integer.Parse(cellAnchor.ToMarker.RowId.Text) + 1)
            ' Offsets are EMU distances from the top or left edge of the marker's cell.
            fromRowOffset = Long.Parse(cellAnchor.FromMarker.RowOffset.Text)
            toRowOffset = Long.Parse(cellAnchor.ToMarker.RowOffset.Text)

            fromColumn = CUInt(Integer.Parse(cellAnchor.FromMarker.ColumnId.Text) + 1)
            toColumn = CUInt(Integer.Parse(cellAnchor.ToMarker.ColumnId.Text) + 1)
            fromColumnOffset = Long.Parse(cellAnchor.FromMarker.ColumnOffset.Text)
            toColumnOffset = Long.Parse(cellAnchor.ToMarker.ColumnOffset.Text)
            rawToRow = toRow
            ' A zero end offset means the picture stops at the top edge of that row, so the row is
            ' not covered. Containment tests use the last row actually covered, while rawToRow
            ' keeps the raw end row for size sums.
            If toRowOffset = 0 Then toRow -= 1
            If toColumnOffset = 0 Then toColumn -= 1
            ' Skips anchors that cover no whole cell, for example from row 5 to row 5 with a zero
            ' end offset, which makes toRow 4.
            If fromRow > toRow Or fromColumn > toColumn Then Continue For

            '只处理被插入区域全部包含的情况或者包含选定区域宽但是高没有全部包含的情况
            If (destBeginColumnIndex <= fromColumn And toColumn <= destEndColumnIndex) = False Then Continue For

            ' A missing editAs attribute is read as TwoCell, the schema default.
            If cellAnchor.EditAs Is Nothing Then
                editAs = Xdr.EditAsValues.TwoCell
            Else
                editAs = cellAnchor.EditAs.Value
            End If

            Select Case editAs
                '内容不会改变大小
                Case Xdr.EditAsValues.Absolute
                    '只处理插入列将选定行包含在里面的图片的移动
                    If destEndColumnIndex <> XLMaxColumnNumber Then Exit Select

                    '只处理目标列在图片起始列的左侧或相等的图片, 只处理纵向方向的移动
                    If destBeginRowIndex <= fromRow Then       '图片完全在目标行的右侧, 让其下移
                        ' The height is summed over the rows the picture will occupy after the
                        ' shift, fromRow + n through rawToRow - 1 + n. It is corrected by the
                        ' partial first and last rows through toRowOffset - fromRowOffset.
                        newHeightInEmu = PointsToEmu(GetRowsHeight(wsPart, fromRow + sourceRowCount * count, rawToRow - 1 + sourceRowCount * count)) + toRowOffset - fromRowOffset
                        ' The distance from the top of destBeginRowIndex to the picture's start
                        ' row becomes the start offset, so the anchor is re-based on
                        ' destBeginRowIndex. With destBeginRowIndex 5 and fromRow 8, this sums
                        ' rows 5..7.
                        Dim startOffset As Long = PointsToEmu(GetRowsHeight(wsPart, destBeginRowIndex, fromRow - 1))
                        SetImageRowPosition(wsPart, cellAnchor, newHeightInEmu, destBeginRowIndex, startOffset + fromRowOffset, 0UI, 0UI)
                    ElseIf fromRow < destBeginRowIndex And destBeginRowIndex <= toRow Then      '图片起始行在目标第一行左侧，结尾行行号大于等于目标左侧, 让其在此目标列向右移动一个目标列宽度
                        ' The picture straddles the insertion point, so its height is the rows
                        ' above the insert plus its remaining rows measured after the inserted
                        ' block. With fromRow 3, destBeginRowIndex 5, rawToRow 7, two source rows
                        ' and count 1, this sums rows 3..4 and 7..8.
                        Dim destHeight As Double = GetRowsHeight(wsPart, fromRow, destBeginRowIndex - 1) + GetRowsHeight(wsPart, destBeginRowIndex + sourceRowCount * count, destBeginRowIndex + sourceRowCount * count + rawToRow - destBeginRowIndex - 1)
                        ' Full rows from the start row up to the row before the end row are
                        ' summed, then the part of the first row above the picture is dropped and
                        ' the covered part of the last row is added.
                        newHeightInEmu = PointsToEmu(destHeight) + toRowOffset - fromRowOffset
                        '设置开始位置
                        SetImageRowPosition(wsPart, cellAnchor, newHeightInEmu, fromRow, fromRowOffset, 0UI, 0UI)
                    End If
                '内容大小会改变
                Case Xdr.EditAsValues.OneCell
                    ' OneCell pictures at or below the insertion point always move down by the
                    ' inserted row count, and their height is recomputed.
                    If destBeginRowIndex <= fromRow Then       '图片完全在目标行的右侧, 让其下移
                        If destEndColumnIndex = XLMaxColumnNumber Then
                            ' For a full-width insert, the height is measured on the rows after
                            ' the shift.
                            newHeightInEmu = PointsToEmu(GetRowsHeight(wsPart, fromRow + sourceRowCount * count, rawToRow - 1 + sourceRowCount * count)) + toRowOffset - fromRowOffset
                            '设置开始位置
                            SetImageRowPosition(wsPart, cellAnchor, newHeightInEmu, fromRow + sourceRowCount * count, fromRowOffset, 0UI, 0UI)
                        Else
                            ' For a partial-width insert, the height is measured on the picture's
                            ' current rows, while the start row still moves down by n.
                            newHeightInEmu = PointsToEmu(GetRowsHeight(wsPart, fromRow, rawToRow - 1)) + toRowOffset - fromRowOffset
                            '设置开始位置
                            SetImageRowPosition(wsPart, cellAnchor, newHeightInEmu, fromRow + sourceRowCount * count, fromRowOffset, 0UI, 0UI)
                        End If
                    ElseIf fromRow < destBeginRowIndex And destBeginRowIndex <= toRow Then  '图片起始行在目标第一行左侧，截止行大于等于目标第一行, 让其在此目标列向右移动一个目标列宽度
                        ' A OneCell picture the insertion point cuts through is only stretched
                        ' when full-width rows are inserted.
                        If destEndColumnIndex = XLMaxColumnNumber Then
                            Dim destHeight As Double = GetRowsHeight(wsPart, fromRow, destBeginRowIndex - 1) + GetRowsHeight(wsPart, destBeginRowIndex + sourceRowCount * count, destBeginRowIndex + sourceRowCount * count + rawToRow - destBeginRowIndex - 1)
                            newHeightInEmu = PointsToEmu(destHeight) + toRowOffset - fromRowOffset
                            '设置开始位置
                            SetImageRowPosition(wsPart, cellAnchor, newHeightInEmu, fromRow, fromRowOffset, 0UI, 0UI)
                        End If
                    End If
                '内容大小会改变, 且位置不跟随单元格位置发生变化
                Case Xdr.EditAsValues.TwoCell
                    ' TwoCell anchors are edited directly on the 0-based marker text, and only for
                    ' full-width inserts. Adding n works the same on 0-based and 1-based ids.
                    If destEndColumnIndex = XLMaxColumnNumber Then '目标为整列
                        If destBeginRowIndex <= fromRow Then       '图片完全在目标行的右侧, 让其下移
                            '设置结束位置
                            cellAnchor.FromMarker.RowId.Text = (CInt(cellAnchor.FromMarker.RowId.Text) + sourceRowCount * count).ToString()
                            ' Both markers move, for example by 6 when sourceRowCount is 2 and
                            ' count is 3, so the picture keeps its rows.
                            cellAnchor.ToMarker.RowId.Text = (CInt(cellAnchor.ToMarker.RowId.Text) + sourceRowCount * count).ToString()
                        ElseIf fromRow < destBeginRowIndex And destBeginRowIndex <= toRow Then  '图片起始行在目标第一行左侧，截止行大于等于目标第一行, 向右扩大一定尺寸
                            '设置结束位置
                            cellAnchor.ToMarker.RowId.Text = (CInt(cellAnchor.ToMarker.RowId.Text) + sourceRowCount * count).ToString()
                        End If
                    End If
            End Select

            ' Only pictures whose covered rows lie entirely inside the source rows are copied.
            If sourceBeginRowIndex <= fromRow And toRow <= sourceEndRowIndex Then
                If copy Then
                    '生成克隆图片
                    For copyIndex As Integer = 0 To count - 1
                        ' Each clone starts from the anchor as already adjusted above, then gets
                        ' its own row ids. For copy k, the new start row is fromRow +
                        ' (destBeginRowIndex - sourceBeginRowIndex) + sourceRowCount * k. With
                        ' source 3..4, destination 10, fromRow 3 and k 1, that gives 12.
                        Dim newCellAnchor As Xdr.TwoCellAnchor = CType(cellAnchor.Clone(), Xdr.TwoCellAnchor)
                        '设置结束位置
                        Dim newFromRow As UInteger = fromRow + destBeginRowIndex - sourceBeginRowIndex + sourceRowCount * copyIndex
                        ' The end row is taken from rawToRow, the raw end row.
                        Dim newToRow As UInteger = rawToRow + destBeginRowIndex - sourceBeginRowIndex + sourceRowCount * copyIndex

                        ' On a partial-width insert the destination rows may have other heights
                        ' than the source rows, so an offset that no longer fits inside its row is
                        ' moved to the next row.
                        If destEndColumnIndex < XLMaxColumnNumber Then
                            '判断如果开始偏移大于起始行尺寸，开始行+1，转移距离到下一行
                            If fromRowOffset >= PointsToEmu(GetRowsHeight(wsPart, newFromRow, newFromRow)) Then
                                ' The start moves to the next row and the offset restarts at its
                                ' top edge.
                                newFromRow += 1
                                newCellAnchor.FromMarker.RowOffset.Text = "0"
                            End If
                            '判断如果结束偏移大于起始行尺寸，结束行+1，转移距离到下一行
                            If toRowOffset >= PointsToEmu(GetRowsHeight(wsPart, newToRow, newToRow)) Then
                                ' The same carry is applied to the end row and its offset.
                                newToRow += 1
                                newCellAnchor.ToMarker.RowOffset.Text = "0"
                            End If
                        End If
                        ' A clone whose start would fall after its end is dropped. Otherwise the
                        ' 1-based rows are written back as 0-based ids.
                        If newFromRow <= newToRow Then
                            newCellAnchor.FromMarker.RowId.Text = (newFromRow - 1).ToString()
                            newCellAnchor.ToMarker.RowId.Text = (newToRow - 1).ToString()
                            ' Clones go to the end of the drawing, and the ToArray snapshot keeps
                            ' them out of this loop.
                            wsDrawing.Append(newCellAnchor)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column counterpart of the row routine: shifts pictures right by sourceColumnCount * count
    ''' inserted columns, stretches pictures the insertion point cuts through, and optionally clones
    ''' source pictures. Because column widths are in character units, pixel conversion needs a
    ''' digit width and a resolution.
    ''' </summary>
    Private Sub UpdateImagesWhenInsertColumnRange(
       ByVal wsPart As WorksheetPart,
       ByVal sourceBeginRowIndex As UInteger,
       ByVal sourceBeginColumnIndex As UInteger,
       ByVal sourceEndRowIndex As UInteger,
       ByVal sourceEndColumnIndex As UInteger,
       ByVal destBeginRowIndex As UInteger,
       ByVal destBeginColumnIndex As UInteger,
       Optional ByVal count As Integer = 1, Optional ByVal copy As Boolean = False)
        Dim wsDrawing As Xdr.WorksheetDrawing = Nothing
        If wsPart.DrawingsPart IsNot Nothing Then
            wsDrawing = wsPart.DrawingsPart.WorksheetDrawing
        End If
        If wsDrawing Is Nothing Then Exit Sub
        Dim destEndRowIndex As UInteger
        Dim sourceColumnCount = sourceEndColumnIndex - sourceBeginColumnIndex + 1UI 'get the source column count
        ' These defaults are used when the drawing holds no image part.
        Dim maxDigitWidth As Single = 9.0!, verticalResolution As Single = 96.0!
        '获取图片的分辨率
        If wsDrawing.DrawingsPart IsNot Nothing AndAlso wsDrawing.DrawingsPart.ImageParts IsNot Nothing Then
            ' Only the first image part is read, and its resolution and measured digit width serve
            ' for every anchor on the sheet.
            Dim imagePart As ImagePart = wsDrawing.DrawingsPart.ImageParts.FirstOrDefault()
            If imagePart IsNot Nothing Then
                ' Both the stream and the bitmap are disposed when the block ends.
                Using imgStream = imagePart.GetStream(), imageBitmap As New Bitmap(imgStream)
                    verticalResolution = imageBitmap.VerticalResolution
                    Using imageGraphics As Graphics = Graphics.FromImage(imageBitmap)
                        ' The maximum digit width is measured with a Graphics made from that
                        ' bitmap and is used in every width-to-pixel conversion below.
                        maxDigitWidth = GetMaxDigitWidth(wsPart, imageGraphics)
                    End Using
                End Using
            End If
        End If

        'calculate the range of the destination
        destEndRowIndex = destBeginRowIndex + sourceEndRowIndex - sourceBeginRowIndex

        Dim fromRow, toRow As UInteger
        fromRow = 0UI
        toRow = 0UI
        Dim fromRowOffset As Long, toRowOffset As Long
        fromRowOffset = 0L
        toRowOffset = 0L
        Dim fromColumn As UInteger, toColumn As UInteger
        fromColumn = 0UI
        toColumn = 0UI
        Dim rawToColumn As UInteger
        Dim fromColumnOffset As Long, toColumnOffset As Long, newWidthInEmu As Long
        fromColumnOffset = 0L
        toColumnOffset = 0L
        newWidthInEmu = 0L
        Dim editAs As Xdr.EditAsValues
        For Each cellAnchor In wsDrawing.Descendants(Of Xdr.TwoCellAnchor)().ToArray
            'get the rowIndex and columnIndex by the image cell
            fromRow = CUInt(Integer.Parse(cellAnchor.FromMarker.RowId.Text) + 1)
            toRow = CUInt(Integer.Parse(cellAnchor.ToMarker.RowId.Text) + 1)
            fromRowOffset = Long.Parse(cellAnchor.FromMarker.RowOffset.Text)
            toRowOffset = Long.Parse(cellAnchor.ToMarker.RowOffset.Text)

            fromColumn = CUInt(Integer.Parse(cellAnchor.FromMarker.ColumnId.Text) + 1)
            toColumn = CUInt(Integer.Parse(cellAnchor.ToMarker.ColumnId.Text) + 1)
            fromColumnOffset = Long.Parse(cellAnchor.FromMarker.ColumnOffset.Text)
            toColumnOffset = Long.Parse(cellAnchor.ToMarker.ColumnOffset.Text)

            ' The raw end column is kept for width sums before the zero-offset adjustment below
            ' lowers toColumn.
            rawToColumn = toColumn
            If toRowOffset = 0 Then toRow -= 1
            If toColumnOffset = 0 Then toColumn -= 1
            ' Anchors covering no whole cell are skipped, as in the row routine.
            If fromRow > toRow Or fromColumn > toColumn Then Continue For
            ' Only pictures whose covered rows fit inside the destination rows are handled.
            ' destEndRowIndex equals XLMaxRowNumber when whole columns are inserted.
            If (destBeginRowIndex <= fromRow And toRow <= destEndRowIndex) = False Then Continue For

            If cellAnchor.EditAs Is Nothing Then
                editAs = Xdr.EditAsValues.TwoCell
            Else
                editAs = cellAnchor.EditAs.Value
            End If

            Select Case editAs
                '内容不会改变大小
                Case Xdr.EditAsValues.Absolute
                    '只处理插入行将列的左侧包含在里面的图片的移动
                    If destEndRowIndex <> XLMaxRowNumber Then Exit Select

                    '只处理目标列在图片起始列的左侧或相等的图片, 只处理横向方向的移动
                    If destBeginColumnIndex <= fromColumn Then    '图片完全在目标列的右侧, 让其右移
                        ' Column widths are in character units, so they become pixels by
                        ' Truncate((256 * width + Truncate(128 / maxDigitWidth)) / 256 *
                        ' maxDigitWidth) before PixelsToEmu. With width 10 and maxDigitWidth 7:
                        ' (2560 + 18) / 256 * 7 = 70.49, giving 70 px.
                        newWidthInEmu = PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, fromColumn + sourceColumnCount * count, rawToColumn - 1 + sourceColumnCount * count) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution) + toColumnOffset - fromColumnOffset
                        ' The widths of columns destBeginColumnIndex..fromColumn - 1 become the
                        ' start offset. Together with the anchor offset, the picture is re-based
                        ' on the destination column.
                        Dim startOffset As Long = PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, destBeginColumnIndex, fromColumn - 1) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution)
                        SetImageColumnPosition(wsPart, cellAnchor, newWidthInEmu, destBeginColumnIndex, startOffset + fromColumnOffset, verticalResolution, maxDigitWidth, 0UI, 0UI)
                    ElseIf fromColumn < destBeginColumnIndex And destBeginColumnIndex <= toColumn Then  '图片起始列在目标第一列左侧，结尾列行号大于等于目标左侧, 让其在此目标列向右移动一个目标列宽度
                        ' Columns left of the insertion point are added to the picture's remaining
                        ' columns measured after the inserted block, and the total is converted to
                        ' pixels once. With fromColumn 2, destBeginColumnIndex 4, rawToColumn 6
                        ' and three inserted columns, this sums columns 2..3 and 7..8.
                        Dim destWidth As Double = GetColumnsWidth(wsPart, fromColumn, destBeginColumnIndex - 1) + GetColumnsWidth(wsPart, destBeginColumnIndex + sourceColumnCount * count, destBeginColumnIndex + sourceColumnCount * count + rawToColumn - destBeginColumnIndex - 1)
                        newWidthInEmu = PixelsToEmu(CInt(System.Math.Truncate((256 * destWidth + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution) + toColumnOffset - fromColumnOffset
                        '设置开始位置
                        SetImageColumnPosition(wsPart, cellAnchor, newWidthInEmu, fromColumn, fromColumnOffset, verticalResolution, maxDigitWidth, 0UI, 0UI)
                    End If
                Case Xdr.EditAsValues.OneCell '内容大小会改变
                    ' OneCell pictures at or right of the insertion point move right by n columns,
                    ' and their width is recomputed.
                    If destBeginColumnIndex <= fromColumn Then     '图片完全在目标列的右侧, 让其右移
                        If destEndRowIndex = XLMaxRowNumber Then
                            newWidthInEmu = PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, fromColumn + sourceColumnCount * count, rawToColumn - 1 + sourceColumnCount * count) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution) + toColumnOffset - fromColumnOffset
                            '设置开始位置
                            SetImageColumnPosition(wsPart, cellAnchor, newWidthInEmu, fromColumn + sourceColumnCount * count, fromColumnOffset, verticalResolution, maxDigitWidth, 0UI, 0UI)

                        Else
                            ' On a partial-height insert the width is measured on the current
                            ' columns while the start column moves right.
                            newWidthInEmu = PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, fromColumn, rawToColumn - 1) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution) + toColumnOffset - fromColumnOffset
                            '设置开始位置
                            SetImageColumnPosition(wsPart, cellAnchor, newWidthInEmu, fromColumn + sourceColumnCount * count, fromColumnOffset, verticalResolution, maxDigitWidth, 0UI, 0UI)

                        End If
                    ElseIf fromColumn < destBeginColumnIndex And destBeginColumnIndex <= toColumn Then  '图片起始列在目标第一列左侧，截止列大于等于目标第一列, 让其在此目标列向右移动一个目标列宽度
                        ' A cut-through OneCell picture is only stretched when whole columns are
                        ' inserted.
                        If destEndRowIndex = XLMaxRowNumber Then
                            Dim destWidth As Double = GetColumnsWidth(wsPart, fromColumn, destBeginColumnIndex - 1) + GetColumnsWidth(wsPart, destBeginColumnIndex + sourceColumnCount * count, destBeginColumnIndex + sourceColumnCount * count + rawToColumn - destBeginColumnIndex - 1)
                            newWidthInEmu = PixelsToEmu(CInt(System.Math.Truncate((256 * destWidth + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution) + toColumnOffset - fromColumnOffset
                            '设置开始位置
                            SetImageColumnPosition(wsPart, cellAnchor, newWidthInEmu, fromColumn, fromColumnOffset, verticalResolution, maxDigitWidth, 0UI, 0UI)

                        End If
                    End If
                Case Xdr.EditAsValues.TwoCell '内容大小会改变, 且位置不跟随单元格位置发生变化
                    If destEndRowIndex = XLMaxRowNumber Then '目标为整列
                        ' TwoCell anchors are edited as text on 0-based ids, so adding n shifts
                        ' both markers without conversion.
                        If destBeginColumnIndex <= fromColumn Then     '图片完全在目标列的右侧, 让其右移 
                            '设置开始位置
                            cellAnchor.FromMarker.ColumnId.Text = (CInt(cellAnchor.FromMarker.ColumnId.Text) + sourceColumnCount * count).ToString()
                            '设置结束位置
                            cellAnchor.ToMarker.ColumnId.Text = (CInt(cellAnchor.ToMarker.ColumnId.Text) + sourceColumnCount * count).ToString()
                        ElseIf fromColumn < destBeginColumnIndex And destBeginColumnIndex <= toColumn Then  '图片起始列在目标第一列左侧，截止列大于等于目标第一列, 向右扩大一定尺寸
                            '设置结束位置
                            cellAnchor.ToMarker.ColumnId.Text = (CInt(cellAnchor.ToMarker.ColumnId.Text) + sourceColumnCount * count).ToString()
                        End If
                    End If
            End Select

            ' Only pictures whose covered columns lie inside the source columns are cloned.
            If sourceBeginColumnIndex <= fromColumn And toColumn <= sourceEndColumnIndex Then
                If copy Then
                    For copyIndex As Integer = 0 To count - 1
                        ' For copy k, the start column is fromColumn + (destBeginColumnIndex -
                        ' sourceBeginColumnIndex) + sourceColumnCount * k. The end column is
                        ' computed the same way from rawToColumn.
                        Dim newCellAnchor As Xdr.TwoCellAnchor = CType(cellAnchor.Clone(), Xdr.TwoCellAnchor)
                        '设置结束位置
                        Dim newFromColumn As UInteger = fromColumn + destBeginColumnIndex - sourceBeginColumnIndex + sourceColumnCount * copyIndex
                        Dim newToColumn As UInteger = rawToColumn + destBeginColumnIndex - sourceBeginColumnIndex + sourceColumnCount * copyIndex

                        ' On partial-height inserts, an offset that is no smaller than the
                        ' destination column's pixel width is carried into the next column.
                        If destEndRowIndex < XLMaxRowNumber Then
                            '判断如果开始偏移大于起始列尺寸，开始列+1，转移距离到下一列
                            If fromColumnOffset >= PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, newFromColumn, newFromColumn) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution) Then
                                ' The start moves one column right and its offset restarts at the
                                ' left edge.
                                newFromColumn += 1
                                newCellAnchor.FromMarker.ColumnOffset.Text = "0"
                            End If
                            '判断如果结束偏移大于起始列尺寸，结束列+1，转移距离到下一列
                            If toColumnOffset >= PixelsToEmu(CInt(System.Math.Truncate((256 * GetColumnsWidth(wsPart, newToColumn, newToColumn) + System.Math.Truncate(128 / maxDigitWidth)) / 256 * maxDigitWidth)), verticalResolution) Then
                                ' The same carry is applied to the end column.
                                newToColumn += 1
                                newCellAnchor.ToMarker.ColumnOffset.Text = "0"
                            End If
                        End If
                        ' Clones with a start after their end are dropped, and the rest are
                        ' written back as 0-based ids.
                        If newFromColumn <= newToColumn Then
                            newCellAnchor.FromMarker.ColumnId.Text = (newFromColumn - 1).ToString()
                            newCellAnchor.ToMarker.ColumnId.Text = (newToColumn - 1).ToString()
                            wsDrawing.Append(newCellAnchor)
                        End If
                    Next
                End If
            End If
        Next
    End Sub
#End Region
#Region "行与列内容的删除"
    ''' <summary>
    ''' 移除指定行范围内的手动分页符，并上移其后的分页符
    ''' </summary>
    Private Sub UpdateRowBreaksWhenDeleteRows(ByRef wsPart As WorksheetPart,
                                                  ByVal beginRowIndex As UInteger,
                                                  ByVal endRowIndex As UInteger)
        ' Manual row breaks live in a single RowBreaks element, and without one there is nothing
        ' to update.
        Dim rowBreaks = wsPart.Worksheet.GetFirstChild(Of RowBreaks)()
        If rowBreaks Is Nothing Then Exit Sub

        ' Breaks inside the deleted rows are removed. ToArray is needed because removing elements
        ' while enumerating Descendants would change the sequence.
        For Each break In rowBreaks.Descendants(Of [Break])().Where(Function(a) a.Id.Value >= beginRowIndex And a.Id.Value <= endRowIndex).ToArray
            break.Remove()
            ' Both the manual count and the total count drop by one per removed break.
            rowBreaks.ManualBreakCount.Value -= 1
            rowBreaks.Count.Value -= 1
        Next
        ' Breaks below the deleted block move up by its height. Deleting rows 5..7 turns a break
        ' at 10 into 7.
        For Each break In rowBreaks.Descendants(Of [Break])().Where(Function(a) a.Id.Value > endRowIndex).ToArray
            break.Id.Value -= endRowIndex - beginRowIndex + 1
        Next
        ' An empty RowBreaks element is removed from the worksheet.
        If rowBreaks.Count.Value <= 0 Then
            rowBreaks.Remove()
        End If

    End Sub
#End Region
End Module
