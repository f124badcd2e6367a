' Stand-in for the up-down editors of Xceed's Xceed.Wpf.Toolkit.dll: IntegerUpDown, DoubleUpDown, TimeSpanUpDown,
' DateTimeUpDown, DateTimePicker, their enumerations and SpinEventArgs. Text boxes on UpDownBase: each says how its value
' steps; a date and time steps by the minute, and a long time typed keeps the date of the value.

Imports Xceed.Wpf.Toolkit.Primitives

Namespace Xceed.Wpf.Toolkit

    Public Enum AutoSelectBehavior
        Never
        OnFocus
    End Enum

    Public Enum DateTimePart
        Minute
    End Enum

    Public Enum DateTimeFormat
        LongTime
        Custom
    End Enum

    Public Class SpinEventArgs
        Inherits EventArgs
    End Class

    Public Class IntegerUpDown
        Inherits UpDownBase(Of Integer?)

        Protected Overrides Function Spin(value As Integer?, steps As Integer) As Integer?
            Return If(value, 0) + steps
        End Function

    End Class

    Public Class DoubleUpDown
        Inherits UpDownBase(Of Double?)

        Public Shared ReadOnly IncrementProperty As DependencyProperty = DependencyProperty.Register("Increment", GetType(Double?), GetType(DoubleUpDown))

        Public Property Increment As Double?
            Get
                Return CType(GetValue(IncrementProperty), Double?)
            End Get
            Set(value As Double?)
                SetValue(IncrementProperty, value)
            End Set
        End Property

        Protected Overrides Function Spin(value As Double?, steps As Integer) As Double?
            Return If(value, 0) + steps * If(Increment, 1)
        End Function

    End Class

    Public Class TimeSpanUpDown
        Inherits UpDownBase(Of TimeSpan?)

        ''' <summary>
        ''' The part of the time the spinner changes.
        ''' </summary>
        Public Property CurrentDateTimePart As DateTimePart

        ''' <summary>
        ''' Xceed's TimeSpanUpDown spins the part of the time under the caret; this stub ignores
        ''' CurrentDateTimePart and always steps by whole minutes.
        ''' </summary>
        Protected Overrides Function Spin(value As TimeSpan?, steps As Integer) As TimeSpan?
            Return If(value, TimeSpan.Zero) + TimeSpan.FromMinutes(steps)
        End Function

    End Class

    Public Class DateTimeUpDown
        Inherits UpDownBase(Of Date?)

        Public Shared ReadOnly FormatProperty As DependencyProperty = DependencyProperty.Register("Format", GetType(DateTimeFormat), GetType(DateTimeUpDown), New PropertyMetadata(AddressOf OnShownValueChanged))

        Public Property Format As DateTimeFormat
            Get
                Return CType(GetValue(FormatProperty), DateTimeFormat)
            End Get
            Set(value As DateTimeFormat)
                SetValue(FormatProperty, value)
            End Set
        End Property

        Protected Overrides Function GetFormat() As String
            Return If(Format = DateTimeFormat.LongTime, "T", FormatString)
        End Function

        Protected Overrides Function ParseText(text As String) As Date?
            Dim typed = MyBase.ParseText(text)
            If Format = DateTimeFormat.LongTime AndAlso typed.HasValue AndAlso Value.HasValue Then Return Value.Value.Date + typed.Value.TimeOfDay
            Return typed
        End Function

        Protected Overrides Function Spin(value As Date?, steps As Integer) As Date?
            Return If(value, Date.Now).AddMinutes(steps)
        End Function

    End Class

    ''' <summary>
    ''' Xceed's DateTimePicker adds a drop-down calendar; this stub adds nothing to DateTimeUpDown,
    ''' so it is a text box only.
    ''' </summary>
    Public Class DateTimePicker
        Inherits DateTimeUpDown
    End Class

End Namespace
