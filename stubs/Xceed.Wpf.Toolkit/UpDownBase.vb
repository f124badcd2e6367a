' Stand-in for Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of T) (Xceed.Wpf.Toolkit.dll), the base of the toolkit's up-down
' editors. A plain control: it holds its value, limits and options, and spins and formats nothing itself.

Imports System.ComponentModel
Imports System.Globalization

Namespace Xceed.Wpf.Toolkit.Primitives

    Public Class UpDownBase(Of T)
        Inherits Control

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(T), GetType(UpDownBase(Of T)), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(T), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(T), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly FormatStringProperty As DependencyProperty = DependencyProperty.Register("FormatString", GetType(String), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly AllowSpinProperty As DependencyProperty = DependencyProperty.Register("AllowSpin", GetType(Boolean), GetType(UpDownBase(Of T)), New PropertyMetadata(True))
        Public Shared ReadOnly ShowButtonSpinnerProperty As DependencyProperty = DependencyProperty.Register("ShowButtonSpinner", GetType(Boolean), GetType(UpDownBase(Of T)), New PropertyMetadata(True))
        Public Shared ReadOnly AutoSelectBehaviorProperty As DependencyProperty = DependencyProperty.Register("AutoSelectBehavior", GetType(AutoSelectBehavior), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly TextAlignmentProperty As DependencyProperty = DependencyProperty.Register("TextAlignment", GetType(TextAlignment), GetType(UpDownBase(Of T)))
        Public Shared ReadOnly CultureProperty As DependencyProperty = DependencyProperty.Register("Culture", GetType(CultureInfo), GetType(UpDownBase(Of T)))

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

        Public Property TextAlignment As TextAlignment
            Get
                Return CType(GetValue(TextAlignmentProperty), TextAlignment)
            End Get
            Set(value As TextAlignment)
                SetValue(TextAlignmentProperty, value)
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

    End Class

End Namespace
