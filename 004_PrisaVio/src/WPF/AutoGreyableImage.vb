Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace WPF
	''' <summary>
	'''     This image behavior adds automatic greyscale pixel conversion to images and
	'''     reacts to changes to the IsEnabled dependency property. When disabled, images
	'''     are converted to greyscale values, reducing the color-weight of the image, and
	'''     the result is faded out by placing the original image, at half opacity, in the
	'''     OpacityMask.
	'''     When enabled, the original full-color pixel values return to the image and the
	'''     OpacityMask is removed, restoring the full color unfaded version. 
	''' </summary>
	Public Class AutoGreyableImage
		Inherits Image

		Shared Sub New()
			' The IsEnabled override is registered only outside the designer, so images keep full
			' colour at design time.
			If DesignerProperties.GetIsInDesignMode(New DependencyObject()) <> True Then
				IsEnabledProperty.OverrideMetadata(
					GetType(AutoGreyableImage),
					New FrameworkPropertyMetadata(True, AddressOf OnAutoGreyScaleImageIsEnabledPropertyChanged))
			End If
		End Sub

		Private Shared Sub OnAutoGreyScaleImageIsEnabledPropertyChanged(source As DependencyObject, args As DependencyPropertyChangedEventArgs)
			Dim aGSimage As AutoGreyableImage = TryCast(source, AutoGreyableImage)
			Dim newValue As Boolean = Convert.ToBoolean(args.NewValue)

			If aGSimage IsNot Nothing Then
				' With no source there is nothing to convert, so the image is left as it is.
				If aGSimage.Source Is Nothing Then
					Return
				End If

				If newValue = False Then
					' When disabled, do a grey-scale conversion...
					Dim orig As BitmapImage = New BitmapImage(New Uri(aGSimage.Source.ToString()))
					' The source is rebuilt from its URI text, so it must be URI-based. The
					' converted bitmap keeps the original as its Source, and the enable branch
					' reads it back from there.
					aGSimage.Source = New FormatConvertedBitmap(orig, PixelFormats.Gray32Float, Nothing, 0)
					' The mask uses the original's alpha at opacity 0.5. Transparent areas stay
					' hidden and the grey image shows at half strength.
					aGSimage.OpacityMask = New ImageBrush(orig)
					aGSimage.OpacityMask.Opacity = 0.5
				ElseIf TypeOf aGSimage.Source Is FormatConvertedBitmap Then
					' restore the original pixel values...
					aGSimage.Source = CType(aGSimage.Source, FormatConvertedBitmap).Source

					' remove the opacity mask brush...
					aGSimage.OpacityMask = Nothing
				End If
			End If
		End Sub
	End Class
End Namespace
