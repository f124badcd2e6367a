' Inverts a bound Boolean in both directions, so a two-way binding writes back the inverse of the
' target's state.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class BooleanInvertConverter
        Inherits SingletonMarkup(Of BooleanInvertConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Not on an Object is resolved at run time from the value's actual type: True becomes
            ' False, and False becomes True.
            Return Not value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Writing back uses the same negation, because applying it twice gives the original
            ' value.
            Return Not value
        End Function
    End Class
End Namespace
