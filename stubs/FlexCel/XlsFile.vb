' Stand-in for FlexCel.XlsAdapter.XlsFile of the FlexCel spreadsheet library, which no registry serves here. Only the
' members EvneTia's Excel.vb calls, done with ClosedXML: open an .xlsx, pick sheets by 1-based index or name, read
' sheet-local and workbook names, copy a block of rows down (formulas and formats, names grow), copy and insert sheets,
' set cell values, add, replace, move and delete images, and save.

Imports System.IO
Imports ClosedXML.Excel
Imports ClosedXML.Excel.Drawings
Imports Blip = DocumentFormat.OpenXml.Drawing.Blip
Imports DocumentFormat.OpenXml.Packaging
Imports FlexCel.Core

Namespace FlexCel.XlsAdapter

    Public Class XlsFile

        Private ReadOnly workbook As XLWorkbook
        Private ReadOnly allowOverwritingFiles As Boolean
        ' Images by sheet, in index order (index 1 first). A replaced image keeps its index.
        Private ReadOnly imagesBySheet As New Dictionary(Of IXLWorksheet, List(Of IXLPicture))

        Public Sub New(fileName As String, allowOverwritingFiles As Boolean)
            workbook = New XLWorkbook(fileName)
            Me.allowOverwritingFiles = allowOverwritingFiles
            ActiveSheet = 1
        End Sub

