' Draws a 24-hour day as a circular dial and lets the user hover over it and drag across it to
' pick hour ranges. ChartControl is a Grid whose height is bound to its width, and it stacks two
' layers. ChartControlInner paints the dial, the vibration marks and the battery icons.
' DayActivityChartSelectionOverlayControlInner is added second, so it sits on top and receives the
' mouse; it paints the highlighted ranges, the hover line and the drag selection. Dependency
' properties on the outer control push their values into the layers, and the outer control
' re-raises the overlay's events with itself as sender. Both layers place hour h at angle
' h/24*360, measured clockwise from the top, and use the same ring radii.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

#End Region

Namespace Data.Day
Public Class ChartControl
    Inherits Grid

#Region "Constants"

    ''' <summary>
    ''' Layout sizes in device-independent pixels. The ring's midline lies MARGIN inside the
    ''' control's half width, and the ring is THICKNESS wide around that midline. For a 400-wide
    ''' control the midline is at 150 from the center and the ring's edges are at 115 and 185.
    ''' </summary>
    Friend Const MARGIN As Integer = 50
    Friend Const THICKNESS As Integer = 70
    Friend Const HALF_THICKNESS As Double = THICKNESS / 2
    ''' <summary>
    ''' Width of the white band drawn over the middle of the ring. It hides the central part of
    ''' every tick line, so only the tick ends at each edge stay visible.
    ''' </summary>
    Friend Const CENTER_WHITE_STROKE_THICKNESS As Integer = 30
    Friend Const THIRTY_MINS_FONT_SIZE As Integer = 8
    Friend Const THIRTY_MINS_WHITE_PADDING_DIAMETER As Integer = 7
    Friend Const THIRTY_MINS_OFFSET As Integer = 17
    Friend Const HOURS_LABEL_FONT_SIZE As Integer = 16
    Friend Const HOURS_LABEL_OFFSET As Integer = 50
    ''' <summary>
    ''' Negative because the battery transform subtracts it from the midline radius. That places the
    ''' icons at the midline plus 60, outside the ring's outer edge at plus 35.
    ''' </summary>
    Friend Const BATTERY_POWER_ICON_OFFSET As Integer = -60
    Friend Const MOUSE_HOUR_LABEL_FONT_SIZE As Integer = 16

#End Region

    ''' <summary>
    ''' Background layer. It is added to the grid first, so it is drawn underneath the overlay.
    ''' </summary>
    Private WithEvents _dayActivityChartControlInner As New ChartControlInner()
    ''' <summary>
    ''' Input layer. It is added last, so it is drawn on top and receives mouse events over the
    ''' chart.
    ''' </summary>
    Private WithEvents _dayActivityChartSelectionOverlayControlInner As New DayActivityChartSelectionOverlayControlInner()

    ''' <summary>
    ''' A new Marks value replaces the background layer's list, whose setter schedules a repaint. It
    ''' also re-evaluates whether the overlay may take mouse input.
    ''' </summary>
    Public Shared ReadOnly MarksProperty As DependencyProperty =
        DependencyProperty.Register("Marks", GetType(List(Of Mark)), GetType(ChartControl),
                                    New PropertyMetadata(
                                       Sub(o, args)
                                           CType(o, ChartControl)._dayActivityChartControlInner.Marks = CType(args.NewValue, List(Of Mark))
                                           CType(o, ChartControl).UpdateSelectionOverlayControlVisibility()
                                       End Sub))

    Public Property Marks As List(Of Mark)
        Get
            Return GetValue(MarksProperty)
        End Get
        Set(value As List(Of Mark))
            SetValue(MarksProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Forwards the new list to the background layer, whose setter schedules a repaint.
    ''' </summary>
    Public Shared ReadOnly BatteryEventsProperty As DependencyProperty =
        DependencyProperty.Register("BatteryEvents", GetType(List(Of BatteryEvent)), GetType(ChartControl),
                                    New PropertyMetadata(
                                       Sub(o, args)
                                           CType(o, ChartControl)._dayActivityChartControlInner.BatteryEvents = CType(args.NewValue, List(Of BatteryEvent))
                                       End Sub))

    Public Property BatteryEvents As List(Of BatteryEvent)
        Get
            Return GetValue(BatteryEventsProperty)
        End Get
        Set(value As List(Of BatteryEvent))
            SetValue(BatteryEventsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Forwards the flag to the background layer. Icons are drawn only while it is True.
    ''' </summary>
    Public Shared ReadOnly ShowBatteryEventsProperty As DependencyProperty =
        DependencyProperty.Register("ShowBatteryEvents", GetType(Boolean), GetType(ChartControl),
                                    New PropertyMetadata(
                                       Sub(o, args)
                                           CType(o, ChartControl)._dayActivityChartControlInner.ShowBatteryEvents = CType(args.NewValue, Boolean)
                                       End Sub))

    Public Property ShowBatteryEvents As Boolean
        Get
            Return GetValue(ShowBatteryEventsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowBatteryEventsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' New values reach the overlay through the shared callback below, and the overlay repaints.
    ''' </summary>
    Public Shared ReadOnly HourRangesToHighlightProperty As DependencyProperty =
        DependencyProperty.Register("HourRangesToHighlight", GetType(List(Of HourRangeHighlight)), GetType(ChartControl), New PropertyMetadata(AddressOf OnHourRangesToHighlightPropertyChangedCallBack))

    ''' <summary>
    ''' This menu becomes the control's ContextMenu while the pointer is over a highlighted range;
    ''' GeneralContextMenu is used everywhere else. Neither menu has a default value.
    ''' </summary>
    Public Shared ReadOnly HourRangeContextMenuProperty As DependencyProperty =
        DependencyProperty.Register("HourRangeContextMenu", GetType(ContextMenu), GetType(ChartControl), New PropertyMetadata(Nothing))

    Public Shared ReadOnly GeneralContextMenuProperty As DependencyProperty =
        DependencyProperty.Register("GeneralContextMenu", GetType(ContextMenu), GetType(ChartControl), New PropertyMetadata(Nothing))

    Public Property HourRangesToHighlight As List(Of HourRangeHighlight)
        Get
            Return GetValue(HourRangesToHighlightProperty)
        End Get
        Set(value As List(Of HourRangeHighlight))
            SetValue(HourRangesToHighlightProperty, value)
        End Set
    End Property

    Public Property HourRangeContextMenu As ContextMenu
        Get
            Return GetValue(HourRangeContextMenuProperty)
        End Get
        Set(value As ContextMenu)
            SetValue(HourRangeContextMenuProperty, value)
        End Set
    End Property

    Public Property GeneralContextMenu As ContextMenu
        Get
            Return GetValue(GeneralContextMenuProperty)
        End Get
        Set(value As ContextMenu)
            SetValue(GeneralContextMenuProperty, value)
        End Set
    End Property

    Private Shared Sub OnHourRangesToHighlightPropertyChangedCallBack(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(sender, ChartControl).RefreshSelectionOverlayControlHighlights()
    End Sub

    Private Sub RefreshSelectionOverlayControlHighlights()
        _dayActivityChartSelectionOverlayControlInner.HourRangesToHighlight = HourRangesToHighlight
    End Sub

    Private Sub UpdateSelectionOverlayControlVisibility()
        ' The overlay is enabled only when Marks holds at least one mark. A disabled WPF element
        ' receives no mouse input, so hovering and selecting are off when the list is empty or
        ' null.
        _dayActivityChartSelectionOverlayControlInner.IsEnabled = Marks IsNot Nothing AndAlso Marks.Any()
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

        ' Binds Height to this control's own ActualWidth so the chart stays square. Both layers
        ' rely on this, because they use half the width as the center's Y coordinate and as the
        ' base radius.
        Dim heightBinding As New Binding("ActualWidth") With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.Self)
        }
        BindingOperations.SetBinding(Me, FrameworkElement.HeightProperty, heightBinding)

        ' Order matters: the second child is drawn above the first and is hit-tested first.
        Children.Add(_dayActivityChartControlInner)
        Children.Add(_dayActivityChartSelectionOverlayControlInner)
    End Sub

    ''' <summary>
    ''' Delegates to the overlay's geometry, so the point is read in the overlay's coordinates and
    ''' the result is a decimal hour in [0, 24).
    ''' </summary>
    Public Function GetDecimalHourFromPoint(point As Point) As Double
        Return _dayActivityChartSelectionOverlayControlInner.GetHourFromMousePosition(point)
    End Function

    ''' <summary>
    ''' Swaps the menu each time the overlay reports IsOverHourRange, which happens on every mouse
    ''' move. As a result, a right-click on a highlighted range opens HourRangeContextMenu.
    ''' </summary>
    Private Sub SelectionOverlayControl_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _dayActivityChartSelectionOverlayControlInner.PropertyChanged
        If e.PropertyName = "IsOverHourRange" Then
            If _dayActivityChartSelectionOverlayControlInner.IsOverHourRange Then
                ContextMenu = HourRangeContextMenu
            Else
                ContextMenu = GeneralContextMenu
            End If
        End If
    End Sub

#Region "Chart Inner Control"

    ''' <summary>
    ''' Re-raised with this control as sender, after every render of the background layer.
    ''' </summary>
    Private Sub DayActivityChartControlInner_OnRefreshed(sender As Object, e As EventArgs) Handles _dayActivityChartControlInner.OnRefreshed
        RaiseEvent OnRefreshed(Me, e)
    End Sub
    Public Event OnRefreshed As EventHandler(Of EventArgs)

    Private Sub DayActivityChartControlInner_OnHourRangeSelected(sender As Object, e As HourRangeSelectedEventArgs) Handles _dayActivityChartSelectionOverlayControlInner.OnHourRangeSelected
        RaiseEvent OnHourRangeSelected(Me, e)
    End Sub

    Private Sub DayActivityChartControlInner_OnHourMouseOver(sender As Object, e As HourMouseOverEventArgs) Handles _dayActivityChartSelectionOverlayControlInner.OnHourMouseOver
        RaiseEvent OnHourMouseOver(Me, e)
    End Sub

    Public Event OnHourMouseOver As EventHandler(Of HourMouseOverEventArgs)
    Public Event OnHourRangeSelected As EventHandler(Of HourRangeSelectedEventArgs)

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Immutable description of a span of decimal hours to tint on the ring, plus the brush and pen
    ''' used to fill and outline it. The overlay treats From and To as inclusive bounds in hover
    ''' tests. It paints HighPriority ranges last. Ranges with HighlightOnlyOnMouseOver are painted
    ''' only while the hovered hour or a drag selection touches them.
    ''' </summary>
    Public Class HourRangeHighlight
        Public Sub New(from As Double, [to] As Double, color As Color, highlightOnlyOnMouseOver As Boolean, highPriority As Boolean)
            Me._From = from
            Me._To = [to]
            Me._Color = color
            Me._HighlightOnlyOnMouseOver = highlightOnlyOnMouseOver
            Me._HighPriority = highPriority
            ' The fill is the color at 20% opacity and the outline is a 2-pixel pen in the full
            ' color. Both are frozen, so they can be shared across threads and cannot be changed
            ' afterwards.
            Me._FillBrush = New SolidColorBrush(color)
            Me.FillBrush.Opacity = 0.2
            Me.FillBrush.Freeze()

            Me._StrokePen = New Pen(New SolidColorBrush(color), 2)
            Me.StrokePen.Freeze()
        End Sub

        ''' <summary>
        ''' Uses the caller's brush and pen as given and does not freeze them.
        ''' </summary>
        Public Sub New(from As Double, [to] As Double, brush As Brush, pen As Pen, highlightOnlyOnMouseOver As Boolean, highPriority As Boolean)
            Me._From = from
            Me._To = [to]
            Me._Color = Color
            Me._HighlightOnlyOnMouseOver = highlightOnlyOnMouseOver
            Me._HighPriority = highPriority
            Me._FillBrush = brush
            Me._StrokePen = pen
        End Sub

        Public ReadOnly Property From As Double
            Get
                Return _From
            End Get
        End Property
        Private _From As Double

        Public ReadOnly Property [To] As Double
            Get
                Return _To
            End Get
        End Property
        Private _To As Double

        Public ReadOnly Property Color As Color
            Get
                Return _Color
            End Get
        End Property
        Private _Color As Color

        Public ReadOnly Property HighlightOnlyOnMouseOver As Boolean
            Get
                Return _HighlightOnlyOnMouseOver
            End Get
        End Property
        Private _HighlightOnlyOnMouseOver As Boolean

        Public ReadOnly Property HighPriority As Boolean
            Get
                Return _HighPriority
            End Get
        End Property
        Private _HighPriority As Boolean

        Public ReadOnly Property FillBrush As Brush
            Get
                Return _FillBrush
            End Get
        End Property
        Private _FillBrush As Brush

        Public ReadOnly Property StrokePen As Pen
            Get
                Return _StrokePen
            End Get
        End Property
        Private _StrokePen As Pen
    End Class

    ''' <summary>
    ''' A range drawn with a tiled hatch image for both its fill and its outline. The overlay draws
    ''' no end separators for this type.
    ''' </summary>
    Public Class DisabledHourRangeHighlight
        Inherits HourRangeHighlight

        Public Sub New(from As Double, [to] As Double)
            MyBase.New(from, [to], GetImageBrush(), GetPen(), False, False)
        End Sub

        Private Shared Function GetImageBrush() As ImageBrush

            ' Tiles the image in 16-by-16 cells in absolute pixels at its natural size. The
            ' pattern therefore keeps the same scale however large the range is.
            Dim diagonalLinesBrushImageBrush As New ImageBrush(PrisaVio.WPF.ResourcesHelper.LoadBitmapFromResource("excluded_background.png", Nothing)) With {
                .Stretch = Stretch.None,
                .TileMode = TileMode.Tile,
                .Viewport = New Rect(0, 0, 16, 16),
                .ViewportUnits = BrushMappingMode.Absolute
                }
            diagonalLinesBrushImageBrush.Freeze()

            Return diagonalLinesBrushImageBrush
        End Function

        Private Shared Function GetPen() As Pen
            ' Builds a separate brush instance for the 2-pixel outline pen.
            Dim patternBrush As ImageBrush = GetImageBrush()
            Dim patternPen As Pen = New Pen(patternBrush, 2)
            patternPen.Freeze()

            Return patternPen
        End Function
    End Class

#End Region

#Region "Day Activity Chart - Inner Main Chart Control"
    ''' <summary>
    ''' The inner-most control used to render the background chart.
    ''' </summary>
    Private Class ChartControlInner
        Inherits FrameworkElement

#Region "Static Members"

        ''' <summary>
        ''' Opacity masks for the two battery event icons. The shared constructor loads them once.
        ''' </summary>
        Private Shared _batteryImageMask As ImageSource
        Private Shared _pluggedInImageMask As ImageSource

        ''' <summary>
        ''' Brush that tints the battery icons. It is rebuilt from the BatteryColor setting whenever
        ''' that setting changes.
        ''' </summary>
        Private Shared _batteryColorBrush As SolidColorBrush

        ''' <summary>
        ''' Loads a PNG from the application's Resources folder through a pack URI and decodes it at
        ''' 24 by 24 pixels. That matches the size of the icon square it masks.
        ''' </summary>
        Private Shared Function LoadImage(imageName As String)
            Dim bi As BitmapImage = New BitmapImage()
            bi.BeginInit()
            bi.UriSource = New Uri($"pack://application:,,,/PrisaVio;component/Resources/{imageName}.png", UriKind.RelativeOrAbsolute)
            bi.DecodePixelWidth = 24
            bi.DecodePixelHeight = 24
            bi.EndInit()
            Return bi
        End Function

        Private Shared Sub RefreshBatteryColorBrush()
            _batteryColorBrush = New SolidColorBrush(CType(ColorConverter.ConvertFromString(My.Settings.BatteryColor), Color))
        End Sub

        ''' <summary>
        ''' Tick pens: 2 pixels wide for hour and half-hour ticks, 1 pixel for the ticks between
        ''' them.
        ''' </summary>
        Private Shared ReadOnly _fullWidthPen As Pen = New Pen(Brushes.DimGray, 2)
        Private Shared ReadOnly _halfWidthPen As Pen = New Pen(Brushes.DimGray, 1)

        Private Shared ReadOnly _whitePen As Pen = New Pen(Brushes.White, CENTER_WHITE_STROKE_THICKNESS)

        Private Shared ReadOnly _blueColor As Color = CType(ColorConverter.ConvertFromString("#4158B1"), Color)
        Private Shared ReadOnly _greenColor As Color = CType(ColorConverter.ConvertFromString("#006D3D"), Color)
        Private Shared ReadOnly _redColor As Color = CType(ColorConverter.ConvertFromString("#BA1A1A"), Color)

        ''' <summary>
        ''' Mark pens keyed first by mark size, then by alpha from 0 to 255. RefreshMarkPens
        ''' replaces the whole table at once.
        ''' </summary>
        Private Shared _markPens As New Dictionary(Of Mark.MarkSize, Dictionary(Of Integer, Pen))

        ''' <summary>
        ''' Builds 3 x 256 frozen pens in the current vibration color, one for each size and alpha
        ''' level. They go into a new dictionary that is swapped in at the end, so rendering never
        ''' sees a half-built table. Small and medium marks get 1-pixel pens and large marks get
        ''' 6-pixel pens.
        ''' </summary>
        Private Shared Sub RefreshMarkPens()
            Dim vibrationColor As Color = CType(ColorConverter.ConvertFromString(My.Settings.VibrationColor), Color)
            Dim newMarkPens As New Dictionary(Of Mark.MarkSize, Dictionary(Of Integer, Pen))

            For Each size As Mark.MarkSize In {Mark.MarkSize.Small, Mark.MarkSize.Medium, Mark.MarkSize.Large}
                newMarkPens.Add(size, New Dictionary(Of Integer, Pen))

                Dim penThickness As Double
                Select Case size
                    Case Mark.MarkSize.Small, Mark.MarkSize.Medium
                        penThickness = 1
                    Case Mark.MarkSize.Large
                        penThickness = 6
                    Case Else
                        Throw New NotSupportedException()
                End Select

                ' Pre-compute a "palette" of colors that will be used depending on the opacity value of each mark. Each
                ' possible value (256 possible values in total) is encoded into the color's alpha channel
                newMarkPens(size) = New Dictionary(Of Integer, Pen)()
                ' The loop counter is both the alpha byte and the dictionary key. This matches the
                ' Opacity * 255 lookup in RenderToDrawingContext.
                For counter As Integer = 0 To 255
                    Dim colorKey As Color = Color.FromArgb(counter, vibrationColor.R, vibrationColor.G, vibrationColor.B)

                    Dim markBrush = New SolidColorBrush(colorKey)
                    markBrush.Freeze()

                    Dim markPen = New Pen(markBrush, penThickness)
                    markPen.Freeze()

                    newMarkPens(size)(counter) = markPen
                Next
            Next

            _markPens = newMarkPens
        End Sub

        ''' <summary>
        ''' Radial half-lengths of the three mark sizes before they are scaled by opacity. After a
        ''' mark's rotation, local Y points outward from the center.
        ''' </summary>
        Private Shared ReadOnly _markSmallStartPoint As New Point(0, -13)
        Private Shared ReadOnly _markSmallEndPoint As New Point(0, 13)
        Private Shared ReadOnly _markMediumStartPoint As New Point(0, -30)
        Private Shared ReadOnly _markMediumEndPoint As New Point(0, 30)
        Private Shared ReadOnly _markLargeStartPoint As New Point(0, -45)
        Private Shared ReadOnly _markLargeEndPoint As New Point(0, 45)

        Private Shared ReadOnly _point0 As New Point(0, 0)

        ''' <summary>
        ''' Runs once per type. It builds the shared pens and brush, loads the icon masks, and keeps
        ''' the pens and brush in step with the settings for the rest of the process. This handler
        ''' only updates shared state; each instance repaints through its own handler.
        ''' </summary>
        Shared Sub New()
            ' Keep the rings always up to date with user's settings
            AddHandler My.Settings.PropertyChanged, Sub(sender As Object, args As System.ComponentModel.PropertyChangedEventArgs)
                                                        If args.PropertyName = "VibrationColor" Then
                                                            RefreshMarkPens()
                                                        ElseIf args.PropertyName = "BatteryColor" Then
                                                            RefreshBatteryColorBrush()
                                                        End If
                                                    End Sub
            RefreshMarkPens()
            RefreshBatteryColorBrush()

            _batteryImageMask = LoadImage("battery_mask")
            _pluggedInImageMask = LoadImage("power_mask")
        End Sub

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Stretches to fill the grid cell, and snaps to device pixels so the 1- and 2-pixel ticks
        ''' stay crisp.
        ''' </summary>
        Public Sub New()
            UseLayoutRounding = True
            SnapsToDevicePixels = True
            HorizontalAlignment = HorizontalAlignment.Stretch
            VerticalAlignment = VerticalAlignment.Stretch

            _fullWidthPen.Freeze()
            _halfWidthPen.Freeze()
            _whitePen.Freeze()
        End Sub
        Public Event OnRefreshed As EventHandler(Of EventArgs)

        ''' <summary>
        ''' Loaded can be raised more than once, for example after the control moves in the tree.
        ''' Removing the handler before adding it keeps a single subscription.
        ''' </summary>
        Private Sub OnLoaded(sender As Object, e As EventArgs) Handles Me.Loaded
            ' Keep the chart always up to date with user's settings while it is loaded
            RemoveHandler My.Settings.PropertyChanged, AddressOf OnSettingsPropertyChanged
            AddHandler My.Settings.PropertyChanged, AddressOf OnSettingsPropertyChanged
        End Sub

        ''' <summary>
        ''' Dropping the handler on unload stops the settings object from holding a reference to
        ''' this control.
        ''' </summary>
        Private Sub OnUnloaded(sender As Object, e As EventArgs) Handles Me.Unloaded
            RemoveHandler My.Settings.PropertyChanged, AddressOf OnSettingsPropertyChanged
        End Sub

        ''' <summary>
        ''' InvalidateVisual only schedules a render. By the time OnRender runs, the shared handler,
        ''' which was subscribed earlier, has already rebuilt the pens or brush for the same change.
        ''' </summary>
        Private Sub OnSettingsPropertyChanged(sender As Object, args As System.ComponentModel.PropertyChangedEventArgs)
            If args.PropertyName = "VibrationColor" OrElse args.PropertyName = "BatteryColor" Then
                InvalidateVisual()
            End If
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Each of these setters stores the new value and schedules a repaint. The renderer draws a
        ''' null list as empty.
        ''' </summary>
        Public Property Marks As List(Of Mark)
            Get
                Return _marks
            End Get
            Set(value As List(Of Mark))
                _marks = value

                InvalidateVisual()
            End Set
        End Property
        Private _marks As New List(Of Mark)

        Public Property ShowBatteryEvents As Boolean
            Get
                Return _showBatteryEvents
            End Get
            Set(value As Boolean)
                _showBatteryEvents = value

                InvalidateVisual()
            End Set
        End Property
        Private _showBatteryEvents As Boolean

        Public Property BatteryEvents As List(Of BatteryEvent)
            Get
                Return _batteryEvents
            End Get
            Set(value As List(Of BatteryEvent))
                _batteryEvents = value

                InvalidateVisual()
            End Set
        End Property
        Private _batteryEvents As New List(Of BatteryEvent)

        ''' <summary>
        ''' Uses the font of the hosting window, or of the main window when no Window is found among
        ''' the visual ancestors. With neither available, it returns a Segoe UI typeface without
        ''' caching it, so a later call tries the windows again.
        ''' </summary>
        Private ReadOnly Property Typeface As Typeface
            Get
                If _typeFace Is Nothing Then
                    Dim parentWindow As Window = GetParentWindow(Me)
                    If parentWindow Is Nothing Then
                        parentWindow = Application.Current.MainWindow
                    End If

                    If parentWindow Is Nothing Then
                        Return New Typeface("Segoe UI")
                    Else
                        _typeFace = New Typeface(parentWindow.FontFamily, parentWindow.FontStyle, parentWindow.FontWeight, parentWindow.FontStretch)
                    End If
                End If

                Return _typeFace
            End Get
        End Property
        Private _typeFace As Typeface

        ''' <summary>
        ''' Walks up the visual tree recursively and returns the first Window ancestor. It returns
        ''' Nothing when it reaches the root without finding one.
        ''' </summary>
        Private Shared Function GetParentWindow(child As DependencyObject) As Window
            Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)

            If parentObject Is Nothing Then
                Return Nothing
            End If

            Dim parentWindowControl As Window = TryCast(parentObject, Window)

            If parentWindowControl IsNot Nothing Then
                Return parentWindowControl
            Else
                Return GetParentWindow(parentObject)
            End If
        End Function

#End Region

        ''' <summary>
        ''' Labels 1 to 24, built on first use with whatever typeface is available at that moment
        ''' and then kept. A later font change on the window is therefore not picked up.
        ''' </summary>
        Private ReadOnly Property HourLabels As Dictionary(Of Integer, FormattedText)
            Get
                If _hourLabels Is Nothing Then
                    _hourLabels = New Dictionary(Of Integer, FormattedText)
                    For hour As Integer = 1 To 24
                        Dim hourText As FormattedText = New FormattedText(
                               hour.ToString(),
                               CultureInfo.InvariantCulture,
                               FlowDirection.LeftToRight,
                               Typeface,
                               HOURS_LABEL_FONT_SIZE,
                               Brushes.DimGray)

                        _hourLabels.Add(hour, hourText)
                    Next
                End If
                Return _hourLabels
            End Get
        End Property
        Private _hourLabels As Dictionary(Of Integer, FormattedText)

        ''' <summary>
        ''' The "30" half-hour label, built once with the typeface available at first use.
        ''' </summary>
        Private ReadOnly Property FormattedText30 As FormattedText
            Get
                If _formattedText30 Is Nothing Then
                    _formattedText30 = New FormattedText(
                        "30",
                        CultureInfo.InvariantCulture,
                        FlowDirection.LeftToRight,
                       Typeface,
                        THIRTY_MINS_FONT_SIZE,
                        Brushes.DimGray)
                End If
                Return _formattedText30
            End Get
        End Property
        Private _formattedText30 As FormattedText

#Region "Rendering"

        ''' <summary>
        ''' Paints the dial around the control's center, in this order: a white disc, two ring
        ''' outlines, hour labels, ticks, a white band, "30" markers, marks, then battery icons if
        ''' enabled. Each element follows the same pattern. First rotate by angle + 180, which turns
        ''' the downward local +Y axis toward the hour with hour 0 at the top. Then translate
        ''' outward along that axis. For text and icons, finally rotate back by the inverse angle so
        ''' they stay upright. Every push is matched by a pop.
        ''' </summary>
        Private Sub RenderToDrawingContext(drawingContext As DrawingContext)
            ' For width 400 this gives a midline radius of 150, an inner radius of 115 and an
            ' outer radius of 185. Height is not used because the parent keeps the control square.
            Dim radiusMax As Double = (ActualWidth / 2) - ChartControl.MARGIN
            Dim radiusInnerCircle As Double = radiusMax - HALF_THICKNESS
            Dim radiusOuterCircle As Double = radiusMax + HALF_THICKNESS

            Dim halfWidth As Double = ActualWidth / 2
            Dim halfHeight As Double = ActualHeight / 2

            drawingContext.PushTransform(New TranslateTransform(halfWidth, halfHeight))

            drawingContext.DrawEllipse(Brushes.White, Nothing, New Point(0, 0), radiusOuterCircle, radiusOuterCircle)
            drawingContext.DrawEllipse(Brushes.Transparent, _fullWidthPen, _point0, radiusInnerCircle, radiusInnerCircle)
            drawingContext.DrawEllipse(Brushes.Transparent, _fullWidthPen, _point0, radiusOuterCircle, radiusOuterCircle)

            ' Equals THICKNESS (70), so each tick starts at the inner circle and spans the whole
            ' ring.
            Dim lineLength As Integer = CType(radiusOuterCircle - radiusInnerCircle, Integer)

            Dim lineEndPoint As Point = New Point(0, lineLength)

            Dim radiusInnerCircleTransform As TranslateTransform = New TranslateTransform(0, radiusInnerCircle)
            radiusInnerCircleTransform.Freeze()

            ' Hour labels sit MARGIN inside the ring midline, which is 15 inside the inner edge.
            Dim textTransform As TranslateTransform = New TranslateTransform(0, radiusMax - ChartControl.MARGIN)
            textTransform.Freeze()
            For hour As Integer = 1 To 24
                ' Hour 6 gives 90 degrees. Adding 180 turns the downward local axis to the right,
                ' so 6 lands at the three o'clock position, hours run clockwise, and 24 sits at
                ' the top.
                Dim angle As Double = hour / 24 * 360

                drawingContext.PushTransform(New RotateTransform(angle + 180))
                drawingContext.PushTransform(textTransform)
                drawingContext.PushTransform(New RotateTransform(-angle - 180))
                Dim hourLabel As FormattedText = HourLabels(hour)
                drawingContext.DrawText(hourLabel, New Point(-hourLabel.Width / 2, -hourLabel.Height / 2))
                drawingContext.Pop()
                drawingContext.Pop()
                drawingContext.Pop()

                ' Seven ticks per hour, 2.5 degrees (ten minutes) apart. Step 6 of one hour falls
                ' on step 0 of the next, so each hour tick is drawn twice. Steps 0, 3 and 6 are
                ' the hour and half-hour ticks and use the wider pen.
                For tenMinuteStep As Integer = 0 To 6
                    Dim segmentAngle As Double = angle + 2.5F * tenMinuteStep

                    drawingContext.PushTransform(New RotateTransform(segmentAngle + 180))
                    drawingContext.PushTransform(radiusInnerCircleTransform)
                    Dim tickPen As Pen
                    If {0, 3, 6}.Contains(tenMinuteStep) Then
                        tickPen = _fullWidthPen
                    Else
                        tickPen = _halfWidthPen
                    End If

                    drawingContext.DrawLine(tickPen, _point0, lineEndPoint)
                    drawingContext.Pop()
                    drawingContext.Pop()
                Next
            Next

            ' This band is centered on the ring midline and is 30 wide. It covers the middle of
            ' every tick and leaves 20-pixel stubs at the inner and outer edges.
            drawingContext.DrawEllipse(Brushes.Transparent, _whitePen, _point0, (radiusInnerCircle + radiusOuterCircle) / 2, (radiusInnerCircle + radiusOuterCircle) / 2)

            ' Steps through 0.5, 1.5, ... 23.5, which gives one "30" label per half hour.
            For tenMinuteStep As Double = 0.5 To 23.5
                Dim angle As Double = tenMinuteStep / 24 * 360

                drawingContext.PushTransform(New RotateTransform(angle + 180))
                drawingContext.PushTransform(New TranslateTransform(0, radiusInnerCircle + THIRTY_MINS_OFFSET))
                drawingContext.PushTransform(New RotateTransform(-angle - 180))
                ' A white disc with radius THIRTY_MINS_WHITE_PADDING_DIAMETER clears the tick
                ' behind the label.
                drawingContext.DrawEllipse(Brushes.White, Nothing, _point0, THIRTY_MINS_WHITE_PADDING_DIAMETER, THIRTY_MINS_WHITE_PADDING_DIAMETER)
                drawingContext.DrawText(FormattedText30, New Point(-FormattedText30.Width / 2, -FormattedText30.Height / 2))
                drawingContext.Pop()
                drawingContext.Pop()
                drawingContext.Pop()
            Next

            ' Draw marks
            Dim marksTransform As New TranslateTransform(0, radiusMax - ChartControl.MARGIN)
            marksTransform.Freeze()
            ' Mark.Angle is used directly as degrees. Each mark is a radial line centered on the
            ' hour-label radius; its half-length is the size's base length times Opacity, and its
            ' pen alpha is Opacity * 255. For a medium mark with Opacity 0.5, the line runs from
            ' -15 to 15 and the pen key is CType(127.5) = 128, because VB rounds halves to even. A
            ' size outside the three known ones throws.
            For Each currentMark As Mark In If(Marks, New List(Of Mark)())
                drawingContext.PushTransform(New RotateTransform(currentMark.Angle + 180))
                drawingContext.PushTransform(marksTransform)

                Dim startPoint As Point
                Dim endPoint As Point

                Select Case currentMark.Size
                    Case Mark.MarkSize.Small
                        startPoint = New Point(_markSmallStartPoint.X, _markSmallStartPoint.Y)
                        endPoint = New Point(_markSmallEndPoint.X, _markSmallEndPoint.Y)
                    Case Mark.MarkSize.Medium
                        startPoint = New Point(_markMediumStartPoint.X, _markMediumStartPoint.Y)
                        endPoint = New Point(_markMediumEndPoint.X, _markMediumEndPoint.Y)
                    Case Mark.MarkSize.Large
                        startPoint = New Point(_markLargeStartPoint.X, _markLargeStartPoint.Y)
                        endPoint = New Point(_markLargeEndPoint.X, _markLargeEndPoint.Y)
                    Case Else
                        Throw New NotSupportedException()
                End Select

                startPoint.Y = startPoint.Y * currentMark.Opacity
                endPoint.Y = endPoint.Y * currentMark.Opacity
                drawingContext.DrawLine(_markPens(currentMark.Size)(CType(currentMark.Opacity * 255, Integer)), startPoint, endPoint)
                drawingContext.Pop()
                drawingContext.Pop()
            Next

            If _showBatteryEvents Then
                ' Subtracting the negative offset places the icons at radiusMax + 60, outside the
                ' outer edge.
                Dim batteryIconTransform As New TranslateTransform(0, radiusMax - BATTERY_POWER_ICON_OFFSET)
                batteryIconTransform.Freeze()

                For Each currentBatteryEvent As BatteryEvent In If(BatteryEvents, New List(Of BatteryEvent))
                    ' The timestamp maps to an angle the same way the hour labels do.
                    Dim angle As Double = currentBatteryEvent.TimeStampAsDecimalHour / 24 * 360

                    drawingContext.PushTransform(New RotateTransform(angle + 180))
                    drawingContext.PushTransform(batteryIconTransform)
                    drawingContext.PushTransform(New RotateTransform(-angle - 180))

                    Dim imageOpacityMask As ImageSource
                    ' Only the two known event types have an icon. Any other type throws
                    ' NotSupportedException.
                    If currentBatteryEvent.EventType = BatteryEvent.BatteryEventType.OnBattery Then
                        imageOpacityMask = _batteryImageMask
                    ElseIf currentBatteryEvent.EventType = BatteryEvent.BatteryEventType.PluggedIn Then
                        imageOpacityMask = _pluggedInImageMask
                    Else
                        Throw New NotSupportedException()
                    End If

                    ' A white disc of radius 12 backs the icon. Then a 24-by-24 square in the
                    ' battery color is drawn through the image's opacity mask, so only the icon's
                    ' shape shows, tinted by the setting.
                    drawingContext.DrawEllipse(Brushes.White, Nothing, New Point(0, 0), 12, 12)
                    drawingContext.PushOpacityMask(New ImageBrush(imageOpacityMask))

                    drawingContext.DrawRectangle(_batteryColorBrush, Nothing, New Rect(-12, -12, 24, 24))
                    drawingContext.Pop()

                    drawingContext.Pop()
                    drawingContext.Pop()
                    drawingContext.Pop()
                Next
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Raises OnRefreshed after every render, not only after the data changes.
        ''' </summary>
        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            MyBase.OnRender(drawingContext)

            RenderToDrawingContext(drawingContext)

            RaiseEvent OnRefreshed(Me, EventArgs.Empty)
        End Sub

    End Class

#End Region

#Region "Day Activity Chart - Inner Selection Overlay Control"

    ''' <summary>
    ''' Transparent input layer over the dial. Mouse moves and presses become a hovered hour and a
    ''' pending selection, painted as a yellow radial line, time labels and a yellow ring sector.
    ''' Releasing any button reports the selection and then clears it. This layer also paints the
    ''' highlighted ranges supplied by the parent.
    ''' </summary>
    Private Class DayActivityChartSelectionOverlayControlInner
        Inherits FrameworkElement
        Implements ComponentModel.INotifyPropertyChanged

#Region "Initialization"

        Public Sub New()
            UseLayoutRounding = True
            SnapsToDevicePixels = True
            ' Starts disabled. The parent enables it once there is at least one mark.
            IsEnabled = False
            HorizontalAlignment = HorizontalAlignment.Stretch
            VerticalAlignment = VerticalAlignment.Stretch

            _selectionBrush.Freeze()
            _selectionPen.Freeze()
        End Sub

        ''' <summary>
        ''' Keeps the hover state and its drawing while the parent's context menu is open. The cast
        ''' assumes this element is a direct child of a ChartControl.
        ''' </summary>
        Private Sub OnChartMouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
            Dim parentControl As ChartControl = CType(Parent, ChartControl)
            If parentControl.ContextMenu IsNot Nothing AndAlso parentControl.ContextMenu.IsOpen Then Return

            Cursor = Nothing
            _currentMouseOverHour = Nothing

            RaiseEvent OnHourMouseOver(Me, New HourMouseOverEventArgs(Nothing))

            InvalidateVisual()
        End Sub

#End Region

        ''' <summary>
        ''' The setter schedules a repaint. A null list draws no highlights and never counts as
        ''' hovered.
        ''' </summary>
        Public Property HourRangesToHighlight As List(Of HourRangeHighlight)
            Get
                Return _hourRangesToHighlight
            End Get
            Set(value As List(Of HourRangeHighlight))
                _hourRangesToHighlight = value
                InvalidateVisual()
            End Set
        End Property
        Private _hourRangesToHighlight As List(Of HourRangeHighlight)

        ''' <summary>
        ''' Raises PropertyChanged on every set, even when the value is unchanged. The parent
        ''' responds by choosing its context menu.
        ''' </summary>
        Public Property IsOverHourRange As Boolean
            Get
                Return _isOverHourRange
            End Get
            Set(value As Boolean)
                _isOverHourRange = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(IsOverHourRange)))
            End Set
        End Property
        Private _isOverHourRange As Boolean

#Region "Mouse Move"

        ''' <summary>
        ''' Finds the hour under the pointer and sets IsOverHourRange. It is True only inside the
        ''' ring and within some highlighted range, with inclusive bounds. Inside the ring, the
        ''' hover hour is updated, and the selection's end follows the pointer while the left button
        ''' is held. Outside the ring, the hover is cleared but any selection is kept.
        ''' </summary>
        Private Sub OnChartMouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
            Dim position As Point = e.GetPosition(Me)

            Dim hourUnderMouse As Double = GetHourFromMousePosition(position)
            IsOverHourRange = IsAreaClickable(position) AndAlso (_hourRangesToHighlight IsNot Nothing AndAlso _hourRangesToHighlight.Any(Function(h) h.From <= hourUnderMouse AndAlso hourUnderMouse <= h.To))

            If IsAreaClickable(position) Then
                Cursor = Cursors.Hand
                _currentMouseOverHour = hourUnderMouse

                RaiseEvent OnHourMouseOver(Me, New HourMouseOverEventArgs(_currentMouseOverHour))

                ' A drag that reaches this point without an earlier MouseDown here starts a
                ' selection at the current hour.
                If e.LeftButton = MouseButtonState.Pressed Then
                    If _currentSelectedHourRange Is Nothing Then
                        _currentSelectedHourRange = (hourUnderMouse, hourUnderMouse)
                    Else
                        _currentSelectedHourRange = (_currentSelectedHourRange.Value.Item1, hourUnderMouse)
                    End If
                End If
            Else
                Cursor = Nothing
                _currentMouseOverHour = Nothing

                RaiseEvent OnHourMouseOver(Me, New HourMouseOverEventArgs(Nothing))
            End If

            InvalidateVisual()
            e.Handled = True
        End Sub

#End Region

#Region "Selection"

        ''' <summary>
        ''' True when the distance from the center lies strictly between the inner and outer ring
        ''' radii, which are the same radii the background uses. For a 400 by 400 control, that
        ''' means between 115 and 185 from the center.
        ''' </summary>
        Private Function IsAreaClickable(position As Point) As Boolean
            Dim radiusFromMouse As Double = Math.Sqrt((ActualHeight / 2 - position.Y) ^ 2 + (ActualWidth / 2 - position.X) ^ 2)
            Dim radiusMax As Double = Math.Min(ActualHeight, ActualWidth) / 2 - ChartControl.MARGIN
            Dim radiusInnerCircle As Double = radiusMax - HALF_THICKNESS
            Dim radiusOuterCircle As Double = radiusMax + HALF_THICKNESS

            Return radiusInnerCircle < radiusFromMouse And radiusFromMouse < radiusOuterCircle
        End Function

        ''' <summary>
        ''' Pressing any button inside the ring starts a selection at the pressed hour, or moves the
        ''' end of a selection already in progress.
        ''' </summary>
        Private Sub OnChartMouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
            Dim position As Point = e.GetPosition(Me)

            If Not IsAreaClickable(position) Then Return

            Dim hourUnderMouse As Double = GetHourFromMousePosition(position)

            If _currentSelectedHourRange Is Nothing Then
                _currentSelectedHourRange = (hourUnderMouse, hourUnderMouse)
            Else
                _currentSelectedHourRange = (_currentSelectedHourRange.Value.Item1, hourUnderMouse)
            End If
            e.Handled = True

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Reports the selection with its ends sorted, plus a flag that is True when the released
        ''' button is the right one, then clears the selection. Because the ends are sorted, a
        ''' reported range never wraps past midnight: a drag from 23.5 to 0.5 is reported as 0.5 to
        ''' 23.5.
        ''' </summary>
        Private Sub OnChartMouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
            If _currentSelectedHourRange IsNot Nothing Then
                RaiseEvent OnHourRangeSelected(Me, New HourRangeSelectedEventArgs(
                                               Math.Min(_currentSelectedHourRange.Value.Item1, _currentSelectedHourRange.Value.Item2),
                                               Math.Max(_currentSelectedHourRange.Value.Item1, _currentSelectedHourRange.Value.Item2),
                                               e.ChangedButton = MouseButton.Right))
            End If

            _currentSelectedHourRange = Nothing

            Dim position As Point = e.GetPosition(Me)

            ' Only a left-button release inside the ring is marked handled. Every other release
            ' keeps routing to ancestors.
            If e.ChangedButton = MouseButton.Left AndAlso IsAreaClickable(position) Then
                e.Handled = True
            End If

            InvalidateVisual()
        End Sub

        Public Event OnHourMouseOver As EventHandler(Of HourMouseOverEventArgs)
        Public Event OnHourRangeSelected As EventHandler(Of HourRangeSelectedEventArgs)
        Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Rendering"

        Private ReadOnly _point0 As New Point(0, 0)

        ''' <summary>
        ''' Hour under the pointer. It is Nothing when the pointer is outside the ring or has left
        ''' the control.
        ''' </summary>
        Private _currentMouseOverHour As Double?
        ''' <summary>
        ''' Selection as (start hour, current end hour) in drag order, not sorted. It is Nothing
        ''' when no selection is in progress.
        ''' </summary>
        Private _currentSelectedHourRange As (Double, Double)?

        ''' <summary>
        ''' Yellow fill at 10% opacity and a 2-pixel yellow outline for the live selection. The
        ''' constructor freezes both.
        ''' </summary>
        Private ReadOnly _selectionBrush As SolidColorBrush = New SolidColorBrush(Colors.Yellow) With {.Opacity = 0.1}
        Private ReadOnly _selectionPen As Pen = New Pen(Brushes.Yellow, 2)

        ''' <summary>
        ''' Pen for the range end separators. It is drawn over a wider white line.
        ''' </summary>
        Private ReadOnly _hourRangeSeparatorPen As Pen = New Pen(Brushes.DarkSlateGray, 2)

        Private _typeFace As Typeface

        ''' <summary>
        ''' Uses the vector from the point to the center, with screen Y pointing down. For a
        ''' 400-square control, the point (200, 50) above the center gives Atan2(150, 0) = 90
        ''' degrees; adding 270 and taking Mod 360 gives 0, which is hour 0. A point to the right
        ''' gives 180 degrees, which becomes 90 and hour 6; a point below gives hour 12 and one to
        ''' the left gives hour 18. The result always lies in [0, 24).
        ''' </summary>
        Friend Function GetHourFromMousePosition(relativePosition As Point) As Double
            ' Calculate the angle to know the selected hour
            Dim angle As Double = Math.Atan2(ActualHeight / 2 - relativePosition.Y, ActualWidth / 2 - relativePosition.X)
            ' Since Atan2 returns a value from -pi to pi we need to adjust it to get a value from 0 to 2*pi
            angle = (angle * 180 / Math.PI + 360 - 90) Mod 360
            ' Convert the angle to decimal hour
            Return angle / 360 * 24
        End Function

        ''' <summary>
        ''' Paints in this order: a transparent hit area, the highlighted ranges with their
        ''' separators, the hover line and time labels around the center, and finally the selection
        ''' sector on top.
        ''' </summary>
        Private Sub RenderToDrawingContext(drawingContext As DrawingContext)
            ' Draw a transparent background so all the area is hot
            drawingContext.DrawRectangle(Brushes.Transparent, Nothing, New Rect(New Point(0, 0), RenderSize))

            ' Draw subtle overlay
            Dim radiusMax As Double = (ActualWidth / 2)
            ' Half the width serves as both center coordinates because the parent keeps the
            ' control square. Both ring variables hold the midline radius. Widening it by
            ' HALF_THICKNESS gives the same 115-to-185 band as the background for width 400, and
            ' Max(0, ...) keeps very small controls from producing negative radii.
            Dim halfWidth As Double = radiusMax
            Dim radiusInnerCircle As Double = (ActualWidth / 2) - ChartControl.MARGIN
            Dim radiusOuterCircle As Double = (ActualWidth / 2) - ChartControl.MARGIN
            Dim minRadius As Double = Math.Max(0, radiusInnerCircle - HALF_THICKNESS)
            Dim maxRadius As Double = Math.Max(0, radiusOuterCircle + HALF_THICKNESS)

            Dim lineLength As Integer = CType(maxRadius - minRadius, Integer)

            Dim lineEndPoint As Point = New Point(0, lineLength)

            Dim lineTransform As TranslateTransform = New TranslateTransform(0, minRadius)
            lineTransform.Freeze()

            ' OrderBy is stable and sorts False before True. High-priority ranges are therefore
            ' painted after, and over, the others, while ranges of equal priority keep their list
            ' order.
            If HourRangesToHighlight IsNot Nothing Then
                ' Draw higher priority highlighted regions last - they will overlap
                For Each highlightedRangeHighlight As HourRangeHighlight In HourRangesToHighlight.OrderBy(Function(h) h.HighPriority)
                    ' Mouse-over-only ranges are drawn in two cases. During a selection, they are
                    ' drawn unless both selection ends lie on the same side outside the range.
                    ' Without a selection, they are drawn when the hovered hour lies within From
                    ' and To inclusive. Otherwise they are skipped.
                    If highlightedRangeHighlight.HighlightOnlyOnMouseOver Then
                        If _currentSelectedHourRange IsNot Nothing Then
                            ' If user is selecting a range, only draw if it overlaps with the current highlight
                            If _currentSelectedHourRange.Value.Item1 < highlightedRangeHighlight.From AndAlso _currentSelectedHourRange.Value.Item2 < highlightedRangeHighlight.From Then Continue For
                            If _currentSelectedHourRange.Value.Item1 > highlightedRangeHighlight.To AndAlso _currentSelectedHourRange.Value.Item2 > highlightedRangeHighlight.To Then Continue For
                        ElseIf _currentMouseOverHour IsNot Nothing Then
                            ' Only draw if the current mouse position overlaps witht the current line highlight
                            If _currentMouseOverHour < highlightedRangeHighlight.From Then Continue For
                            If _currentMouseOverHour > highlightedRangeHighlight.To Then Continue For
                        Else
                            Continue For
                        End If
                    End If

                    ' Both the fill and the outline use the range's own brush and pen.
                    DrawHourRange(highlightedRangeHighlight.From, highlightedRangeHighlight.To, drawingContext, halfWidth, radiusMax, maxRadius, minRadius, highlightedRangeHighlight.FillBrush, highlightedRangeHighlight.StrokePen)

                    ' Draw a white line on each end of the highlighted range
                    If Not TypeOf highlightedRangeHighlight Is DisabledHourRangeHighlight AndAlso Not highlightedRangeHighlight.HighPriority Then DrawHourRangeSeparators(highlightedRangeHighlight.From, highlightedRangeHighlight.To, drawingContext, halfWidth, radiusMax, maxRadius, minRadius, _hourRangeSeparatorPen)
                Next
            End If

            ' Moves the origin to the center for the hover line and the labels. The sectors are
            ' drawn outside this transform because DrawHourRange takes the center explicitly.
            drawingContext.PushTransform(New TranslateTransform(halfWidth, radiusMax))

            ' The hover line runs across the ring from minRadius outward. It is hidden during a
            ' selection, which shows two end labels instead.
            If _currentMouseOverHour IsNot Nothing AndAlso _currentSelectedHourRange Is Nothing Then
                ' User is just hovering over
                Dim angle As Double? = _currentMouseOverHour / 24 * 360
                drawingContext.PushTransform(New RotateTransform(angle + 180))
                drawingContext.PushTransform(lineTransform)
                drawingContext.DrawLine(_selectionPen, _point0, lineEndPoint)
                drawingContext.Pop()
                drawingContext.Pop()

                DrawEventHourLabel(_currentMouseOverHour, drawingContext)
            End If

            If _currentSelectedHourRange IsNot Nothing Then
                ' User is selecting a range - display the selected values
                DrawEventHourLabel(_currentSelectedHourRange.Value.Item1, drawingContext)
                DrawEventHourLabel(_currentSelectedHourRange.Value.Item2, drawingContext)
            End If

            drawingContext.Pop()

            ' The selection sector is drawn last, so it lies over every highlight.
            If _currentSelectedHourRange IsNot Nothing Then
                DrawHourRange(_currentSelectedHourRange.Value.Item1, _currentSelectedHourRange.Value.Item2, drawingContext, halfWidth, radiusMax, maxRadius, minRadius, _selectionBrush, _selectionPen)
            End If
        End Sub

        ''' <summary>
        ''' Draws a time label in a bordered box near the control's edge, in the direction of the
        ''' given hour, kept upright; hour 13.75 shows as "13:45". distanceToTravel is the box's
        ''' half-extent along that direction. It is half the box's height at hours 0 and 12 and half
        ''' its width at hours 6 and 18, so the box sits just outside the same radius at every
        ''' angle. The final offset is half the width plus that distance, minus 10.
        ''' </summary>
        Private Sub DrawEventHourLabel(decimalHour As Double, drawingContext As DrawingContext)
            Dim angle As Double = decimalHour / 24 * 360

            Dim angleRad As Double = angle / 180 * Math.PI

            Dim labelText As FormattedText = New FormattedText(
               TimeSpan.FromHours(decimalHour).ToString("hh\:mm"),
               CultureInfo.InvariantCulture,
               FlowDirection.LeftToRight,
                Typeface,
               MOUSE_HOUR_LABEL_FONT_SIZE,
               Brushes.Black)
            ' Center alignment makes DrawText's X position the middle of the text, which is why
            ' the text is drawn at X 0 inside the box.
            labelText.TextAlignment = TextAlignment.Center

            Dim formattedTextWidth As Double = labelText.Width + 5
            Dim formattedTextHeight As Double = labelText.Height + 5
            Dim distanceToTravel As Double = Math.Abs(Math.Cos(angleRad)) * formattedTextHeight / 2 + Math.Abs(Math.Sin(angleRad)) * formattedTextWidth / 2

            ' move to center and display an hour label
            Dim textTransform As TranslateTransform = New TranslateTransform(0, (ActualWidth / 2) + distanceToTravel - 10)
            textTransform.Freeze()
            Dim labelOrigin As Point = New Point(-formattedTextWidth / 2, -formattedTextHeight / 2)
            drawingContext.PushTransform(New RotateTransform(angle + 180))
            drawingContext.PushTransform(textTransform)
            drawingContext.PushTransform(New RotateTransform(-angle - 180))
            Dim hourRec As Rect = New Rect(labelOrigin, New Size(formattedTextWidth, formattedTextHeight))
            drawingContext.DrawRectangle(Brushes.WhiteSmoke, New Pen(Brushes.Gray, 1), hourRec)
            drawingContext.DrawText(labelText, New Point(0, -formattedTextHeight / 2 + 1))
            drawingContext.Pop()
            drawingContext.Pop()
            drawingContext.Pop()
        End Sub

        ''' <summary>
        ''' Built once from the window returned by ExtensionModule.GetParentWindow, or from the main
        ''' window when that returns Nothing, and then cached.
        ''' </summary>
        Private ReadOnly Property Typeface As Typeface
            Get
                If _typeFace Is Nothing Then
                    Dim parentWindow As Window = ExtensionModule.GetParentWindow(Me)
                    If parentWindow Is Nothing Then
                        parentWindow = Application.Current.MainWindow
                    End If

                    _typeFace = New Typeface(parentWindow.FontFamily, parentWindow.FontStyle, parentWindow.FontWeight, parentWindow.FontStretch)
                End If

                Return _typeFace
            End Get
        End Property

        ''' <summary>
        ''' Fills and outlines the ring sector between two decimal hours around the given center.
        ''' Hours become radians minus a quarter turn, so hour 0 points up on screen. To is capped
        ''' at 23.99 because 24 lands on the same angle as 0, which would collapse a 0-to-24 range
        ''' into an empty arc instead of an almost full ring. The ends are sorted first, so argument
        ''' order does not matter.
        ''' </summary>
        Private Sub DrawHourRange(from As Double, [to] As Double, drawingContext As DrawingContext, halfWidth As Double, halfHeight As Double, maxRadius As Double, minRadius As Double, fillBrush As Brush, strokePen As Pen)
            Dim startAngleRad As Double = (from / 24 * 2 * Math.PI)
            If [to] >= 24 Then [to] = 23.99
            Dim stopAngleRad As Double = ([to] / 24 * 2 * Math.PI)

            startAngleRad -= (Math.PI / 2)
            stopAngleRad -= (Math.PI / 2)

            Dim largestAngle As Double = Math.Max(startAngleRad, stopAngleRad)
            Dim smallestAngle As Double = Math.Min(startAngleRad, stopAngleRad)

            Dim drawArcCenter As Point = New Point(halfWidth, halfHeight)
            Dim arcGeometry As System.Windows.Media.Geometry = GetArcGeometry(largestAngle, smallestAngle, drawArcCenter, maxRadius, minRadius)

            drawingContext.DrawGeometry(fillBrush, strokePen, arcGeometry)
        End Sub

        ''' <summary>
        ''' Draws a radial line at each end of a range, from the inner radius to 10 beyond the outer
        ''' radius. Each line is drawn twice: first with a 4-pixel white pen, then with separatorPen
        ''' on top. This gives the line a white outline that sets adjacent ranges apart.
        ''' </summary>
        Private Sub DrawHourRangeSeparators(from As Double, [to] As Double, drawingContext As DrawingContext, halfWidth As Double, halfHeight As Double, maxRadius As Double, minRadius As Double, separatorPen As Pen)
            Dim startAngleRad As Double = (from / 24 * 2 * Math.PI)
            Dim stopAngleRad As Double = ([to] / 24 * 2 * Math.PI)

            startAngleRad -= (Math.PI / 2)
            stopAngleRad -= (Math.PI / 2)

            Dim largestAngle As Double = Math.Max(startAngleRad, stopAngleRad)
            Dim smallestAngle As Double = Math.Min(startAngleRad, stopAngleRad)

            Dim drawArcCenter As Point = New Point(halfWidth, halfHeight)

            ' Normalizing the angles and adding a full turn do not move the points, because only
            ' the angles' sine and cosine are used.
            Dim largestAnglePositive As Double = If(largestAngle < 0, largestAngle + 2 * Math.PI, largestAngle)
            Dim smallestAnglePositive As Double = If(smallestAngle < 0, smallestAngle + 2 * Math.PI, smallestAngle)

            If smallestAnglePositive < largestAnglePositive Then smallestAnglePositive += 2 * Math.PI

            ' Top separator
            Dim topPoint1 As Point = drawArcCenter + New Vector(Math.Cos(largestAnglePositive), Math.Sin(largestAnglePositive)) * (maxRadius + 10)
            Dim topPoint2 As Point = drawArcCenter + New Vector(Math.Cos(smallestAnglePositive), Math.Sin(smallestAnglePositive)) * (maxRadius + 10)

            Dim bottomPoint1 As Point = drawArcCenter + New Vector(Math.Cos(largestAnglePositive), Math.Sin(largestAnglePositive)) * minRadius
            Dim bottomPoint2 As Point = drawArcCenter + New Vector(Math.Cos(smallestAnglePositive), Math.Sin(smallestAnglePositive)) * minRadius

            drawingContext.DrawLine(New Pen(Brushes.White, 4), topPoint1, bottomPoint1)
            drawingContext.DrawLine(separatorPen, topPoint1, bottomPoint1)

            drawingContext.DrawLine(New Pen(Brushes.White, 4), topPoint2, bottomPoint2)
            drawingContext.DrawLine(separatorPen, topPoint2, bottomPoint2)
        End Sub

        ''' <summary>
        ''' Builds the outline of a ring sector between two angles. The caller passes the larger
        ''' angle as startAngle. Both angles are moved into [0, 2π), and a full turn is added to
        ''' endAngle when it is the smaller one, so endAnglePositive always lies at or after
        ''' startAnglePositive.
        ''' </summary>
        Private Function GetArcGeometry(startAngle As Double, endAngle As Double, center As Point, largeRadius As Double, smallRadius As Double) As System.Windows.Media.Geometry
            Dim startAnglePositive As Double = If(startAngle < 0, startAngle + 2 * Math.PI, startAngle)
            Dim endAnglePositive As Double = If(endAngle < 0, endAngle + 2 * Math.PI, endAngle)

            If endAnglePositive < startAnglePositive Then endAnglePositive += 2 * Math.PI

            Dim drawingDirection As System.Windows.Media.SweepDirection = System.Windows.Media.SweepDirection.Counterclockwise

            ' The difference is the clockwise span from start to end, which is the part of the
            ' ring outside the range. The arcs run counterclockwise back across the range and
            ' count as large only when that outside part is under half a turn. Example for hours 1
            ' to 3: the start is at hour 3 (7π/4) and the end is at hour 1 (19π/12, raised to
            ' 43π/12). The difference is 11π/6, so the arc is small and covers exactly hours 1 to
            ' 3.
            Dim differenceAngle As Double = Math.Abs(endAnglePositive - startAnglePositive)
            Dim isLargeArc As Boolean = differenceAngle < Math.PI

            Dim startLargePoint As Point = center + New Vector(Math.Cos(startAnglePositive), Math.Sin(startAnglePositive)) * largeRadius
            Dim endLargePoint As Point = center + New Vector(Math.Cos(endAnglePositive), Math.Sin(endAnglePositive)) * largeRadius

            Dim startSmallPoint As Point = center + New Vector(Math.Cos(startAnglePositive), Math.Sin(startAnglePositive)) * smallRadius
            Dim endSmallPoint As Point = center + New Vector(Math.Cos(endAnglePositive), Math.Sin(endAnglePositive)) * smallRadius

            Dim arcSegments As List(Of PathSegment) = New List(Of PathSegment)

            ' Outline path: an outer arc from start to end, a line inward, an inner arc back with
            ' the opposite sweep, and a line outward to the start. Together they enclose the
            ' annular sector.
            arcSegments.Add(New ArcSegment(endLargePoint, New Size(largeRadius, largeRadius), 0, isLargeArc, drawingDirection, True))
            arcSegments.Add(New LineSegment(endSmallPoint, True))
            arcSegments.Add(New ArcSegment(startSmallPoint, New Size(smallRadius, smallRadius), 0, isLargeArc, If(drawingDirection = SweepDirection.Clockwise, SweepDirection.Counterclockwise, SweepDirection.Clockwise), True))
            arcSegments.Add(New LineSegment(startLargePoint, True))

            Dim figures As List(Of PathFigure) = New List(Of PathFigure)

            figures.Add(New PathFigure(startLargePoint, arcSegments, True) With {.IsClosed = False})
            Return New PathGeometry(figures, FillRule.EvenOdd, Nothing)
        End Function

        ''' <summary>
        ''' Unlike the background layer, this render raises no event.
        ''' </summary>
        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            MyBase.OnRender(drawingContext)
            RenderToDrawingContext(drawingContext)
        End Sub

#End Region

    End Class

#End Region

End Class
End Namespace
