' Markup extension base that returns one lazily created T, shared by every XAML use of that T.
Imports System.Windows.Markup

Public MustInherit Class SingletonMarkup(Of T As New)
    Inherits MarkupExtension

    Private Shared _converter As T = Nothing

    Protected Sub New()
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object

        If _converter Is Nothing Then
            _converter = New T
        End If

        Return _converter
    End Function
End Class