#Region "Sheets"
        ''' <summary>
        ''' 1-based index of the sheet the cell, name and image members work on.
        ''' </summary>
        Public Property ActiveSheet As Integer

        Public WriteOnly Property ActiveSheetByName As String
            Set(value As String)
                ActiveSheet = GetSheetIndex(value, True)
            End Set
        End Property

        Public Property SheetName As String
            Get
                Return Sheet.Name
            End Get
            Set(value As String)
                Sheet.Name = value
            End Set
        End Property

        Public WriteOnly Property PrintToFit As Boolean
            Set(value As Boolean)
                If value Then
                    Sheet.PageSetup.FitToPages(1, 1)
                Else
                    Sheet.PageSetup.AdjustTo(100)
                End If
            End Set
        End Property

        ''' <summary>
        ''' 1-based index of the sheet, matched without case. A missing sheet gives -1, or throws when
        ''' throwExceptionIfNotFound is True.
        ''' </summary>
        Public Function GetSheetIndex(sheetName As String, throwExceptionIfNotFound As Boolean) As Integer
            Dim found As IXLWorksheet = Nothing
            If workbook.Worksheets.TryGetWorksheet(sheetName, found) Then Return found.Position
            If throwExceptionIfNotFound Then Throw New ArgumentException("No sheet named " & sheetName, NameOf(sheetName))
            Return -1
        End Function

        ''' <summary>
        ''' Inserts sheetCount sheets at index destSheet: copies of sheet sourceSheet (with its cells, names and
        ''' images), or empty sheets when sourceSheet is 0.
        ''' </summary>
        Public Sub InsertAndCopySheets(sourceSheet As Integer, destSheet As Integer, sheetCount As Integer)
            Dim source = If(sourceSheet = 0, Nothing, workbook.Worksheet(sourceSheet))
            For i = 0 To sheetCount - 1
                Dim name = UniqueSheetName(If(source Is Nothing, "Sheet", source.Name))
                If source Is Nothing Then
                    workbook.Worksheets.Add(name, destSheet + i)
                Else
                    source.CopyTo(name, destSheet + i)
                End If
            Next
        End Sub

        Private Function UniqueSheetName(baseName As String) As String
            Dim n = 1
            Dim name As String
            Do
                n += 1
                name = Left(baseName, 31 - n.ToString().Length - 3) & " (" & n & ")"
            Loop While GetSheetIndex(name, False) <> -1
            Return name
        End Function

        Private ReadOnly Property Sheet As IXLWorksheet
            Get
                Return workbook.Worksheet(ActiveSheet)
            End Get
        End Property
#End Region

#Region "Cells and names"
        ''' <summary>
        ''' The name as defined on sheet sheetIndex, else the workbook name of that name when it points into that
        ''' sheet; Nothing when there is neither.
        ''' </summary>
        Public Function GetNamedRange(name As String, sheetIndex As Integer) As TXlsNamedRange
            Dim target = workbook.Worksheet(sheetIndex)
            Dim definedName As IXLDefinedName = Nothing
            If Not target.DefinedNames.TryGetValue(name, definedName) AndAlso
               Not workbook.DefinedNames.TryGetValue(name, definedName) Then Return Nothing
            Dim range = definedName.Ranges.FirstOrDefault()
            If range Is Nothing OrElse range.Worksheet IsNot target Then Return Nothing
            Return New TXlsNamedRange(range.RangeAddress.FirstAddress.RowNumber,
                                      range.RangeAddress.FirstAddress.ColumnNumber,
                                      range.RangeAddress.LastAddress.RowNumber)
        End Function

        ''' <summary>
        ''' Inserts destCount copies of sourceRange at (destRow, destCol), shifting the cells below down. Names and
        ''' formulas that span the insert point grow.
        ''' </summary>
        Public Sub InsertAndCopyRange(sourceRange As TXlsCellRange, destRow As Integer, destCol As Integer, destCount As Integer,
                                      insertMode As TFlxInsertMode)
            Dim source = Sheet.Range(sourceRange.Address).RangeAddress
            Dim rowCount = source.RowSpan
            Dim inserted = rowCount * destCount
            Sheet.Range(destRow, destCol, destRow + rowCount - 1, destCol + source.ColumnSpan - 1).InsertRowsAbove(inserted)
            ' The source moves down with the insert when it lies at or below it.
            Dim shift = If(source.FirstAddress.RowNumber >= destRow, inserted, 0)
            Dim copied = Sheet.Range(source.FirstAddress.RowNumber + shift, source.FirstAddress.ColumnNumber,
                                     source.LastAddress.RowNumber + shift, source.LastAddress.ColumnNumber)
            For i = 0 To destCount - 1
                copied.CopyTo(Sheet.Cell(destRow + i * rowCount, destCol))
            Next
        End Sub

        Public Sub SetCellValue(row As Integer, col As Integer, value As Object)
            Sheet.Cell(row, col).Value = XLCellValue.FromObject(value, Globalization.CultureInfo.InvariantCulture)
        End Sub
#End Region

#Region "Images"
        Public Sub AddImage(data As Byte(), imageType As TXlsImgType, imageProperties As TImageProperties)
            Dim picture = Sheet.AddPicture(New MemoryStream(data), XLPictureFormat.Png)
            Images.Add(picture)
            Place(picture, imageProperties.Anchor)
        End Sub

        ''' <summary>
        ''' Replaces the picture of image imageIndex (PNG or JPEG), keeping its place and index.
        ''' </summary>
        Public Sub SetImage(imageIndex As Integer, data As Byte())
            Dim old = Images(imageIndex - 1)
            Dim anchor = GetImageProperties(imageIndex).Anchor
            old.Delete()
            Dim picture = Sheet.AddPicture(New MemoryStream(data))
            Images(imageIndex - 1) = picture
            Place(picture, anchor)
        End Sub

        Public Function GetImageProperties(imageIndex As Integer) As TImageProperties
            Dim picture = Images(imageIndex - 1)
            Dim topLeft = picture.TopLeftCell.Address
            Dim topLeftOffset = picture.GetOffset(XLMarkerPosition.TopLeft)
            Dim bottomRight = picture.BottomRightCell.Address
            Dim bottomRightOffset = picture.GetOffset(XLMarkerPosition.BottomRight)
            Return New TImageProperties(New TClientAnchor(TFlxAnchorType.MoveAndResize,
                                                          topLeft.RowNumber, TClientAnchor.FromPixels(topLeftOffset.Y, RowHeightInPixels(topLeft.RowNumber)),
                                                          topLeft.ColumnNumber, TClientAnchor.FromPixels(topLeftOffset.X, ColumnWidthInPixels(topLeft.ColumnNumber)),
                                                          bottomRight.RowNumber, TClientAnchor.FromPixels(bottomRightOffset.Y, RowHeightInPixels(bottomRight.RowNumber)),
                                                          bottomRight.ColumnNumber, TClientAnchor.FromPixels(bottomRightOffset.X, ColumnWidthInPixels(bottomRight.ColumnNumber))), "")
        End Function

        Public Sub SetImageProperties(imageIndex As Integer, imageProperties As TImageProperties)
            Place(Images(imageIndex - 1), imageProperties.Anchor)
        End Sub

        Public Sub DeleteImage(imageIndex As Integer)
            Images(imageIndex - 1).Delete()
            Images.RemoveAt(imageIndex - 1)
        End Sub

        Private Sub Place(picture As IXLPicture, anchor As TClientAnchor)
            picture.Placement = XLPicturePlacement.MoveAndSize
            picture.MoveTo(Sheet.Cell(anchor.Row1, anchor.Col1),
                           TClientAnchor.ToPixels(anchor.Dx1, ColumnWidthInPixels(anchor.Col1)),
                           TClientAnchor.ToPixels(anchor.Dy1, RowHeightInPixels(anchor.Row1)),
                           Sheet.Cell(anchor.Row2, anchor.Col2),
                           TClientAnchor.ToPixels(anchor.Dx2, ColumnWidthInPixels(anchor.Col2)),
                           TClientAnchor.ToPixels(anchor.Dy2, RowHeightInPixels(anchor.Row2)))
        End Sub

        Private ReadOnly Property Images As List(Of IXLPicture)
            Get
                Dim list As List(Of IXLPicture) = Nothing
                If Not imagesBySheet.TryGetValue(Sheet, list) Then
                    list = Sheet.Pictures.ToList()
                    imagesBySheet.Add(Sheet, list)
                End If
                Return list
            End Get
        End Property

        ' Excel's rule for the default font: 7 pixels a character plus 5 of padding; 96 pixels an inch, 72 points.
        Friend Function ColumnWidthInPixels(col As Integer) As Double
            Return Math.Truncate(Sheet.Column(col).Width * 7 + 5)
        End Function

        Friend Function RowHeightInPixels(row As Integer) As Double
            Return Sheet.Row(row).Height * 96 / 72
        End Function
#End Region

        ''' <summary>
        ''' Saves as .xlsx. An existing file is overwritten only when the file was opened with allowOverwritingFiles.
        ''' </summary>
        Public Sub Save(fileName As String)
            If File.Exists(fileName) AndAlso Not allowOverwritingFiles Then Throw New IOException("The file already exists: " & fileName)
            workbook.SaveAs(fileName)
            ' ClosedXML deletes a deleted picture's image but leaves its anchor in a drawing it loaded from the template,
            ' which breaks the file: such anchors are dropped.
            Using document = SpreadsheetDocument.Open(fileName, True)
                For Each drawingPart In document.WorkbookPart.WorksheetParts.Select(Function(p) p.DrawingsPart).Where(Function(d) d IsNot Nothing)
                    Dim imageIds = drawingPart.Parts.Select(Function(p) p.RelationshipId).ToList()
                    For Each anchor In drawingPart.WorksheetDrawing.ChildElements.Where(
                        Function(e) e.Descendants(Of Blip)().Any(Function(b) Not imageIds.Contains(b.Embed.Value))).ToList()
                        anchor.Remove()
                    Next
                    drawingPart.WorksheetDrawing.Save()
                Next
            End Using
        End Sub

    End Class

End Namespace
