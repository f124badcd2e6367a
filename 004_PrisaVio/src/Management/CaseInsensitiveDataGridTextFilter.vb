' Overrides the C1 WPF data grid text filter so that the filter state it produces ignores letter
' case when matching.
Imports C1.WPF.DataGrid

Namespace Management
Public Class CaseInsensitiveDataGridTextFilter
    Inherits DataGridTextFilter

    Protected Overrides Function GetFilter() As C1.WPF.DataGrid.DataGridFilterState
        ' Builds one entry from the current FilterText and SelectedOperation, with MatchCase
        ' forced off and no combination with other entries.
        Dim filter = New DataGridFilterState() With {
            .FilterInfo = New List(Of DataGridFilterInfo) From {
                New DataGridFilterTextInfo() With {
                    .Value = Me.FilterText,
                    .FilterOperation = Me.SelectedOperation,
                    .FilterCombination = DataGridFilterCombination.None,
                    .MatchCase = False
                }
            }
        }
        Return filter
    End Function

End Class
End Namespace
