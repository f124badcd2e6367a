' Stand-in for ComponentOne's C1.WPF.DataGrid filters and numeric converter (C1.WPF.DataGrid.4.5.2.dll):
' DataGridTextFilter, DataGridFilterState, DataGridFilterInfo, DataGridFilterTextInfo and DataGridNumericConverter.

Imports System.Globalization

Namespace C1.WPF.DataGrid

    Public Enum DataGridFilterOperation
        Equal
        Contains
    End Enum

    Public Enum DataGridFilterCombination
        None
        [And]
        [Or]
    End Enum

    Public Class DataGridFilterInfo
        Public Property Value As Object
        Public Property FilterOperation As DataGridFilterOperation
        Public Property FilterCombination As DataGridFilterCombination
    End Class

    Public Class DataGridFilterTextInfo
        Inherits DataGridFilterInfo

        Public Property MatchCase As Boolean
    End Class

    Public Class DataGridFilterState
        Public Property FilterInfo As List(Of DataGridFilterInfo)
    End Class

    ''' <summary>
    ''' The text box of a column's filter. The stand-in filters no rows itself; it hands out the criterion it holds.
    ''' </summary>
    Public Class DataGridTextFilter
        Inherits Control

        Public Property FilterText As String
        Public Property SelectedOperation As DataGridFilterOperation

        Protected Overridable Function GetFilter() As DataGridFilterState
            Return New DataGridFilterState() With {
                .FilterInfo = New List(Of DataGridFilterInfo) From {
                    New DataGridFilterTextInfo() With {.Value = FilterText, .FilterOperation = SelectedOperation}
                }
            }
        End Function

    End Class

    ''' <summary>
    ''' Writes a value with the format passed as parameter, such as "0.00".
    ''' </summary>
    Public Class DataGridNumericConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim formattable = TryCast(value, IFormattable)
            If formattable IsNot Nothing Then Return formattable.ToString(CStr(parameter), culture)
            Return value?.ToString()
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
