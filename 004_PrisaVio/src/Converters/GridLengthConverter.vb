' Converts between a Double and a pixel-sized GridLength, so a row or column size can be bound
' two-way to a numeric property.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
    Public Class GridLengthConverter
        Inherits SingletonMarkup(Of GridLengthConverter)
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Returns UnsetValue rather than Nothing, so the binding uses its FallbackValue or the
            ' target's default instead of failing.
            If TypeOf (value) IsNot Double Then Return DependencyProperty.UnsetValue

            Dim height As Double = CType(value, Double)
            ' The one-argument constructor makes a pixel length; for example, 120 gives a fixed
            ' size of 120.
            Return New GridLength(height)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If TypeOf (value) IsNot GridLength Then Return Nothing
            Dim length As GridLength = CType(value, GridLength)
            ' Value is returned whatever the unit type, so a star or Auto length writes back its
            ' factor, not a pixel size.
            Return length.Value
        End Function
    End Class
End Namespace
