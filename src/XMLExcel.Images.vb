' Builds spreadsheet pictures and sheet protection with the Open XML SDK. XLInsertImage copies an
' image file into an image part under the worksheet's drawings part, creating that part and the
' worksheet's drawing reference on first use, then describes the picture in a two-cell anchor. The
' anchor's cells come either from the merged range around the target cell or from walking row
' heights and, through SetImageColumnPosition, column widths measured with the Normal style's
' digit width. The image's pixel size and DPI are read back from the stored part with
' System.Drawing to size the picture. XLProtectAllWorksheets adds or updates sheet protection on
' each worksheet with a legacy 16-bit password hash.
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Drawing = DocumentFormat.OpenXml.Drawing
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports System.Drawing.Drawing2D

Partial Module XMLExcel

    ''' <summary>
    ''' Adds the image file as a new picture on the worksheet, with its top-left at the given
    ''' 1-based row and column. anchorType picks how the picture follows cell edits, and isStretch
    ''' makes it fill the merged range holding the cell. Width and height are in points, where zero
    ''' or less means take the size from the image. Files with an unlisted extension are ignored
    ''' without error.
    ''' </summary>
    Friend Sub XLInsertImage(wsPart As WorksheetPart, rowIndex As UInt32, columnIndex As UInt32,
        imageFileName As String, anchorType As Short,
        Optional isStretch As Boolean = False,
        Optional width As Single = -1,
        Optional height As Single = -1)

        Dim imageExt As String
        ' The extension is everything after the last dot, lower-cased, so "Logo.PNG" gives "png";
        ' a name with no dot yields the whole lower-cased name.
        imageExt = imageFileName.Substring(imageFileName.LastIndexOf("."c) + 1).ToLower

        Dim imgType As ImagePartType

        Select Case imageExt
            Case "bmp" : imgType = ImagePartType.Bmp
            Case "emf" : imgType = ImagePartType.Emf
            Case "gif" : imgType = ImagePartType.Gif
            Case "ico" : imgType = ImagePartType.Icon
            Case "jpg", "jpeg" : imgType = ImagePartType.Jpeg
            Case "pcx" : imgType = ImagePartType.Pcx
            Case "png" : imgType = ImagePartType.Png
            Case "tif", "tiff" : imgType = ImagePartType.Tiff
            Case "wmf" : imgType = ImagePartType.Wmf
            Case Else : Return
        End Select

        Dim drawingsPart As DrawingsPart
        Dim imagePart As ImagePart
        Dim worksheetDrawing As Xdr.WorksheetDrawing
        ' The first image on a sheet creates the drawings part and its empty WorksheetDrawing
        ' root. The image part inside the new drawings part reuses the relationship id string that
        ' the worksheet holds for the drawings part, which works because relationship ids are
        ' scoped to their source part.
        If wsPart.DrawingsPart Is Nothing Then
            drawingsPart = wsPart.AddNewPart(Of DrawingsPart)()
            imagePart = drawingsPart.AddImagePart(imgType, wsPart.GetIdOfPart(drawingsPart))

            worksheetDrawing = New Xdr.WorksheetDrawing
            drawingsPart.WorksheetDrawing = worksheetDrawing
        Else
            drawingsPart = wsPart.DrawingsPart
            imagePart = drawingsPart.AddImagePart(imgType)
            drawingsPart.CreateRelationshipToPart(imagePart)
            worksheetDrawing = drawingsPart.WorksheetDrawing
        End If
        'write image part
        Using inStream As FileStream = New FileStream(imageFileName, FileMode.Open, FileAccess.Read)
            ' The file bytes are copied into the package here, and the part is read back below
            ' with GetStream to measure the bitmap.
            imagePart.FeedData(inStream)
        End Using

        Dim imageCount As Integer
        ' The count is taken after the new part was added, so the first image on a sheet gives 2,
        ' an Id of 1026 and the name "Picture 2".
        imageCount = drawingsPart.ImageParts.Count + 1

        ' The worksheet's drawing element, which links the sheet to its drawings part, is written
        ' only once, and later images share it.
        If wsPart.Worksheet.GetFirstChild(Of DocumentFormat.OpenXml.Spreadsheet.Drawing)() Is Nothing Then 'first image?
            Dim drawing As New DocumentFormat.OpenXml.Spreadsheet.Drawing
            ' If none of the listed later elements exist, FirstOrDefault gives Nothing and
            ' InsertBefore then appends the drawing at the end of the worksheet.
            drawing.Id = wsPart.GetIdOfPart(drawingsPart)
            ' The drawing goes in front of the elements the schema puts after it, such as tableParts.
            wsPart.Worksheet.InsertBefore(drawing, wsPart.Worksheet.Elements(Of OpenXmlElement)().FirstOrDefault(Function(e) TypeOf e Is LegacyDrawing OrElse TypeOf e Is LegacyDrawingHeaderFooter OrElse TypeOf e Is Picture OrElse TypeOf e Is OleObjects OrElse TypeOf e Is Controls OrElse TypeOf e Is WebPublishItems OrElse TypeOf e Is TableParts OrElse TypeOf e Is WorksheetExtensionList))
        End If

        Dim twoCellAnchor As Xdr.TwoCellAnchor
        twoCellAnchor = New Xdr.TwoCellAnchor
        ' anchorType 2 keeps the picture fixed when cells move or resize, 1 moves it with its
        ' top-left cell without resizing, and any other value moves and resizes it with the cells.
        Select Case anchorType
            Case 2
                twoCellAnchor.EditAs = Xdr.EditAsValues.Absolute
            Case 1
                twoCellAnchor.EditAs = Xdr.EditAsValues.OneCell
            Case Else
                twoCellAnchor.EditAs = Xdr.EditAsValues.TwoCell

        End Select

        Dim nonVisualPictureProps As Xdr.NonVisualPictureProperties
        nonVisualPictureProps = New Xdr.NonVisualPictureProperties
        nonVisualPictureProps.NonVisualDrawingProperties = New Xdr.NonVisualDrawingProperties
        nonVisualPictureProps.NonVisualPictureDrawingProperties =
           New Xdr.NonVisualPictureDrawingProperties

        nonVisualPictureProps.NonVisualDrawingProperties.Id =
            New UInt32Value(CUInt(imageCount + 1024))
        nonVisualPictureProps.NonVisualDrawingProperties.Name =
            "Picture " & imageCount.ToString
        nonVisualPictureProps.NonVisualDrawingProperties.Description =
            My.Computer.FileSystem.GetName(imageFileName)

        ' The aspect-ratio lock keeps interactive resizing of the picture proportional.
        nonVisualPictureProps.NonVisualPictureDrawingProperties.PictureLocks =
            New Drawing.PictureLocks
        nonVisualPictureProps.NonVisualPictureDrawingProperties.PictureLocks.NoChangeAspect = True
        nonVisualPictureProps.NonVisualPictureDrawingProperties.PictureLocks.NoChangeArrowheads = True

        Dim blipFill As New Xdr.BlipFill
        blipFill.Blip = New Drawing.Blip
        ' Embed ties the picture to the image part through the drawings part's relationship id for
        ' it.
        blipFill.Blip.Embed = drawingsPart.GetIdOfPart(imagePart)
        blipFill.Blip.CompressionState = Drawing.BlipCompressionValues.Print

        ' An empty source rectangle uses the whole image, and the stretch fill scales it to the
        ' frame set by the extents.
        blipFill.SourceRectangle = New Drawing.SourceRectangle
        Dim stretch = New Drawing.Stretch
        stretch.FillRectangle = New Drawing.FillRectangle
        blipFill.Append(stretch)

        Dim shapeProperties As New Xdr.ShapeProperties
        shapeProperties.BlackWhiteMode = Drawing.BlackWhiteModeValues.Auto
        shapeProperties.Transform2D = New Drawing.Transform2D
        shapeProperties.Transform2D.Offset = New Drawing.Offset
        shapeProperties.Transform2D.Offset.X = 0
        shapeProperties.Transform2D.Offset.Y = 0

        shapeProperties.Transform2D.Extents = New Drawing.Extents
        ' The stored image is decoded to get its pixel size and DPI. The stream and bitmap stay
        ' open until the end of the method because the bitmap also serves as the Graphics surface
        ' for measuring the digit width.
        Dim imageStream As Stream = imagePart.GetStream()
        Dim bmpImage As Bitmap = New Bitmap(imageStream)
        ' With no size, the picture uses the image's pixels at its own DPI. With one size, the
        ' aspect ratio is kept: a 200x100 pixel image given only a height gets Cx = Cy × 200/100 =
        ' 2 × Cy. With both sizes, they are used as given, which can distort the picture.
        If height <= 0 And width <= 0 Then
            shapeProperties.Transform2D.Extents.Cx = PixelsToEmu(bmpImage.Width, bmpImage.HorizontalResolution)
            shapeProperties.Transform2D.Extents.Cy = PixelsToEmu(bmpImage.Height, bmpImage.VerticalResolution)
        ElseIf height > 0 And width <= 0 Then
            shapeProperties.Transform2D.Extents.Cy = PointsToEmu(height)
            shapeProperties.Transform2D.Extents.Cx =
                (shapeProperties.Transform2D.Extents.Cy.Value * (CSng(bmpImage.Width) / bmpImage.Height))
        ElseIf width > 0 And height <= 0 Then
            shapeProperties.Transform2D.Extents.Cx = PointsToEmu(width)
            shapeProperties.Transform2D.Extents.Cy =
             (shapeProperties.Transform2D.Extents.Cx.Value * (CSng(bmpImage.Height) / bmpImage.Width))
        Else
            shapeProperties.Transform2D.Extents.Cx = PointsToEmu(width)
            shapeProperties.Transform2D.Extents.Cy = PointsToEmu(height)
        End If

        Dim prstGeom As Drawing.PresetGeometry
        prstGeom = New Drawing.PresetGeometry
        prstGeom.Preset = Drawing.ShapeTypeValues.Rectangle
        prstGeom.AdjustValueList = New Drawing.AdjustValueList

        shapeProperties.Append(prstGeom)
        shapeProperties.Append(New Drawing.NoFill)

        Dim pic As New Xdr.Picture
        pic.NonVisualPictureProperties = nonVisualPictureProps
        pic.BlipFill = blipFill
        pic.ShapeProperties = shapeProperties

        Dim fromMarker = New Xdr.FromMarker()
        fromMarker.ColumnId = New Xdr.ColumnId()
        fromMarker.ColumnOffset = New Xdr.ColumnOffset()
        fromMarker.RowId = New Xdr.RowId()
        fromMarker.RowOffset = New Xdr.RowOffset()

        Dim toMarker = New Xdr.ToMarker()
        toMarker.ColumnId = New Xdr.ColumnId()
        toMarker.ColumnOffset = New Xdr.ColumnOffset()
        toMarker.RowId = New Xdr.RowId()
        toMarker.RowOffset = New Xdr.RowOffset()

        twoCellAnchor.FromMarker = fromMarker
        twoCellAnchor.ToMarker = toMarker

        ' Stretch mode spans the merged range around the cell, or just the cell when it is not
        ' merged. Markers are zero-based, so the from marker subtracts 1. The to marker uses the
        ' 1-based end index unchanged, which is the zero-based index of the next column and row at
        ' offset 0, the far edges of the end cell. For B2:C3 this gives from (1,1) to (3,3).
        If isStretch Then
            Dim mergeRange As RangeStruct
            mergeRange = GetMergeCellRange(wsPart, rowIndex, columnIndex)
            fromMarker.ColumnId.Text = (mergeRange.BeginCell.ColumnIndex - 1).ToString
            fromMarker.ColumnOffset.Text = "0"
            fromMarker.RowId.Text = (mergeRange.BeginCell.RowIndex - 1).ToString
            fromMarker.RowOffset.Text = "0"

            toMarker.ColumnId.Text = mergeRange.EndCell.ColumnIndex.ToString
            toMarker.ColumnOffset.Text = "0"
            toMarker.RowId.Text = mergeRange.EndCell.RowIndex.ToString
            toMarker.RowOffset.Text = "0"

        Else

            ' Otherwise the rows the picture covers are found by adding row heights from rowIndex
            ' downward until the picture height fits, with no starting offset and no skipped rows.
            SetImageRowPosition(wsPart, twoCellAnchor,
            shapeProperties.Transform2D.Extents.Cy, rowIndex, 0, 0, 0)

            ' The Normal font's digit width, measured on the image's own Graphics, is passed with
            ' the image's horizontal DPI to SetImageColumnPosition, which sets the horizontal
            ' parts of both markers.
            Dim graph As Graphics
            graph = Graphics.FromImage(bmpImage)
            Dim maxDigitWidth As Single
            maxDigitWidth = GetMaxDigitWidth(wsPart, graph)
            SetImageColumnPosition(wsPart, twoCellAnchor, shapeProperties.Transform2D.Extents.Cx,
                            columnIndex, 0, bmpImage.HorizontalResolution, maxDigitWidth, 0, 0)
            graph.Dispose()
        End If

        Dim clientData As Xdr.ClientData
        clientData = New Xdr.ClientData()

        ' The schema orders the anchor's children as from, to, picture, client data. The markers
        ' were already set as properties, and the picture and the empty client data are appended
        ' after them.
        twoCellAnchor.Append(pic)
        twoCellAnchor.Append(clientData)
        worksheetDrawing.Append(twoCellAnchor)

        ' The bitmap is disposed before its source stream because it reads from that stream for
        ' its whole lifetime.
        bmpImage.Dispose()
        imageStream.Dispose()

    End Sub

    ''' <summary>
    ''' Computes the legacy sheet-protection password hash as uppercase hex without leading zeros.
    ''' Characters are processed from last to first: each step rotates the 15-bit value left by one,
    ''' moving bit 14 into bit 0, then XORs the character's ANSI code. One more rotation follows,
    ''' then XORs with a fixed constant and the length. For "A" (65): the loop gives 0x41, the
    ''' rotation 0x82, XOR 0xCE4B gives 0xCEC9, and XOR 1 gives "CEC8". An empty password returns
    ''' "0".
    ''' </summary>
    Private Function GetSheetPassword(password As String) As String
        Dim hash As Integer = 0
        Dim charCount As Integer = password.Length

        If charCount = 0 Then Return hash.ToString("X")

        For i As Integer = charCount - 1 To 0 Step -1
            hash = ((hash >> 14) And &H1) Or ((hash << 1) And &H7FFF)
            hash = hash Xor Asc(password.Substring(i, 1))
        Next

        hash = ((hash >> 14) And &H1) Or ((hash << 1) And &H7FFF)
        hash = hash Xor &HCE4B
        hash = hash Xor charCount

        Return hash.ToString("X")
    End Function
    ''' <summary>
    ''' Turns on sheet, object and scenario protection with the hashed password for each worksheet
    ''' in the workbook. An existing sheetProtection element is reused, so its other settings are
    ''' kept.
    ''' </summary>
    Friend Sub XLProtectAllWorksheets(document As SpreadsheetDocument, passWord As String)
        Dim sheetProtection As SheetProtection

        For Each wsPart As Packaging.WorksheetPart In document.WorkbookPart.WorksheetParts
            sheetProtection = wsPart.Worksheet.GetFirstChild(Of SheetProtection)()
            If sheetProtection Is Nothing Then
                sheetProtection = New SheetProtection()

                ' The schema places sheetProtection directly after sheetCalcPr when it is present,
                ' otherwise after sheetData. Each worksheet must contain sheetData, since First
                ' throws when there is none.
                Dim precedingElement As OpenXmlElement
                If wsPart.Worksheet.Elements(Of SheetCalculationProperties).Count > 0 Then
                    precedingElement = wsPart.Worksheet.Elements(Of SheetCalculationProperties).First
                Else
                    precedingElement = wsPart.Worksheet.Elements(Of SheetData).First
                End If
                wsPart.Worksheet.InsertAfter(Of SheetProtection)(sheetProtection, precedingElement)
            End If

            sheetProtection.Sheet = True
            sheetProtection.Objects = True
            sheetProtection.Scenarios = True

            sheetProtection.Password = GetSheetPassword(passWord)

        Next

    End Sub

    ''' <summary>
    ''' Returns the first merged range whose rows and columns both contain the given cell, comparing
    ''' against the 1-based indices parsed by XLGetRange. With no match, or no mergeCells element,
    ''' it returns a one-cell range at the given cell with an empty sheet name; cell (5,2) outside
    ''' all merges gives begin and end (5,2).
    ''' </summary>
    Private Function GetMergeCellRange(wsPart As WorksheetPart, rowIndex As UInt32,
                                          columnIndex As UInt32) As RangeStruct

        Dim mergeCells As MergeCells

        Dim mergeCell As MergeCell
        Dim range As RangeStruct

        If Not (wsPart.Worksheet.GetFirstChild(Of MergeCells)) Is Nothing Then
            mergeCells = wsPart.Worksheet.GetFirstChild(Of MergeCells)()
            For Each mergeCell In mergeCells.Elements(Of MergeCell).ToArray

                range = XLGetRange(mergeCell.Reference.Value)

                If range.BeginCell.RowIndex <= rowIndex And range.EndCell.RowIndex >= rowIndex And
                    range.BeginCell.ColumnIndex <= columnIndex And range.EndCell.ColumnIndex >= columnIndex Then
                    Return range
                End If
            Next
        End If

        range.BeginCell.RowIndex = rowIndex
        range.BeginCell.ColumnIndex = columnIndex

        range.EndCell.RowIndex = rowIndex
        range.EndCell.ColumnIndex = columnIndex
        range.SheetName = ""
        Return range
    End Function

    ''' <summary>
    ''' Sets the row parts of both anchor markers by walking rows from rowIndex and summing their
    ''' heights in EMUs until they cover heightInEMU plus rowOffset. A row uses its own height when
    ''' set, else the sheet default, or 15 points when there is no sheetFormatPr. Rows from
    ''' removalBeginRowIndex to removalEndRowIndex add no height. With every row at default height
    ''' H, start row 3, offset 0 and a 2.5H picture: totals run H, 2H, 3H, so from is row id 2 at
    ''' offset 0 and to is row id 4 at offset 0.5H.
    ''' </summary>
    Private Sub SetImageRowPosition(wsPart As WorksheetPart, ByRef twoCellAnchor As Xdr.TwoCellAnchor,
                                   heightInEMU As Long, rowIndex As UInt32, rowOffset As Long,
                                    Optional removalBeginRowIndex As Integer = 0,
                                    Optional removalEndRowIndex As Integer = 0)

        Dim curRowIndex As UInt32

        Dim sheetFormatProperties As SheetFormatProperties

        sheetFormatProperties = wsPart.Worksheet.Elements(Of SheetFormatProperties).FirstOrDefault()
        Dim defaultRowHeight As Double
        If sheetFormatProperties Is Nothing Then
            defaultRowHeight = 15
        Else
            defaultRowHeight = sheetFormatProperties.DefaultRowHeight.Value
        End If

        curRowIndex = rowIndex - 1
        Dim allRowsHeightInEMU As Long
        allRowsHeightInEMU = 0
        Dim rowHeightInEMU As Long
        rowHeightInEMU = 0
        Dim startRowIndex As UInt32 = 0
        Dim newRowOffset As Long = rowOffset

        ' The body runs at least once, so even a zero height covers one row. Continue Do jumps to
        ' the loop condition, leaving the running totals unchanged for skipped rows.
        Do
            curRowIndex = curRowIndex + 1
            If curRowIndex >= removalBeginRowIndex And
                curRowIndex <= removalEndRowIndex Then Continue Do

            Dim row As Row = wsPart.Worksheet.Descendants(Of Row)().Where(Function(r) r.RowIndex.Value = curRowIndex).FirstOrDefault
            If row IsNot Nothing AndAlso row.Height IsNot Nothing Then
                rowHeightInEMU = PointsToEmu(row.Height.Value)
            Else
                rowHeightInEMU = PointsToEmu(defaultRowHeight)
            End If

            allRowsHeightInEMU += rowHeightInEMU

            ' startRowIndex holds the first row whose running total reaches rowOffset. Rows
            ' passed before it are subtracted from newRowOffset, so the offset stays inside that
            ' row.
            If startRowIndex <= 0 Then
                If allRowsHeightInEMU >= rowOffset Then
                    startRowIndex = curRowIndex
                Else
                    newRowOffset -= rowHeightInEMU
                End If
            End If

        Loop While allRowsHeightInEMU < (heightInEMU + rowOffset)

        ' The 1-based row numbers drop by one for the zero-based markers. The end offset is how
        ' far the picture reaches into the last row: the total height needed minus the height of
        ' the rows before that row.
        twoCellAnchor.FromMarker.RowId.Text = (startRowIndex - 1).ToString
        twoCellAnchor.FromMarker.RowOffset.Text = newRowOffset.ToString

        twoCellAnchor.ToMarker.RowId.Text = (curRowIndex - 1).ToString
        twoCellAnchor.ToMarker.RowOffset.Text = (heightInEMU + rowOffset -
                                         (allRowsHeightInEMU - rowHeightInEMU)).ToString

    End Sub

    ''' <summary>
    ''' Finds the font of the workbook's Normal cell style. It takes the style with builtinId 0 or
    ''' named Normal, then the first cell format whose FormatId equals that style's FormatId, then
    ''' the font at that format's FontId index. Returns Nothing when any step finds nothing or the
    ''' index is past the end of the font list.
    ''' </summary>
    Private Function GetNormalFont(stylesPart As WorkbookStylesPart) As Font
        Dim normalStyle As CellStyle

        normalStyle = stylesPart.Stylesheet.CellStyles.Elements(Of CellStyle)() _
          .Where(Function(cs) (cs.BuiltinId IsNot Nothing AndAlso cs.BuiltinId.Value = 0UI) OrElse cs.Name = StringValue.FromString("Normal")).FirstOrDefault

        If normalStyle IsNot Nothing Then
            Dim normalFormatId As UInt32
            normalFormatId = normalStyle.FormatId.Value

            Dim cellFormat As CellFormat
            cellFormat = stylesPart.Stylesheet.CellFormats.Elements(Of CellFormat)() _
                .Where(Function(cf) cf.FormatId.Value = normalFormatId).FirstOrDefault

            If cellFormat IsNot Nothing Then
                Dim fontId As UInt32
                fontId = cellFormat.FontId.Value

                Dim fonts() As Font
                fonts = stylesPart.Stylesheet.Fonts.Elements(Of Font).ToArray
                If fonts.Count > fontId Then
                    Return fonts(fontId)
                End If
            End If

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Measures the width of "0" in the Normal font, or in Calibri 11 points when no Normal font is
    ''' found, using the worksheet part's first parent as the workbook part. GenericTypographic
    ''' leaves out the padding MeasureString normally adds. CInt rounds the width to a whole number,
    ''' so the returned Single holds an integer in the Graphics' units, which here follow the
    ''' image's resolution.
    ''' </summary>
    Private Function GetMaxDigitWidth(ByVal wsPart As WorksheetPart, graph As Graphics) As Single
        Dim font As System.Drawing.Font
        Dim fontFamilyName As String
        Dim fontSize As Single
        Dim normalFont As Font = GetNormalFont(CType(wsPart.GetParentParts.First, WorkbookPart).WorkbookStylesPart)
        If normalFont IsNot Nothing Then
            fontFamilyName = normalFont.FontName.Val.Value
            fontSize = normalFont.FontSize.Val.Value
        Else
            fontFamilyName = "Calibri"
            fontSize = 11
        End If

        font = New System.Drawing.Font(fontFamilyName, fontSize, GraphicsUnit.Point)

        Dim digitSize As SizeF
        digitSize = graph.MeasureString("0", font, Integer.MaxValue, StringFormat.GenericTypographic)
        font.Dispose()

        Return CInt(digitSize.Width)
    End Function

End Module
