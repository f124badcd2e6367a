' Markup extension that returns the localized string for the key given at construction, taken from
' the assembly's PrisaVio.Resources, or an empty string when the key is missing.
Imports PrisaVio
Imports System.Reflection
Imports System.Resources
Imports System.Windows.Markup

Namespace Global.L
    Friend Class LangExtension
        Inherits MarkupExtension

        Sub New(resourceKey As String)
            _resourceKey = resourceKey
        End Sub

        Private Shared _rootNamespace As String = "PrisaVio"
        ''' <summary>
        ''' Shared by every instance, so the resources load once.
        ''' </summary>
        Private Shared _resourceManager As New ResourceManager(_rootNamespace & ".Resources", System.Reflection.Assembly.GetExecutingAssembly())

        Private _resourceKey As String

        Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
            ' GetString uses the current UI culture and returns Nothing for unknown keys.
            Return If(_resourceManager.GetString(_resourceKey), "")
            'Returns "" because, WPF designer crash if the translation is not found
        End Function
    End Class
End Namespace
