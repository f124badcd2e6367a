' Stand-in for ComponentOne's C1.WPF.DateTimeEditors.C1DatePicker (C1.WPF.DateTimeEditors.4.5.2.dll). A plain control
' that holds the picked date (Nothing until one is picked).

Namespace C1.WPF.DateTimeEditors

    Public Class C1DatePicker
        Inherits Control

        Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate", GetType(Date?), GetType(C1DatePicker))

        Public Property SelectedDate As Date?
            Get
                Return CType(GetValue(SelectedDateProperty), Date?)
            End Get
            Set(value As Date?)
                SetValue(SelectedDateProperty, value)
            End Set
        End Property

    End Class

End Namespace
