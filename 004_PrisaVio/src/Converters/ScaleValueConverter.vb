Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Multiplies a Double by the parameter (1 when none is given) for display, and divides it back.
    ''' Anything else than a Double gives Nothing.
    ''' </summary>
    Public Class ScaleValueConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value IsNot Double Then Return Nothing
            Return CType(value, Double) * If(parameter Is Nothing, 1.0, System.Convert.ToDouble(parameter, CultureInfo.InvariantCulture))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If TypeOf value IsNot Double Then Return Nothing
            Return CType(value, Double) / If(parameter Is Nothing, 1.0, System.Convert.ToDouble(parameter, CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace
