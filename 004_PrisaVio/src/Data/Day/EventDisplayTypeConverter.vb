' Prepares event values for display in WPF bindings. Strings pass through unchanged, except a
' no-data marker, which becomes the localized NoData resource. Converting back turns a DateTime
' into decimal hours.
Imports System.Globalization
Imports System.Windows.Data

Namespace Data.Day
    Public Class EventDisplayTypeConverter : Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is String Then
                ' Only an exact match on the marker is replaced; any other string is shown as is.
                If value = "VALVOBEX_NO_DATA" Then
                    Return My.Resources.Resources.NoData
                Else
                    Return value
                End If
            Else
                Return Nothing
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If TypeOf value Is DateTime Then
                Return EvneTia.ExtensionModule.ToDecimalHours(CDate(value))
            Else
                Return Nothing
            End If
        End Function
    End Class
End Namespace
