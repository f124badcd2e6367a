' Holds the log event view model that a chart event marker was built for. It is assigned before
' InitializeComponent, so it is already set when the XAML loads.
Imports System.Windows.Controls

Namespace Data.Day
    Partial Public Class UscLinearChartEvent
        Public ReadOnly Property ValvobexLogEventViewModel As ValvobexLogEventViewModel
        Public Sub New(valvobexLogEventViewModel As ValvobexLogEventViewModel)
            _ValvobexLogEventViewModel = valvobexLogEventViewModel
            InitializeComponent()
        End Sub
    End Class
End Namespace
