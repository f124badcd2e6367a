' Stand-in for ComponentOne's C1.WPF.C1DropDown (C1.WPF.4.5.2.dll), the drop-down button the data grid's column headers
' show. A plain control.

Namespace C1.WPF

    Public Class C1DropDown
        Inherits ContentControl
    End Class

End Namespace
