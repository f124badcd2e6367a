' One-way WPF binding converter that reduces a file path to its file name, so "C:\data\plan.pdf"
' displays as "plan.pdf".
Imports System.Globalization
Imports System.IO
Imports System.Windows.Data

Public Class FilePathToFileNameConverter
    Inherits SingletonMarkup(Of FilePathToFileNameConverter)
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null value gives Nothing, and a path ending in a separator gives an empty string.
        Return Path.GetFileName(CStr(value))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Bindings that use this converter must not write back to the source, because that throws.
        Throw New NotSupportedException()
    End Function
End Class
