' Stand-in for the FlexCel.Core types of the FlexCel spreadsheet library, which no registry serves here. Only the
' members EvneTia's Excel.vb calls: cell ranges, named ranges, the insert mode, the image type and the image anchor.
' Rows and columns are 1-based. Anchor offsets are in 1/1024 of the width or height of their cell.

Imports FlexCel.XlsAdapter

Namespace FlexCel.Core

    Public Enum TFlxInsertMode
        ShiftRowDown
    End Enum

    Public Enum TXlsImgType
        Png
    End Enum

    Public Enum TFlxAnchorType
        MoveAndResize
    End Enum

    ''' <summary>
    ''' A block of cells given by its address, e.g. "A2:T2".
    ''' </summary>
    Public Class TXlsCellRange

        Friend ReadOnly Property Address As String

        Public Sub New(address As String)
            Me.Address = address
        End Sub

    End Class

    ''' <summary>
    ''' Where a name points to: its first and last row and its first column.
    ''' </summary>
    Public Class TXlsNamedRange

        Public ReadOnly Property Top As Integer
        Public ReadOnly Property Left As Integer
        Public ReadOnly Property Bottom As Integer

        Friend Sub New(top As Integer, left As Integer, bottom As Integer)
            Me.Top = top
            Me.Left = left
            Me.Bottom = bottom
        End Sub

    End Class

    ''' <summary>
    ''' Where an image lies: from (Row1, Col1) plus offsets Dy1, Dx1 to (Row2, Col2) plus offsets Dy2, Dx2.
    ''' </summary>
    Public Class TClientAnchor

        Private Const OffsetUnits As Double = 1024

        Public Property Row1 As Integer
        Public Property Dy1 As Integer
        Public Property Col1 As Integer
        Public Property Dx1 As Integer
        Public Property Row2 As Integer
        Public Property Dy2 As Integer
        Public Property Col2 As Integer
        Public Property Dx2 As Integer

        Public Sub New(anchorType As TFlxAnchorType, row1 As Integer, dy1 As Integer, col1 As Integer, dx1 As Integer,
                       row2 As Integer, dy2 As Integer, col2 As Integer, dx2 As Integer)
            Me.Row1 = row1
            Me.Dy1 = dy1
            Me.Col1 = col1
            Me.Dx1 = dx1
            Me.Row2 = row2
            Me.Dy2 = dy2
            Me.Col2 = col2
            Me.Dx2 = dx2
        End Sub

        ''' <summary>
        ''' The image's height and width in pixels, from the row heights and column widths of the workbook's active
        ''' sheet.
        ''' </summary>
        Public Sub CalcImageCoords(ByRef height As Double, ByRef width As Double, workbook As XlsFile)
            height = Span(Row1, Dy1, Row2, Dy2, AddressOf workbook.RowHeightInPixels)
            width = Span(Col1, Dx1, Col2, Dx2, AddressOf workbook.ColumnWidthInPixels)
        End Sub

        Private Shared Function Span(first As Integer, firstOffset As Integer, last As Integer, lastOffset As Integer,
                                     sizeOf As Func(Of Integer, Double)) As Double
            Dim total As Double = 0
            For i = first To last - 1
                total += sizeOf(i)
            Next
            Return total + sizeOf(last) * lastOffset / OffsetUnits - sizeOf(first) * firstOffset / OffsetUnits
        End Function

        Friend Shared Function ToPixels(offset As Integer, size As Double) As Integer
            Return CInt(offset * size / OffsetUnits)
        End Function

        Friend Shared Function FromPixels(pixels As Integer, size As Double) As Integer
            If size = 0 Then Return 0
            Return Math.Min(CInt(OffsetUnits), CInt(pixels * OffsetUnits / size))
        End Function

    End Class

    ''' <summary>
    ''' An image's placement on its sheet.
    ''' </summary>
    Public Class TImageProperties

        Public Property Anchor As TClientAnchor

        ''' <param name="fileName">The file the image came from; nothing here uses it.</param>
        Public Sub New(anchor As TClientAnchor, fileName As String)
            Me.Anchor = anchor
        End Sub

    End Class

End Namespace
