' Names two sort orders: by last date and by name.
Namespace TreeView

    Public Enum SortType
        LastDate
        Name
    End Enum

End Namespace
