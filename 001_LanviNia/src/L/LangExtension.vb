' WPF markup extension that looks up a localized string by key in the assembly's "L.Resources"
' resource set, which the shared constructor resolves once and every instance reuses.
Imports System.Windows.Markup


Namespace L

Class LangExtension
    Inherits MarkupExtension

    Private Shared _rootNamespace As String
    Private Shared _resourceManager As System.Resources.ResourceManager

    Private _key As String

    Shared Sub New()
        _rootNamespace = "L"

        _resourceManager = New System.Resources.ResourceManager(_rootNamespace & ".Resources", Reflection.Assembly.GetExecutingAssembly)
    End Sub

    Public Sub New(key As String)
        _key = key
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
        Dim res As String = _resourceManager.GetString(_key)

        ' A missing key throws in debug builds but yields an empty string in release builds.
        If res Is Nothing Then
#If DEBUG Then
            Throw New ArgumentException(String.Format("Key '{0}' is not present in the dictionary.", _key), "key")
#Else
            res = ""
#End If
        End If

        Return res
    End Function
End Class
End Namespace
