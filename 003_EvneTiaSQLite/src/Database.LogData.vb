Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' The machines' log data: one SQLite database per machine in MachinesDatabasePath.
''' </summary>
Partial Public Class Database

#Region "Exceptions"
    Public Class MachineDatabaseFolderNotSetException
        Inherits Exception
    End Class

    Public Class MachineDatabaseFolderMissingException
        Inherits Exception
    End Class
#End Region

    Public Shared Property MachinesDatabasePath As String

End Class
