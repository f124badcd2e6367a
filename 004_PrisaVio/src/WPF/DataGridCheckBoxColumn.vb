Namespace WPF
    ''' <summary>
    ''' A two-state check box column for a C1DataGrid: a missing value shows unchecked.
    ''' </summary>
    Public Class DataGridCheckBoxColumn
        Inherits C1.WPF.DataGrid.DataGridCheckBoxColumn

        Public Sub New()
            AllowNull = False
        End Sub
    End Class
End Namespace
