Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports C1.Chart
Imports C1.WPF.Chart
Imports PrisaVio.Converters

Namespace Data.Day
    ''' <summary>
    ''' Interaction logic for UscLinearChartBatteryLayer.xaml
    ''' </summary>
    Public Class UscLinearChartBatteryLayer : Implements IChartLayer

        ''' <summary>
        ''' Pixel size of each marker and of the decoded bitmaps. The markers sit ICON_SIZE + 1 = 25
        ''' px below the top, and half of it (12) centers a marker on its time.
        ''' </summary>
        Private Const ICON_SIZE As Integer = 24

        <Browsable(False), Category("Wave Series")> Public Property Chart As IChart Implements IChartLayer.Chart
            Get
                Return _chart
            End Get
            Set(value As IChart)
                _chart = value
            End Set
        End Property

        Private WithEvents _chart As C1.WPF.Chart.C1FlexChart
        Private _batteryEvents As List(Of BatteryEvent)

        Public Property BatteryEvents As List(Of BatteryEvent)
            Get
                Return _batteryEvents
            End Get
            Set(value As List(Of BatteryEvent))
                ' The markers are rebuilt only when a list is assigned. Changing the assigned list
                ' in place redraws nothing.
                _batteryEvents = value

                'Ajuster les évènements sur le graphique
                container.Children.Clear()

                ' Nothing is treated as an empty list, so assigning Nothing just clears the
                ' markers.
                For Each currentEvent In If(_batteryEvents, New List(Of BatteryEvent))
                    Dim iconName As String
                    If currentEvent.EventType = BatteryEvent.BatteryEventType.OnBattery Then
                        iconName = "battery"
                    ElseIf currentEvent.EventType = BatteryEvent.BatteryEventType.PluggedIn Then
                        iconName = "power"
                    Else
                        ' Markers already added for earlier events stay in the container when this
                        ' throws.
                        Throw New NotSupportedException
                    End If

                    Dim icon As Windows.Media.Imaging.BitmapImage = GetBitmapImage(iconName)
                    ' The mask resource is the icon name plus "_mask", e.g. "battery" gives
                    ' "battery_mask".
                    Dim mask As Windows.Media.Imaging.BitmapImage = GetBitmapImage($"{iconName}_mask")

                    'Écrire l'icône directement sur le graphe
                    'faire un ImageBrush pour mettre le style...
                    Dim imageIcon As New Image
                    imageIcon.Height = ICON_SIZE
                    imageIcon.Width = ICON_SIZE
                    imageIcon.Source = icon
                    imageIcon.Tag = currentEvent
                    imageIcon.HorizontalAlignment = System.Windows.HorizontalAlignment.Left

                    Dim ellipseShape As New Ellipse
                    ellipseShape.Height = ICON_SIZE
                    ellipseShape.Width = ICON_SIZE
                    ellipseShape.Fill = New SolidColorBrush(System.Windows.Media.Colors.White)
                    ellipseShape.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                    ellipseShape.Tag = currentEvent 'On sauvegarde les informations de l'évènement pour les utiliser au moment de l'ajustement du margin

                    ' The rectangle is filled with the BatteryColor setting and cut to the icon's
                    ' shape by the mask's alpha channel.
                    Dim rectangleShape As New System.Windows.Shapes.Rectangle
                    rectangleShape.Height = ICON_SIZE
                    rectangleShape.Width = ICON_SIZE
                    rectangleShape.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                    Dim solidBrush As New SolidColorBrush()
                    Dim colorBinding = New Binding()
                    ' Binding to the settings object lets a later change of BatteryColor recolor
                    ' the markers already drawn.
                    colorBinding.Source = My.Settings
                    colorBinding.Path = New PropertyPath("BatteryColor")
                    colorBinding.Converter = New HexToColorConverter()
                    BindingOperations.SetBinding(solidBrush, SolidColorBrush.ColorProperty, colorBinding)
                    rectangleShape.Fill = solidBrush
                    rectangleShape.OpacityMask = New ImageBrush(mask)
                    rectangleShape.Tag = currentEvent

                    ' Grid children added later draw on top, so adding the white ellipse first
                    ' keeps it behind the colored icon.
                    container.Children.Add(ellipseShape)
                    container.Children.Add(rectangleShape)
                Next
            End Set
        End Property

        Private Function GetBitmapImage(imageName As String) As Windows.Media.Imaging.BitmapImage
            Dim bi As New Windows.Media.Imaging.BitmapImage()
            ' BitmapImage.UriSource must be in a BeginInit/EndInit block.
            bi.BeginInit()
            bi.UriSource = New Uri($"pack://application:,,,/PrisaVio;component/Resources/{imageName}.png", UriKind.RelativeOrAbsolute)
            ' Decoding at 24x24 keeps each bitmap at display size instead of the file's full size.
            bi.DecodePixelWidth = ICON_SIZE
            bi.DecodePixelHeight = ICON_SIZE
            bi.EndInit()
            ' Freezing makes the bitmap read-only, so WPF can render it without tracking changes.
            bi.Freeze()

            Return bi
        End Function

        ''' <summary>
        ''' Event fired each time the chart layout is changed.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub Chart_LayoutUpdated(sender As Object, e As EventArgs) Handles _chart.LayoutUpdated
            ' This runs on every layout pass, so markers follow zoom, scroll and resize. With no
            ' events, nothing is repositioned.
            If BatteryEvents IsNot Nothing AndAlso BatteryEvents.Any Then
                For Each icone As Image In container.Children.OfType(Of Image)()
                    Dim currentEvent As BatteryEvent = DirectCast(icone.Tag, BatteryEvent)

                    'ATTENTION!!!: Ce calcul de position se base sur l'utilisation du graphique FlexChart avec un XAxis de la classe DateAxis
                    'C'est là qu'on converti la date en "Double" c'est avec cette valeur que le graphique WPF est dessiné.
                    Dim xPos = Math.Round(_chart.AxisX.Convert(currentEvent.TimeStamp.ToOADate()))
                    If Not Double.IsNaN(xPos) Then
                        ' A NaN position leaves the previous margin. For example, xPos 300 gives
                        ' left 288 and top 25, centering the 24 px marker on 300.
                        icone.Margin = New Thickness(xPos - (ICON_SIZE / 2), ICON_SIZE + 1, 0, 0)
                    End If
                Next

                For Each ellipseShape As Ellipse In container.Children.OfType(Of Ellipse)()
                    Dim currentEvent As BatteryEvent = DirectCast(ellipseShape.Tag, BatteryEvent)

                    'ATTENTION!!!: Ce calcul de position se base sur l'utilisation du graphique FlexChart avec un XAxis de la classe DateAxis
                    'C'est là qu'on converti la date en "Double" c'est avec cette valeur que le graphique WPF est dessiné.
                    Dim xPos = Math.Round(_chart.AxisX.Convert(currentEvent.TimeStamp.ToOADate()))
                    If Not Double.IsNaN(xPos) Then
                        ellipseShape.Margin = New Thickness(xPos - (ICON_SIZE / 2), ICON_SIZE + 1, 0, 0)
                    End If
                Next

                For Each rectangleShape As System.Windows.Shapes.Rectangle In container.Children.OfType(Of System.Windows.Shapes.Rectangle)()
                    Dim currentEvent As BatteryEvent = DirectCast(rectangleShape.Tag, BatteryEvent)

                    'ATTENTION!!!: Ce calcul de position se base sur l'utilisation du graphique FlexChart avec un XAxis de la classe DateAxis
                    'C'est là qu'on converti la date en "Double" c'est avec cette valeur que le graphique WPF est dessiné.
                    Dim xPos = Math.Round(_chart.AxisX.Convert(currentEvent.TimeStamp.ToOADate()))
                    If Not Double.IsNaN(xPos) Then
                        rectangleShape.Margin = New Thickness(xPos - (ICON_SIZE / 2), ICON_SIZE + 1, 0, 0)
                    End If
                Next
            End If
        End Sub
    End Class
End Namespace
