Imports System.Globalization
Imports System.Windows.Data
Imports PrisaVio.WPF

Namespace Converters
    ''' <summary>
    ''' Shows an event's IsPaid as the label of its entry in the paid types (values: IsPaid, then the
    ''' list of LabeledItem(Of Boolean?)). A DBNull IsPaid is the undecided Nothing entry.
    ''' </summary>
    Public Class PaidToTextConverter
        Inherits SingletonMarkup(Of PaidToTextConverter)
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim isPaid As Boolean? = If(TypeOf values(0) Is Boolean, CType(values(0), Boolean?), Nothing)
            Return TryCast(values(1), IEnumerable(Of LabeledItem(Of Boolean?)))?.FirstOrDefault(Function(p) Nullable.Equals(p.Item, isPaid))?.Label
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
