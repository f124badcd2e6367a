' Names two kinds of pause detection: vibration and speed.
Namespace Config

    Public Enum PauseDetectionType
        Vibration
        Speed
    End Enum

End Namespace
