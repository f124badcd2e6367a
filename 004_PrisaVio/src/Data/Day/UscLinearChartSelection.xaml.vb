Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.Chart

Namespace Data.Day
    Partial Public Class UscLinearChartSelection : Implements IChartLayer
        ''' <summary>
        ''' Held WithEvents so that assigning Chart attaches Chart_LayoutUpdated to the new chart's
        ''' LayoutUpdated event.
        ''' </summary>
        Private WithEvents _chart As C1FlexChart
        Public Property Chart As C1.Chart.IChart Implements C1.WPF.Chart.IChartLayer.Chart
            Get
                Return _chart
            End Get
            Set(Value As C1.Chart.IChart)
                _chart = Value
            End Set
        End Property

        Public Property StartTime As DateTime?
            Get
                Return _startTime
            End Get
            Set(value As DateTime?)
                _startTime = value
                ' Setting either end redraws at once, but the layer stays collapsed until the
                ' other end is also set.
                Refresh()
            End Set
        End Property
        Public Property EndTime As DateTime?
            Get
                Return _endTime
            End Get
            Set(value As DateTime?)
                _endTime = value
                Refresh()
            End Set
        End Property

        Private _startTime As DateTime?
        Private _endTime As DateTime?

        ''' <summary>
        ''' Refresh runs after every layout pass of the chart, so the band follows resizing or any
        ''' change of the axis range.
        ''' </summary>
        Private Sub Chart_LayoutUpdated(sender As Object, e As EventArgs) Handles _chart.LayoutUpdated
            Refresh()
        End Sub

        ''' <summary>
        ''' Hidden unless both ends are set. Ends given in reverse order are swapped, so either
        ''' direction draws the same range.
        ''' </summary>
        Private Sub Refresh()
            If Not StartTime.HasValue OrElse Not EndTime.HasValue Then
                Visibility = Visibility.Collapsed
                Return
            End If
            Visibility = Visibility.Visible
            ' ToOADate turns each end into a date number that AxisX.Convert can map to a
            ' horizontal pixel coordinate.
            Dim XFrom As Double = _chart.AxisX.Convert(StartTime.Value.ToOADate())
            Dim XTo As Double = _chart.AxisX.Convert(EndTime.Value.ToOADate())
            ' While unmappable, the previous position and size are kept but the layer stays
            ' visible.
            If Double.IsNaN(XFrom) OrElse Double.IsNaN(XTo) Then Return
            If XTo < XFrom Then
                Dim temp As Double = XTo
                XTo = XFrom
                XFrom = temp
            End If
            ' The left margin places the band and the width spans the range: XFrom 120 and XTo 300
            ' give a margin of 120 and a width of 180.
            Margin = New Thickness(XFrom, 0, 0, 0)
            Width = Math.Max(XTo - XFrom, 0)
            ' Height runs down to the bottom plot margin, clamped to zero before the chart has a
            ' real size.
            Height = Math.Max(_chart.ActualHeight - _chart.PlotMargin.Bottom, 0)
        End Sub
    End Class
End Namespace
