' Loads a bitmap from an assembly's resources folder through a pack URI, using the calling
' assembly when none is given.
Imports System.Reflection
Imports System.Windows.Media.Imaging

Namespace WPF
	Public Class ResourcesHelper
		Public Shared Function LoadBitmapFromResource(resourceName As String, Optional assembly As Assembly = Nothing) As BitmapImage
			If assembly Is Nothing Then
				assembly = Reflection.Assembly.GetCallingAssembly
			End If

			Return New BitmapImage(New Uri("pack://application:,,,/" & assembly.GetName().Name & ";component/resources/" & resourceName, UriKind.Absolute))
		End Function
	End Class
End Namespace
