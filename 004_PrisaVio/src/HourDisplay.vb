''' <summary>
''' Selects showing hours as decimal hours or as hours and minutes.
''' </summary>
Public Enum HourDisplay
    DecimalHours
    HoursMinutes
End Enum
