' Stand-in for Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of T) (Xceed.Wpf.Toolkit.dll), the base of the toolkit's up-down
' editors. WPF's own TextBox: it shows Value written with FormatString in Culture, reads typed text back into Value (kept
' within Minimum and Maximum), and the Up and Down keys step Value and raise Spinned. It shows no spinner buttons.

Imports System.ComponentModel
Imports System.Globalization

Namespace Xceed.Wpf.Toolkit.Primitives

    Public MustInherit Class UpDownBase(Of T)
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(T), GetType(UpDownBase(Of T)), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnShownValueChanged))
        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(T), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(T), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly FormatStringProperty As DependencyProperty = DependencyProperty.Register("FormatString", GetType(String), GetType(UpDownBase(Of T)), New PropertyMetadata(AddressOf OnShownValueChanged))
        Public Shared ReadOnly AllowSpinProperty As DependencyProperty = DependencyProperty.Register("AllowSpin", GetType(Boolean), GetType(UpDownBase(Of T)), New PropertyMetadata(True))
        Public Shared ReadOnly ShowButtonSpinnerProperty As DependencyProperty = DependencyProperty.Register("ShowButtonSpinner", GetType(Boolean), GetType(UpDownBase(Of T)), New PropertyMetadata(True))
        Public Shared ReadOnly AutoSelectBehaviorProperty As DependencyProperty = DependencyProperty.Register("AutoSelectBehavior", GetType(AutoSelectBehavior), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly CultureProperty As DependencyProperty = DependencyProperty.Register("Culture", GetType(CultureInfo), GetType(UpDownBase(Of T)), New PropertyMetadata(AddressOf OnShownValueChanged))

        ''' <summary>
        ''' Set while Value and Text are copied into each other, so that neither copy starts the other.
        ''' </summary>
        Private _isSyncing As Boolean

        ''' <summary>
        ''' Raised when the value is spun up or down.
        ''' </summary>
        Public Event Spinned As EventHandler(Of SpinEventArgs)

        Public Property Value As T
            Get
                Return CType(GetValue(ValueProperty), T)
            End Get
            Set(value As T)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Minimum As T
            Get
                Return CType(GetValue(MinimumProperty), T)
            End Get
            Set(value As T)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As T
            Get
                Return CType(GetValue(MaximumProperty), T)
            End Get
            Set(value As T)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return CStr(GetValue(FormatStringProperty))
            End Get
            Set(value As String)
                SetValue(FormatStringProperty, value)
            End Set
        End Property

        Public Property AllowSpin As Boolean
            Get
                Return CBool(GetValue(AllowSpinProperty))
            End Get
            Set(value As Boolean)
                SetValue(AllowSpinProperty, value)
            End Set
        End Property

        Public Property ShowButtonSpinner As Boolean
            Get
                Return CBool(GetValue(ShowButtonSpinnerProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowButtonSpinnerProperty, value)
            End Set
        End Property

        Public Property AutoSelectBehavior As AutoSelectBehavior
            Get
                Return CType(GetValue(AutoSelectBehaviorProperty), AutoSelectBehavior)
            End Get
            Set(value As AutoSelectBehavior)
                SetValue(AutoSelectBehaviorProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The culture the value is written in; XAML gives it as a language tag such as "en-US".
        ''' </summary>
        <TypeConverter(GetType(CultureInfoIetfLanguageTagConverter))>
        Public Property Culture As CultureInfo
            Get
                Return CType(GetValue(CultureProperty), CultureInfo)
            End Get
            Set(value As CultureInfo)
                SetValue(CultureProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The format Value is written with.
        ''' </summary>
        Protected Overridable Function GetFormat() As String
            Return FormatString
        End Function

        ''' <summary>
        ''' The value the text stands for, read in Culture; throws when the text is no such value.
        ''' </summary>
        Protected Overridable Function ParseText(text As String) As T
            Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(Nothing, If(Culture, CultureInfo.CurrentCulture), text), T)
        End Function

        ''' <summary>
        ''' The value steps up (positive) or down (negative) from the given one.
        ''' </summary>
        Protected MustOverride Function Spin(value As T, steps As Integer) As T

        Protected Shared Sub OnShownValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, UpDownBase(Of T)).ShowValue()
        End Sub

        Private Sub ShowValue()
            If _isSyncing Then Return
            _isSyncing = True
            Try
                Dim shown As Object = Value
                Text = If(shown Is Nothing, "", CType(shown, IFormattable).ToString(GetFormat(), Culture))
            Finally
                _isSyncing = False
            End Try
        End Sub

        Private Function Coerce(value As T) As T
            If value Is Nothing Then Return value
            If Minimum IsNot Nothing AndAlso Comparer(Of T).Default.Compare(value, Minimum) < 0 Then Return Minimum
            If Maximum IsNot Nothing AndAlso Comparer(Of T).Default.Compare(value, Maximum) > 0 Then Return Maximum
            Return value
        End Function

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If _isSyncing Then Return
            _isSyncing = True
            Try
                Value = Coerce(ParseText(Text))
            Catch ex As Exception
                ' The converters throw a plain Exception for text that is not (yet) a value: Value keeps its last one.
            Finally
                _isSyncing = False
            End Try
        End Sub

        ''' <summary>
        ''' The typed text is written again as Value stands, formatted and within its limits.
        ''' </summary>
        Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnLostKeyboardFocus(e)
            ShowValue()
        End Sub

        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            If AllowSpin AndAlso (e.Key = Key.Up OrElse e.Key = Key.Down) Then
                Value = Coerce(Spin(Value, If(e.Key = Key.Up, 1, -1)))
                RaiseEvent Spinned(Me, New SpinEventArgs())
                e.Handled = True
            End If
            MyBase.OnPreviewKeyDown(e)
        End Sub

    End Class

End Namespace
