' Lays one marker control per log event over a FlexChart and positions the markers on every chart
' layout pass. Setting the event list rebuilds the container's children in list order. The layout
' handler then converts each event's time stamp, and the next event's time stamp, to x pixels, so
' each marker spans from its event to the following one.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.Chart
Namespace Data.Day
    Partial Public Class UscLinearChartEventsLayer : Implements IChartLayer
        Private WithEvents _chart As C1FlexChart
        Public Property Chart As C1.Chart.IChart Implements C1.WPF.Chart.IChartLayer.Chart
            Get
                Return _chart
            End Get
            Set(Value As C1.Chart.IChart)
                _chart = Value
            End Set
        End Property

        Private _valvobexLogEventViewModels As List(Of ValvobexLogEventViewModel)
        Public Property ValvobexLogEventViewModels As List(Of ValvobexLogEventViewModel)
            Get
                Return _valvobexLogEventViewModels
            End Get
            Set(value As List(Of ValvobexLogEventViewModel))
                _valvobexLogEventViewModels = value
                ' Setting the list removes every existing marker first, and Nothing leaves the
                ' container empty.
                container.Children.Clear()
                For Each valvobexLogEventViewModel In If(ValvobexLogEventViewModels, New List(Of ValvobexLogEventViewModel))
                    container.Children.Add(New UscLinearChartEvent(valvobexLogEventViewModel))
                Next
            End Set
        End Property

        ''' <summary>
        ''' This runs on each chart layout update, so the markers follow changes to the axis and to
        ''' the chart's size.
        ''' </summary>
        Private Sub Chart_LayoutUpdated(sender As Object, e As EventArgs) Handles _chart.LayoutUpdated
            If ValvobexLogEventViewModels IsNot Nothing AndAlso ValvobexLogEventViewModels.Any Then
                For Each uscLinearChartEvent As UscLinearChartEvent In container.Children.OfType(Of UscLinearChartEvent)()
                    ' Converts the OLE Automation date to a rounded pixel offset on the x axis. An
                    ' event that gives NaN is skipped.
                    Dim XFrom As Double = Math.Round(_chart.AxisX.Convert(uscLinearChartEvent.ValvobexLogEventViewModel.TimeStamp.Value.ToOADate()))
                    If Double.IsNaN(XFrom) Then
                        Continue For
                    End If
                    ' The span ends at the next child's time stamp, which relies on the children
                    ' staying in list order. The last event instead ends
                    ' EventIntervalAsDecimalHours after its own stamp; for example, 0.25 adds 15
                    ' minutes.
                    Dim index As Integer = container.Children.IndexOf(uscLinearChartEvent) + 1
                    Dim nextEventTimeStamp As DateTime? = Nothing
                    If index < container.Children.Count Then
                        nextEventTimeStamp = DirectCast(container.Children(index), UscLinearChartEvent).ValvobexLogEventViewModel.TimeStamp
                    End If
                    If nextEventTimeStamp Is Nothing Then
                        nextEventTimeStamp = uscLinearChartEvent.ValvobexLogEventViewModel.TimeStamp.Value.AddHours(uscLinearChartEvent.ValvobexLogEventViewModel.EventIntervalAsDecimalHours)
                    End If
                    Dim XTo As Double = Math.Round(_chart.AxisX.Convert(nextEventTimeStamp.Value.ToOADate()))
                    If Double.IsNaN(XTo) Then Continue For
                    ' The width is clamped at zero when the end maps to the left of the start, and
                    ' the height stops at the plot's bottom margin.
                    uscLinearChartEvent.Margin = New Thickness(XFrom, 0, 0, 0)
                    uscLinearChartEvent.Width = Math.Max(XTo - XFrom, 0)
                    uscLinearChartEvent.Height = Math.Max(0, _chart.ActualHeight - _chart.PlotMargin.Bottom)
                Next
            End If
        End Sub

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
