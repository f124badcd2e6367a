Imports System.Net
Imports System.Reflection
Imports System.Windows

''' <summary>
''' Updates come from the folder or web address in My.Settings.UpdateLocation. It holds version.txt,
''' whose first line is the newest version and whose second line is the file name of its installer,
''' which sits beside it.
''' </summary>
Public Class UpdateManager

    Private Const VERSION_FILE_NAME As String = "version.txt"

    ''' <summary>
    ''' The newest version and its installer's address when that version is newer than the running
    ''' one; Nothing when it is not, or when no location is set.
    ''' </summary>
    Public Shared Async Function GetAvailableUpdate() As Task(Of (Version As Version, Installer As Uri)?)
        If String.IsNullOrEmpty(My.Settings.UpdateLocation) Then Return Nothing

        ' The trailing separator makes relative names resolve inside the location.
        Dim location As New Uri(My.Settings.UpdateLocation.TrimEnd("\"c, "/"c) & "/")
        Using client As New WebClient
            Dim lines = (Await client.DownloadStringTaskAsync(New Uri(location, VERSION_FILE_NAME))).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim newestVersion = Version.Parse(lines(0).Trim)

            If newestVersion <= Assembly.GetExecutingAssembly().GetName().Version Then Return Nothing
            Return (newestVersion, New Uri(location, lines(1).Trim))
        End Using
    End Function

    ''' <summary>
    ''' Fetches the installer of the available update into a temp folder, starts it and closes the
    ''' application so that the installer can replace it.
    ''' </summary>
    Public Shared Async Function UpdatePrisaVio(owner As Window) As Task
        Dim availableUpdate = Await GetAvailableUpdate()
        If Not availableUpdate.HasValue Then Throw New ApplicationException(My.Resources.NoUpdateAvailable)

        Dim installerPath = IO.Path.Combine(File.CreateAndGetUniqueTempFolder(), IO.Path.GetFileName(availableUpdate.Value.Installer.LocalPath))
        Using client As New WebClient
            Await client.DownloadFileTaskAsync(availableUpdate.Value.Installer, installerPath)
        End Using

        Process.Start(installerPath)
        Application.Current.Shutdown()
    End Function

End Class
