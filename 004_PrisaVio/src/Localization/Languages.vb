' Names the languages; Unset comes first, so it is the default value, zero.
Namespace Localization

    Public Enum Languages
        Unset
        French
        English

    End Enum

End Namespace
