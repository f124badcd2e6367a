''' <summary>
''' The time zones a project database can be set to.
''' </summary>
Public Class TimeZoneManager

    ''' <summary>
    ''' Canada's zones from east to west, each as its Windows id and its IANA id.
    ''' </summary>
    Private Shared ReadOnly CanadaTimeZoneIds As (Windows As String, Iana As String)() = {
        ("Newfoundland Standard Time", "America/St_Johns"),
        ("Atlantic Standard Time", "America/Halifax"),
        ("Eastern Standard Time", "America/Toronto"),
        ("Central Standard Time", "America/Winnipeg"),
        ("Canada Central Standard Time", "America/Regina"),
        ("Mountain Standard Time", "America/Edmonton"),
        ("Yukon Standard Time", "America/Whitehorse"),
        ("Pacific Standard Time", "America/Vancouver")
    }

    ''' <summary>
    ''' A new list on each read. Each zone is found by its Windows id, or by its IANA id on a machine
    ''' without Windows ids; a zone the machine has under neither id is left out.
    ''' </summary>
    Public Shared ReadOnly Property CanadaTimeZones As List(Of TimeZoneInfo)
        Get
            Dim systemTimeZones = TimeZoneInfo.GetSystemTimeZones()
            Return CanadaTimeZoneIds.Select(Function(ids) If(systemTimeZones.FirstOrDefault(Function(tz) tz.Id = ids.Windows),
                                                             systemTimeZones.FirstOrDefault(Function(tz) tz.Id = ids.Iana))).
                                     Where(Function(tz) tz IsNot Nothing).ToList
        End Get
    End Property

End Class
