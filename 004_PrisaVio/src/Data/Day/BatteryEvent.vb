Namespace Data.Day
    ''' <summary>
    ''' Classe pour représenter un événement lié à l'utilisation de la batterie (électricité ou INFUS).
    ''' </summary>
    Public Class BatteryEvent
        ''' <summary>
        ''' Représente l'heure à laquelle l'évènement batterie est survenu.
        ''' </summary>
        Public ReadOnly Property TimeStamp As Date
        ''' <summary>
        ''' Représente l'heure décimale à laquelle la donnée a été générée.
        ''' </summary>
        Public ReadOnly Property TimeStampAsDecimalHour As Double
        ''' <summary>
        ''' Représente l'état de la batterie. En opération ou branché.
        ''' </summary>
        Public ReadOnly Property EventType As BatteryEventType

        ''' <summary>
        ''' Both time forms are stored exactly as given. Nothing checks that the decimal hour
        ''' matches TimeStamp.
        ''' </summary>
        Public Sub New(timeStamp As Date, timeStampAsDecimalHour As Double, eventType As BatteryEventType)
            Me.TimeStamp = timeStamp
            Me.TimeStampAsDecimalHour = timeStampAsDecimalHour
            Me.EventType = eventType
        End Sub

        ''' <summary>
        ''' The chart layer picks an icon only for these two members and throws on any other value.
        ''' </summary>
        Public Enum BatteryEventType
            OnBattery = 0
            PluggedIn = 1
        End Enum
    End Class
End Namespace
