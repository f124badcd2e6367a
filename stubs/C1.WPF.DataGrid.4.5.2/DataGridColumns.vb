' Stand-in for ComponentOne's C1.WPF.DataGrid columns (C1.WPF.DataGrid.4.5.2.dll): DataGridColumn, DataGridBoundColumn,
' DataGridTextColumn, DataGridNumericColumn, DataGridCheckBoxColumn and DataGridLength. The columns hold what the XAML and
' the program set; the stand-in grid creates no cells from them.

Imports System.ComponentModel
Imports System.Globalization

Namespace C1.WPF.DataGrid

    Public MustInherit Class DataGridColumn
        Inherits DependencyObject

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(DataGridColumn))
        Public Shared ReadOnly WidthProperty As DependencyProperty = DependencyProperty.Register("Width", GetType(DataGridLength), GetType(DataGridColumn))
        Public Shared ReadOnly HorizontalAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalAlignment", GetType(HorizontalAlignment), GetType(DataGridColumn))
        Public Shared ReadOnly VerticalAlignmentProperty As DependencyProperty = DependencyProperty.Register("VerticalAlignment", GetType(VerticalAlignment), GetType(DataGridColumn))
        Public Shared ReadOnly HorizontalContentAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalContentAlignment", GetType(HorizontalAlignment), GetType(DataGridColumn))
        Public Shared ReadOnly VerticalContentAlignmentProperty As DependencyProperty = DependencyProperty.Register("VerticalContentAlignment", GetType(VerticalAlignment), GetType(DataGridColumn))
        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(DataGridColumn))
        Public Shared ReadOnly CanUserSortProperty As DependencyProperty = DependencyProperty.Register("CanUserSort", GetType(Boolean), GetType(DataGridColumn))
        Public Shared ReadOnly CanUserReorderProperty As DependencyProperty = DependencyProperty.Register("CanUserReorder", GetType(Boolean), GetType(DataGridColumn))
        Public Shared ReadOnly CanUserResizeProperty As DependencyProperty = DependencyProperty.Register("CanUserResize", GetType(Boolean), GetType(DataGridColumn))
        Public Shared ReadOnly SortMemberPathProperty As DependencyProperty = DependencyProperty.Register("SortMemberPath", GetType(String), GetType(DataGridColumn))

        Public Property Name As String
        Public Property Tag As Object
        Public Property DisplayIndex As Integer
        Public Property CanUserFilter As Boolean
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property HeaderPresenter As DataGridColumnHeaderPresenter

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        Public Property Width As DataGridLength
            Get
                Return CType(GetValue(WidthProperty), DataGridLength)
            End Get
            Set(value As DataGridLength)
                SetValue(WidthProperty, value)
            End Set
        End Property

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

        Public Property IsReadOnly As Boolean
            Get
                Return CBool(GetValue(IsReadOnlyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsReadOnlyProperty, value)
            End Set
        End Property

        Public Property CanUserSort As Boolean
            Get
                Return CBool(GetValue(CanUserSortProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserSortProperty, value)
            End Set
        End Property

        Public Property CanUserReorder As Boolean
            Get
                Return CBool(GetValue(CanUserReorderProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserReorderProperty, value)
            End Set
        End Property

        Public Property CanUserResize As Boolean
            Get
                Return CBool(GetValue(CanUserResizeProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanUserResizeProperty, value)
            End Set
        End Property

        Public Property SortMemberPath As String
            Get
                Return CStr(GetValue(SortMemberPathProperty))
            End Get
            Set(value As String)
                SetValue(SortMemberPathProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The element a cell of this column shows; the stand-in makes none.
        ''' </summary>
        Public Overridable Function CreateCellContent(row As DataGridRow) As FrameworkElement
            Return Nothing
        End Function

        ''' <summary>
        ''' Binds a cell's element to its row; the stand-in has no cells to bind.
        ''' </summary>
        Public Overridable Sub BindCellContent(cellContent As FrameworkElement, row As DataGridRow)
        End Sub

        ''' <summary>
        ''' Cells with equal keys may reuse each other's elements.
        ''' </summary>
        Public Overridable Function GetCellContentRecyclingKey(row As DataGridRow) As Object
            Return [GetType]()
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
