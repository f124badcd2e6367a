' Builds a localized file-count label from an Integer, with a separate resource for exactly one
' file.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class FileCountLabelConverter
        Inherits SingletonMarkup(Of FileCountLabelConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any value other than a boxed Integer, including Nothing, gives an empty label.
            If TypeOf (value) IsNot Integer Then Return ""

            Dim files As Integer = CType(value, Integer)
            ' Only 1 is singular, so 0 and negative counts take the plural text; for example, 0
            ' fills the fichiers format with 0.
            If files = 1 Then
                Return My.Resources._1Fichier
            Else
                ' The count is passed as argument 0 of the fichiers format string.
                Return String.Format(My.Resources.fichiers, files)
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class
End Namespace
