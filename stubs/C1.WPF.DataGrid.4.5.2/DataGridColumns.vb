' Stand-in for ComponentOne's C1.WPF.DataGrid columns (C1.WPF.DataGrid.4.5.2.dll): DataGridColumn, DataGridBoundColumn,
' DataGridTextColumn, DataGridNumericColumn, DataGridCheckBoxColumn and DataGridLength. Each column is a WPF DataGrid
' column: its cells show what CreateCellContent makes and BindCellContent fills for the cell's row (a text column a
' TextBlock showing its Binding, a check box column a tick bound both ways), and its Width in C1's type sets WPF's.

Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Controls.Primitives

Namespace C1.WPF.DataGrid

    Public MustInherit Class DataGridColumn
        Inherits System.Windows.Controls.DataGridColumn

        Public Shared Shadows ReadOnly WidthProperty As DependencyProperty = DependencyProperty.Register("Width", GetType(DataGridLength), GetType(DataGridColumn), New PropertyMetadata(AddressOf OnWidthChanged))
        Public Shared ReadOnly HorizontalAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalAlignment", GetType(HorizontalAlignment), GetType(DataGridColumn))
        Public Shared ReadOnly VerticalAlignmentProperty As DependencyProperty = DependencyProperty.Register("VerticalAlignment", GetType(VerticalAlignment), GetType(DataGridColumn))
        Public Shared ReadOnly HorizontalContentAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalContentAlignment", GetType(HorizontalAlignment), GetType(DataGridColumn))
        Public Shared ReadOnly VerticalContentAlignmentProperty As DependencyProperty = DependencyProperty.Register("VerticalContentAlignment", GetType(VerticalAlignment), GetType(DataGridColumn))

        Public Property Name As String
        Public Property Tag As Object
        Public Property CanUserFilter As Boolean
        Public ReadOnly Property HeaderPresenter As DataGridColumnHeaderPresenter

        ''' <summary>
        ''' The column's place in its grid's Columns, or -1 outside a grid.
        ''' </summary>
        Public ReadOnly Property Index As Integer
            Get
                Return If(TryCast(DataGridOwner, C1DataGrid)?.Columns.IndexOf(Me), -1)
            End Get
        End Property

        Public Shadows Property Width As DataGridLength
            Get
                Return CType(GetValue(WidthProperty), DataGridLength)
            End Get
            Set(value As DataGridLength)
                SetValue(WidthProperty, value)
            End Set
        End Property

        Private Shared Sub OnWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim width = CType(e.NewValue, DataGridLength)
            CType(d, System.Windows.Controls.DataGridColumn).Width = New System.Windows.Controls.DataGridLength(width.Value, If(width.Type = GridUnitType.Star, DataGridLengthUnitType.Star, CType(width.Type, DataGridLengthUnitType)))
        End Sub

        Public Property HorizontalAlignment As HorizontalAlignment
            Get
                Return CType(GetValue(HorizontalAlignmentProperty), HorizontalAlignment)
            End Get
            Set(value As HorizontalAlignment)
                SetValue(HorizontalAlignmentProperty, value)
            End Set
        End Property

        Public Property VerticalAlignment As VerticalAlignment
            Get
                Return CType(GetValue(VerticalAlignmentProperty), VerticalAlignment)
            End Get
            Set(value As VerticalAlignment)
                SetValue(VerticalAlignmentProperty, value)
            End Set
        End Property

        Public Property HorizontalContentAlignment As HorizontalAlignment
            Get
                Return CType(GetValue(HorizontalContentAlignmentProperty), HorizontalAlignment)
            End Get
            Set(value As HorizontalAlignment)
                SetValue(HorizontalContentAlignmentProperty, value)
            End Set
        End Property

        Public Property VerticalContentAlignment As VerticalAlignment
            Get
                Return CType(GetValue(VerticalContentAlignmentProperty), VerticalAlignment)
            End Get
            Set(value As VerticalAlignment)
                SetValue(VerticalContentAlignmentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The element a cell of this column shows; the base column makes none.
        ''' </summary>
        Public Overridable Function CreateCellContent(row As DataGridRow) As FrameworkElement
            Return Nothing
        End Function

        ''' <summary>
        ''' Binds a cell's element to its row.
        ''' </summary>
        Public Overridable Sub BindCellContent(cellContent As FrameworkElement, row As DataGridRow)
        End Sub

        ''' <summary>
        ''' Cells with equal keys may reuse each other's elements.
        ''' </summary>
        Public Overridable Function GetCellContentRecyclingKey(row As DataGridRow) As Object
            Return [GetType]()
        End Function

        ''' <summary>
        ''' A cell shows the element CreateCellContent makes for the item's row, bound by BindCellContent, in a
        ''' DataGridCellPresenter that names the column.
        ''' </summary>
        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim row = If(TryCast(DataGridOwner, C1DataGrid)?.Rows(dataItem), New DataGridRow(Nothing, dataItem, -1))
            Dim content = CreateCellContent(row)
            If content IsNot Nothing Then BindCellContent(content, row)
            Return New DataGridCellPresenter(Me, content)
        End Function

        ''' <summary>
        ''' A cell is edited through the element it shows, such as a check box's tick.
        ''' </summary>
        Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Return GenerateElement(cell, dataItem)
        End Function

    End Class

    Public MustInherit Class DataGridBoundColumn
        Inherits DataGridColumn

        ''' <summary>
        ''' A plain property, so that XAML's {Binding} is stored here instead of being applied to the column.
        ''' </summary>
        Public Property Binding As Binding
        Public Property Format As String

        ''' <summary>
        ''' A new binding with the path, mode and conversion of the given one, reading from source when one is given.
        ''' </summary>
        Protected Function CopyBinding(binding As Binding, source As Object) As Binding
            Dim copy As New Binding() With {
                .Path = binding.Path,
                .Mode = binding.Mode,
                .Converter = binding.Converter,
                .ConverterParameter = binding.ConverterParameter,
                .ConverterCulture = binding.ConverterCulture,
                .StringFormat = binding.StringFormat
            }
            If source IsNot Nothing Then copy.Source = source
            Return copy
        End Function

        ''' <summary>
        ''' A text cell: a TextBlock showing Binding, read from the row's item.
        ''' </summary>
        Public Overrides Function CreateCellContent(row As DataGridRow) As FrameworkElement
            Return New TextBlock() With {.Margin = New Thickness(4, 2, 4, 2)}
        End Function

        Public Overrides Sub BindCellContent(cellContent As FrameworkElement, row As DataGridRow)
            cellContent.SetBinding(TextBlock.TextProperty, CopyBinding(Binding, row.DataItem))
        End Sub

    End Class

    Public Class DataGridTextColumn
        Inherits DataGridBoundColumn

        Public Shared ReadOnly IsThreeStateProperty As DependencyProperty = DependencyProperty.Register("IsThreeState", GetType(Boolean), GetType(DataGridTextColumn))

        Public Property IsThreeState As Boolean
            Get
                Return CBool(GetValue(IsThreeStateProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsThreeStateProperty, value)
            End Set
        End Property

    End Class

    Public Class DataGridNumericColumn
        Inherits DataGridBoundColumn
    End Class

    Public Class DataGridCheckBoxColumn
        Inherits DataGridBoundColumn

        Public Property AllowNull As Boolean

        ''' <summary>
        ''' A tick, which can be changed unless the column is read-only.
        ''' </summary>
        Public Overrides Function CreateCellContent(row As DataGridRow) As FrameworkElement
            Return New CheckBox() With {.HorizontalAlignment = HorizontalAlignment.Center, .IsThreeState = AllowNull, .IsEnabled = Not IsReadOnly}
        End Function

        ''' <summary>
        ''' The tick is bound both ways to Binding, read from the row's item.
        ''' </summary>
        Public Overrides Sub BindCellContent(cellContent As FrameworkElement, row As DataGridRow)
            cellContent.SetBinding(ToggleButton.IsCheckedProperty, CopyBinding(Binding, row.DataItem))
        End Sub

    End Class

    ''' <summary>
    ''' A column width: Auto, a number of pixels or a share of the remaining space (*).
    ''' </summary>
    <TypeConverter(GetType(DataGridLengthConverter))>
    Public Structure DataGridLength

        Public Shared ReadOnly Property Auto As New DataGridLength(1, GridUnitType.Auto)

        Public ReadOnly Property Value As Double
        Public ReadOnly Property Type As GridUnitType

        Public Sub New(value As Double, type As GridUnitType)
            _Value = value
            _Type = type
        End Sub

    End Structure

    ''' <summary>
    ''' Reads the XAML forms of a DataGridLength: "Auto", "70", "*" and "2*".
    ''' </summary>
    Public Class DataGridLengthConverter
        Inherits TypeConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim text = CStr(value).Trim()
            If String.Equals(text, "Auto", StringComparison.OrdinalIgnoreCase) Then Return DataGridLength.Auto
            If text.EndsWith("*") Then
                Dim factor = text.TrimEnd("*"c)
                Return New DataGridLength(If(factor = "", 1, Double.Parse(factor, CultureInfo.InvariantCulture)), GridUnitType.Star)
            End If
            Return New DataGridLength(Double.Parse(text, CultureInfo.InvariantCulture), GridUnitType.Pixel)
        End Function

    End Class

End Namespace
