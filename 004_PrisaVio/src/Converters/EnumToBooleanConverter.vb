Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Permet de lier un RadioButton à une propriété de type ENUM dans le VM
    ''' on utilisera le nom de la valeur de l'enum comme parameter dans le XAML
    ''' </summary>
    Public Class EnumToBooleanConverter
        Inherits SingletonMarkup(Of EnumToBooleanConverter)
        Implements IValueConverter

        ''' <summary>
        ''' True when the bound value's name equals the parameter. A null value throws.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value.ToString().Equals(parameter)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' When a radio button is unchecked, nothing is written, so the newly checked button's
            ' value stays.
            If value.Equals(True) = False Then
                Return System.Windows.Data.Binding.DoNothing
            End If
            ' When a radio button is checked, the value the parameter names becomes the new source value.
            Return [Enum].Parse(targetType, parameter)
        End Function

    End Class
End Namespace
