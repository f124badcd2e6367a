' Stand-in for ComponentOne's C1.WPF.Chart types (C1.WPF.FlexChart.4.5.2.dll): C1FlexChart, Axis, Series, ChartStyle,
' IChartLayer and the C1.WPF.Chart.Annotation.Image annotation. A plain control: it holds its axes, series and layers and
' draws nothing, so it has no plot area and its axes map no value to a position.

Imports System.Collections.ObjectModel
Imports System.Windows.Markup
Imports C1.Chart

Namespace C1.WPF.Chart

    ''' <summary>
    ''' An element drawn over a chart's plot area.
    ''' </summary>
    Public Interface IChartLayer
        Property Chart As IChart
    End Interface

    <ContentProperty("Series")>
    Public Class C1FlexChart
        Inherits Control
        Implements IChart

        Public Shared ReadOnly BindingProperty As DependencyProperty = DependencyProperty.Register("Binding", GetType(String), GetType(C1FlexChart))
        Public Shared ReadOnly BindingXProperty As DependencyProperty = DependencyProperty.Register("BindingX", GetType(String), GetType(C1FlexChart))
        Public Shared ReadOnly LegendPositionProperty As DependencyProperty = DependencyProperty.Register("LegendPosition", GetType(Position), GetType(C1FlexChart))
        Public Shared ReadOnly AxisXProperty As DependencyProperty = DependencyProperty.Register("AxisX", GetType(Axis), GetType(C1FlexChart))
        Public Shared ReadOnly AxisYProperty As DependencyProperty = DependencyProperty.Register("AxisY", GetType(Axis), GetType(C1FlexChart))

        ''' <summary>
        ''' Series are held here but nothing draws them, unlike C1FlexChart, which plots each series
        ''' in its plot area.
        ''' </summary>
        Public ReadOnly Property Series As New ObservableCollection(Of Series)
        ''' <summary>
        ''' Adding a layer here neither sets its Chart nor places it anywhere, unlike C1FlexChart,
        ''' which draws its layers over the plot area.
        ''' </summary>
        Public ReadOnly Property Layers As New ObservableCollection(Of IChartLayer)
        ''' <summary>
        ''' Never set in this stub, so it stays a zero-sized rectangle at the origin, unlike
        ''' C1FlexChart, where it gives the bounds of the plot area once the chart is laid out.
        ''' </summary>
        Public ReadOnly Property PlotRect As Rect
        ''' <summary>
        ''' Held but never read here, so it moves nothing, unlike C1FlexChart, where it sets the
        ''' space around the plot area.
        ''' </summary>
        Public Property PlotMargin As Thickness

        Public Property Binding As String
            Get
                Return CStr(GetValue(BindingProperty))
            End Get
            Set(value As String)
                SetValue(BindingProperty, value)
            End Set
        End Property

        Public Property BindingX As String
            Get
                Return CStr(GetValue(BindingXProperty))
            End Get
            Set(value As String)
                SetValue(BindingXProperty, value)
            End Set
        End Property

        Public Property LegendPosition As Position
            Get
                Return CType(GetValue(LegendPositionProperty), Position)
            End Get
            Set(value As Position)
                SetValue(LegendPositionProperty, value)
            End Set
        End Property

        Public Property AxisX As Axis
            Get
                Return CType(GetValue(AxisXProperty), Axis)
            End Get
            Set(value As Axis)
                SetValue(AxisXProperty, value)
            End Set
        End Property

        Public Property AxisY As Axis
            Get
                Return CType(GetValue(AxisYProperty), Axis)
            End Get
            Set(value As Axis)
                SetValue(AxisYProperty, value)
            End Set
        End Property

        Public Sub New()
            AxisX = New Axis()
            AxisY = New Axis()
        End Sub

    End Class

    Public Class Axis
        Inherits DependencyObject

        Public Shared ReadOnly LabelsProperty As DependencyProperty = DependencyProperty.Register("Labels", GetType(Boolean), GetType(Axis), New PropertyMetadata(True))
        Public Shared ReadOnly MajorTickMarksProperty As DependencyProperty = DependencyProperty.Register("MajorTickMarks", GetType(TickMark), GetType(Axis))
        Public Shared ReadOnly AxisLineProperty As DependencyProperty = DependencyProperty.Register("AxisLine", GetType(Boolean), GetType(Axis), New PropertyMetadata(True))
        Public Shared ReadOnly MajorGridProperty As DependencyProperty = DependencyProperty.Register("MajorGrid", GetType(Boolean), GetType(Axis))
        Public Shared ReadOnly PositionProperty As DependencyProperty = DependencyProperty.Register("Position", GetType(Position), GetType(Axis))
        Public Shared ReadOnly MinProperty As DependencyProperty = DependencyProperty.Register("Min", GetType(Double), GetType(Axis), New PropertyMetadata(Double.NaN))
        Public Shared ReadOnly MaxProperty As DependencyProperty = DependencyProperty.Register("Max", GetType(Double), GetType(Axis), New PropertyMetadata(Double.NaN))
        Public Shared ReadOnly MajorUnitProperty As DependencyProperty = DependencyProperty.Register("MajorUnit", GetType(Double), GetType(Axis), New PropertyMetadata(Double.NaN))
        Public Shared ReadOnly VisibleProperty As DependencyProperty = DependencyProperty.Register("Visible", GetType(Boolean), GetType(Axis), New PropertyMetadata(True))

        Public Property Labels As Boolean
            Get
                Return CBool(GetValue(LabelsProperty))
            End Get
            Set(value As Boolean)
                SetValue(LabelsProperty, value)
            End Set
        End Property

        Public Property MajorTickMarks As TickMark
            Get
                Return CType(GetValue(MajorTickMarksProperty), TickMark)
            End Get
            Set(value As TickMark)
                SetValue(MajorTickMarksProperty, value)
            End Set
        End Property

        Public Property AxisLine As Boolean
            Get
                Return CBool(GetValue(AxisLineProperty))
            End Get
            Set(value As Boolean)
                SetValue(AxisLineProperty, value)
            End Set
        End Property

        Public Property MajorGrid As Boolean
            Get
                Return CBool(GetValue(MajorGridProperty))
            End Get
            Set(value As Boolean)
                SetValue(MajorGridProperty, value)
            End Set
        End Property

        Public Property Position As Position
            Get
                Return CType(GetValue(PositionProperty), Position)
            End Get
            Set(value As Position)
                SetValue(PositionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The lowest value shown; NaN lets the chart choose.
        ''' </summary>
        Public Property Min As Double
            Get
                Return CDbl(GetValue(MinProperty))
            End Get
            Set(value As Double)
                SetValue(MinProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The highest value shown; NaN lets the chart choose.
        ''' </summary>
        Public Property Max As Double
            Get
                Return CDbl(GetValue(MaxProperty))
            End Get
            Set(value As Double)
                SetValue(MaxProperty, value)
            End Set
        End Property

        Public Property MajorUnit As Double
            Get
                Return CDbl(GetValue(MajorUnitProperty))
            End Get
            Set(value As Double)
                SetValue(MajorUnitProperty, value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return CBool(GetValue(VisibleProperty))
            End Get
            Set(value As Boolean)
                SetValue(VisibleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The position in pixels of a data value; NaN, as the stand-in chart has no plot area.
        ''' </summary>
        Public Function Convert(value As Double) As Double
            Return Double.NaN
        End Function

        ''' <summary>
        ''' The data value at a position in pixels; NaN, as the stand-in chart has no plot area.
        ''' </summary>
        Public Function ConvertBack(value As Double) As Double
            Return Double.NaN
        End Function

    End Class

    Public Class Series
        Inherits DependencyObject

        Public Shared ReadOnly SeriesNameProperty As DependencyProperty = DependencyProperty.Register("SeriesName", GetType(String), GetType(Series))
        Public Shared ReadOnly BindingProperty As DependencyProperty = DependencyProperty.Register("Binding", GetType(String), GetType(Series))
        Public Shared ReadOnly BindingXProperty As DependencyProperty = DependencyProperty.Register("BindingX", GetType(String), GetType(Series))
        Public Shared ReadOnly ChartTypeProperty As DependencyProperty = DependencyProperty.Register("ChartType", GetType(ChartType), GetType(Series))
        ''' <summary>
        ''' Nothing in this stub reads ItemsSource, Binding or BindingX, so no points are made from
        ''' the items, unlike C1FlexChart's series, which plot each item's Binding value against its
        ''' BindingX value.
        ''' </summary>
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(Series))
        Public Shared ReadOnly VisibilityProperty As DependencyProperty = DependencyProperty.Register("Visibility", GetType(SeriesVisibility), GetType(Series))
        Public Shared ReadOnly StyleProperty As DependencyProperty = DependencyProperty.Register("Style", GetType(ChartStyle), GetType(Series))
        Public Shared ReadOnly SymbolStyleProperty As DependencyProperty = DependencyProperty.Register("SymbolStyle", GetType(ChartStyle), GetType(Series))
        Public Shared ReadOnly SymbolSizeProperty As DependencyProperty = DependencyProperty.Register("SymbolSize", GetType(Double), GetType(Series))
        Public Shared ReadOnly SymbolStrokeThicknessProperty As DependencyProperty = DependencyProperty.Register("SymbolStrokeThickness", GetType(Double), GetType(Series))

        Public Property SeriesName As String
            Get
                Return CStr(GetValue(SeriesNameProperty))
            End Get
            Set(value As String)
                SetValue(SeriesNameProperty, value)
            End Set
        End Property

        Public Property Binding As String
            Get
                Return CStr(GetValue(BindingProperty))
            End Get
            Set(value As String)
                SetValue(BindingProperty, value)
            End Set
        End Property

        Public Property BindingX As String
            Get
                Return CStr(GetValue(BindingXProperty))
            End Get
            Set(value As String)
                SetValue(BindingXProperty, value)
            End Set
        End Property

        Public Property ChartType As ChartType
            Get
                Return CType(GetValue(ChartTypeProperty), ChartType)
            End Get
            Set(value As ChartType)
                SetValue(ChartTypeProperty, value)
            End Set
        End Property

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property Visibility As SeriesVisibility
            Get
                Return CType(GetValue(VisibilityProperty), SeriesVisibility)
            End Get
            Set(value As SeriesVisibility)
                SetValue(VisibilityProperty, value)
            End Set
        End Property

        Public Property Style As ChartStyle
            Get
                Return CType(GetValue(StyleProperty), ChartStyle)
            End Get
            Set(value As ChartStyle)
                SetValue(StyleProperty, value)
            End Set
        End Property

        Public Property SymbolStyle As ChartStyle
            Get
                Return CType(GetValue(SymbolStyleProperty), ChartStyle)
            End Get
            Set(value As ChartStyle)
                SetValue(SymbolStyleProperty, value)
            End Set
        End Property

        Public Property SymbolSize As Double
            Get
                Return CDbl(GetValue(SymbolSizeProperty))
            End Get
            Set(value As Double)
                SetValue(SymbolSizeProperty, value)
            End Set
        End Property

        Public Property SymbolStrokeThickness As Double
            Get
                Return CDbl(GetValue(SymbolStrokeThicknessProperty))
            End Get
            Set(value As Double)
                SetValue(SymbolStrokeThicknessProperty, value)
            End Set
        End Property

    End Class

    Public Class ChartStyle
        Inherits DependencyObject

        Public Shared ReadOnly StrokeProperty As DependencyProperty = DependencyProperty.Register("Stroke", GetType(Brush), GetType(ChartStyle))
        Public Shared ReadOnly FillProperty As DependencyProperty = DependencyProperty.Register("Fill", GetType(Brush), GetType(ChartStyle))
        Public Shared ReadOnly StrokeThicknessProperty As DependencyProperty = DependencyProperty.Register("StrokeThickness", GetType(Double), GetType(ChartStyle))

        Public Property Stroke As Brush
            Get
                Return CType(GetValue(StrokeProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(StrokeProperty, value)
            End Set
        End Property

        Public Property Fill As Brush
            Get
                Return CType(GetValue(FillProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(FillProperty, value)
            End Set
        End Property

        Public Property StrokeThickness As Double
            Get
                Return CDbl(GetValue(StrokeThicknessProperty))
            End Get
            Set(value As Double)
                SetValue(StrokeThicknessProperty, value)
            End Set
        End Property

    End Class

End Namespace

Namespace C1.WPF.Chart.Annotation

    ''' <summary>
    ''' A picture placed on a chart.
    ''' </summary>
    Public Class Image
        ''' <summary>
        ''' Plain properties on a plain class: setting them puts nothing on any chart here, unlike
        ''' the library's Image annotation, which draws Source on the chart at Location.
        ''' </summary>
        Public Property Attachment As C1.Chart.Annotation.AnnotationAttachment
        Public Property Location As Point
        Public Property Width As Double
        Public Property Height As Double
        Public Property Source As ImageSource
    End Class

End Namespace
