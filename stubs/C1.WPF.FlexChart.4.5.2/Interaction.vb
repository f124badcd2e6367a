' Stand-in for ComponentOne's C1.WPF.Chart.Interaction types (C1.WPF.FlexChart.4.5.2.dll): the C1LineMarker layer, its
' alignment and PositionChanged arguments, and C1AxisScrollbar. Plain controls: they hold their values and draw nothing.

Imports C1.Chart

Namespace C1.WPF.Chart.Interaction

    <Flags>
    Public Enum LineMarkerAlignment
        Auto = 0
        Left = 1
        Right = 2
        Top = 4
        Bottom = 8
    End Enum

    Public Enum LineMarkerLines
        Vertical
    End Enum

    Public Enum LineMarkerInteraction
        Move
    End Enum

    Public Class PositionChangedArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A line over the chart that follows the mouse and shows its Content beside it.
    ''' </summary>
    Public Class C1LineMarker
        Inherits ContentControl
        Implements IChartLayer

        Public Shared ReadOnly XProperty As DependencyProperty = DependencyProperty.Register("X", GetType(Double), GetType(C1LineMarker), New PropertyMetadata(Double.NaN))
        Public Shared ReadOnly AlignmentProperty As DependencyProperty = DependencyProperty.Register("Alignment", GetType(LineMarkerAlignment), GetType(C1LineMarker))
        Public Shared ReadOnly LinesProperty As DependencyProperty = DependencyProperty.Register("Lines", GetType(LineMarkerLines), GetType(C1LineMarker))
        Public Shared ReadOnly InteractionProperty As DependencyProperty = DependencyProperty.Register("Interaction", GetType(LineMarkerInteraction), GetType(C1LineMarker))
        Public Shared ReadOnly LineStyleProperty As DependencyProperty = DependencyProperty.Register("LineStyle", GetType(Style), GetType(C1LineMarker))
        Public Shared ReadOnly VerticalLineStyleProperty As DependencyProperty = DependencyProperty.Register("VerticalLineStyle", GetType(Style), GetType(C1LineMarker))
        Public Shared ReadOnly VerticalPositionProperty As DependencyProperty = DependencyProperty.Register("VerticalPosition", GetType(Double), GetType(C1LineMarker))
        Public Shared ReadOnly DragThresholdProperty As DependencyProperty = DependencyProperty.Register("DragThreshold", GetType(Double), GetType(C1LineMarker))

        ''' <summary>
        ''' Never raised in this stub, and X changes only when it is set, unlike C1LineMarker, which
        ''' updates X and raises this event as the marker follows the mouse.
        ''' </summary>
        Public Event PositionChanged As EventHandler(Of PositionChangedArgs)

        Public Property Chart As IChart Implements IChartLayer.Chart

        ''' <summary>
        ''' The data value under the line; NaN while it is nowhere.
        ''' </summary>
        Public Property X As Double
            Get
                Return CDbl(GetValue(XProperty))
            End Get
            Set(value As Double)
                SetValue(XProperty, value)
            End Set
        End Property

        Public Property Alignment As LineMarkerAlignment
            Get
                Return CType(GetValue(AlignmentProperty), LineMarkerAlignment)
            End Get
            Set(value As LineMarkerAlignment)
                SetValue(AlignmentProperty, value)
            End Set
        End Property

        Public Property Lines As LineMarkerLines
            Get
                Return CType(GetValue(LinesProperty), LineMarkerLines)
            End Get
            Set(value As LineMarkerLines)
                SetValue(LinesProperty, value)
            End Set
        End Property

        Public Property Interaction As LineMarkerInteraction
            Get
                Return CType(GetValue(InteractionProperty), LineMarkerInteraction)
            End Get
            Set(value As LineMarkerInteraction)
                SetValue(InteractionProperty, value)
            End Set
        End Property

        Public Property LineStyle As Style
            Get
                Return CType(GetValue(LineStyleProperty), Style)
            End Get
            Set(value As Style)
                SetValue(LineStyleProperty, value)
            End Set
        End Property

        Public Property VerticalLineStyle As Style
            Get
                Return CType(GetValue(VerticalLineStyleProperty), Style)
            End Get
            Set(value As Style)
                SetValue(VerticalLineStyleProperty, value)
            End Set
        End Property

        Public Property VerticalPosition As Double
            Get
                Return CDbl(GetValue(VerticalPositionProperty))
            End Get
            Set(value As Double)
                SetValue(VerticalPositionProperty, value)
            End Set
        End Property

        Public Property DragThreshold As Double
            Get
                Return CDbl(GetValue(DragThresholdProperty))
            End Get
            Set(value As Double)
                SetValue(DragThresholdProperty, value)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A scrollbar that selects the range of an axis, from LowerValue to UpperValue.
    ''' </summary>
    Public Class C1AxisScrollbar
        Inherits Control

        Public Shared ReadOnly LowerValueProperty As DependencyProperty = DependencyProperty.Register("LowerValue", GetType(Double), GetType(C1AxisScrollbar))
        Public Shared ReadOnly UpperValueProperty As DependencyProperty = DependencyProperty.Register("UpperValue", GetType(Double), GetType(C1AxisScrollbar))

        ''' <summary>
        ''' Never raised in this stub, even when LowerValue or UpperValue is set, unlike
        ''' C1AxisScrollbar, which raises it when the user moves its range.
        ''' </summary>
        Public Event ValueChanged As EventHandler

        Public Property LowerValue As Double
            Get
                Return CDbl(GetValue(LowerValueProperty))
            End Get
            Set(value As Double)
                SetValue(LowerValueProperty, value)
            End Set
        End Property

        Public Property UpperValue As Double
            Get
                Return CDbl(GetValue(UpperValueProperty))
            End Get
            Set(value As Double)
                SetValue(UpperValueProperty, value)
            End Set
        End Property

    End Class

End Namespace
