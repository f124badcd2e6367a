' A one-way WPF binding converter that turns a Date into a TimeSpan, going through an hour count;
' converting back is not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports EvneTia

Namespace Data

    Public Class DateTimeToTimeSpanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any value that is not a Date, Nothing included, gives Nothing to the binding instead
            ' of throwing.
            If TypeOf (value) IsNot Date Then Return Nothing
            ' ToDecimalHours turns the date into an hour count, and TimeSpan.FromHours turns that
            ' count back into a duration.
            Return TimeSpan.FromHours(CDate(value).ToDecimalHours)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Only one-way bindings can use this converter, because a two-way binding would throw
            ' here when writing back.
            Throw New NotSupportedException
        End Function
    End Class

End Namespace
