' Stand-in for ComponentOne's C1.WPF.DateTimeEditors.C1DatePicker (C1.WPF.DateTimeEditors.4.5.2.dll). WPF's own
' DatePicker: a date is typed or picked in its calendar, and SelectedDate holds it (Nothing until one is picked).

Namespace C1.WPF.DateTimeEditors

    Public Class C1DatePicker
        Inherits DatePicker
    End Class

End Namespace
