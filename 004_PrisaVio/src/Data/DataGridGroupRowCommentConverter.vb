' Multi-value converter that returns the statistics comment of the day matching a group row's
' date, looked up in the DataViewModel's DayViewModels.
Imports System.Globalization
Imports System.Windows.Data

Namespace Data
    Public Class DataGridGroupRowCommentConverter
        Inherits SingletonMarkup(Of DataGridGroupRowCommentConverter)
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
                                                                                               Implements IMultiValueConverter.Convert

            Dim d As Date
            ' values(0) must be the date and values(1) the DataViewModel; any other type yields
            ' Nothing instead of an exception.
            If TypeOf values(0) IsNot Date Then
                Return Nothing
            Else
                d = CDate(values(0))
            End If

            If (TypeOf values(1) IsNot DataViewModel) Then
                Return Nothing
            End If

            Dim dataViewModel = DirectCast(values(1), DataViewModel)
            ' The Date comparison is exact, including time of day, so both values must carry the
            ' same time to match.
            Dim day = dataViewModel.DayViewModels.FirstOrDefault(Function(d1) d1.Date = d)
            ' Nothing when no day matches or the matching day has no Statistics.
            Return day?.Statistics?.Comment
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            ' The conversion is one-way only, so the binding cannot write a comment back.
            Throw New NotSupportedException
        End Function
    End Class
End Namespace
