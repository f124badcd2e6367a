Namespace Config

    ''' <summary>
    ''' Puts back into My.Settings the settings that WndConfig stores in a project database.
    ''' </summary>
    Public Class ConfigManager

        ''' <summary>
        ''' Takes the values as DatabaseSettings.GetAllAsync reads them (whole numbers as Int64). A
        ''' setting the database lacks keeps its current value; other keys are ignored.
        ''' </summary>
        Public Shared Sub LoadFromDatabaseSettings(settings As Dictionary(Of String, Object))
            Dim value As Object = Nothing

            If settings.TryGetValue("FirstDayOfWeek", value) Then My.Settings.FirstDayOfWeek = CInt(value)
            If settings.TryGetValue("WeekNumberAjustment", value) Then My.Settings.WeekNumberAjustment = CInt(value)
            If settings.TryGetValue("AutoSplitDayOnImport", value) Then My.Settings.AutoSplitDayOnImport = CBool(value)
            If settings.TryGetValue("MaximumPauseShakeThreshold", value) Then My.Settings.MaximumPauseShakeThreshold = CInt(value)
            If settings.TryGetValue("MaximumPauseSpeedThreshold", value) Then My.Settings.MaximumPauseSpeedThreshold = CInt(value)
            If settings.TryGetValue("PaidUnpaidDependingOnPausesDetected", value) Then My.Settings.PaidUnpaidDependingOnPausesDetected = CBool(value)
            If settings.TryGetValue("MinimumPauseLengthAsDecimalHours", value) Then My.Settings.MinimumPauseLengthAsDecimalHours = CDbl(value)
        End Sub

    End Class

End Namespace
