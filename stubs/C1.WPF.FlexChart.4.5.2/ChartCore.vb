' Stand-in for ComponentOne's chart core types in C1.WPF.FlexChart.4.5.2.dll: C1.Chart.IChart and the enumerations of
' C1.Chart and C1.Chart.Annotation that the program and its XAML use.

Namespace C1.Chart

    ''' <summary>
    ''' A chart, as its layers see it.
    ''' </summary>
    Public Interface IChart
    End Interface

    Public Enum SeriesVisibility
        Visible
        Legend
    End Enum

    Public Enum ChartType
        Area
        Line
        [Step]
    End Enum

    Public Enum Position
        None
        Left
        Bottom
    End Enum

    Public Enum TickMark
        None
    End Enum

End Namespace

Namespace C1.Chart.Annotation

    Public Enum AnnotationAttachment
        DataCoordinate
    End Enum

End Namespace
