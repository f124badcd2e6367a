Imports System.IO
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports Renci.SshNet.Sftp

Namespace FTP
''' <summary>
''' Contient toutes les fonctions permettant d'accéder au ftp
''' </summary>
Public Class FTPManager
    Public Const LIST_PROFILES_FOLDER_NAME = "Listes"
    Private Shared _ftpConfiguration As FtpConfiguration

    ''' <summary>
    ''' Importe le client ID dans le répertoire de l'application.
    ''' </summary>
    ''' <param name="dataLocation">Dossier de l'application</param>
    ''' <param name="clientID">Client ID à importer</param>
    Public Shared Sub ImportClientID(dataLocation As String, clientID As String)
        ' Directory.CreateDirectory does nothing when the folder already exists, so this only
        ' guarantees that the Config folder is there before the ID file is written.
        Dim folderPath = Path.Combine(dataLocation, "Config")
        Directory.CreateDirectory(folderPath)

        Dim clientIDFilePath = Path.Combine(folderPath, "client.id")

        ' Any existing client.id is removed first, so after the write the file holds only the new
        ' client ID, exactly as passed with no trimming.
        If IO.File.Exists(clientIDFilePath) Then
            IO.File.Delete(clientIDFilePath)
        End If

        IO.File.WriteAllText(clientIDFilePath, clientID)
    End Sub

    ''' <summary>
    ''' Obtenir le client ID en lisant le contenu du fichier client.id.
    ''' </summary>
    ''' <returns>Client ID</returns>
    Public Shared Function GetClientID() As String
        ' Without a data location there is no folder to look in, so the call fails with a
        ' localized ApplicationException instead of building a path from an empty setting.
        If String.IsNullOrEmpty(My.Settings.DataLocation) Then
            Throw New ApplicationException(My.Resources.MustSpecifyDataLocationInSettings)
        End If

        Return GetClientID(My.Settings.DataLocation)
    End Function

    ''' <summary>
    ''' Obtenir le client ID en lisant le contenu du fichier client.id.
    ''' </summary>
    ''' <param name="dataLocation">Répertoire où aller chercher le fichier client.id</param>
    ''' <returns></returns>
    Public Shared Function GetClientID(dataLocation As String) As String
        Dim folderPath = Path.Combine(dataLocation, "Config")
        ' The Config folder is created even on a read, so a fresh data location ends up with the
        ' folder but no client.id file.
        Directory.CreateDirectory(folderPath)

        Dim clientIDFilePath = Path.Combine(folderPath, "client.id")
        Dim clientID As String

        ' When client.id is missing, the result is Nothing rather than an exception, so callers
        ' must handle a Nothing client ID. The text is returned exactly as stored, so a trailing
        ' line break in the file becomes part of the ID.
        If IO.File.Exists(clientIDFilePath) Then
            clientID = IO.File.ReadAllText(clientIDFilePath)
        Else
            clientID = Nothing
        End If

        Return clientID
    End Function

    ''' <summary>
    ''' Extracting FTP settings from the PWD content
    ''' </summary>
    ''' <param name="pwdFileContent">file content</param>
    ''' <returns>FTP credentials</returns>
    Public Shared Function GetFtpConfiguration(pwdFileContent As String) As FtpConfiguration
        Try
            ' The content is first split on carriage returns. For Windows line endings
            ' "h\r\n22\r\n..." this gives "h", "\n22", ..., and the Trim calls below remove the
            ' leftover line feeds.
            Dim lines As String() = pwdFileContent.Split(vbCr)

            ' A single element means no carriage return was found, so the content is assumed to
            ' use Unix line feeds and is split on those instead.
            If lines.Count = 1 Then
                lines = pwdFileContent.Split(vbLf)
            End If

            ' The expected line order is host, port, user name, encrypted password, folder. Only
            ' the password line is decrypted.
            Dim host As String = lines(0).Trim()
            ' A missing line, a non-numeric port or a failed decryption all end in the catch
            ' below, which replaces the original error with one generic "invalid format" message.
            Dim port As Integer = Integer.Parse(lines(1).Trim())
            Dim username As String = lines(2).Trim()
            Dim password As String = DESEncryption.DecryptString(lines(3).Trim)
            Dim folder As String = lines(4).Trim()

            ' Name is always empty for configurations built from this content.
            Return New FtpConfiguration(String.Empty, host, port, username, password, folder)
        Catch ex As Exception
            Throw New ApplicationException(My.Resources.CloudSettingsFileFormatIsInvalid)
        End Try
    End Function

    ''' <summary>
    ''' Obtenir le chemin du dossier de téléchargement des fichiers du Cloud.
    ''' </summary>
    ''' <returns>Le chemin du dossier Download</returns>
    Public Shared Function GetFtpDownloadPath() As String
        If String.IsNullOrEmpty(My.Settings.DataLocation) Then
            Throw New ApplicationException(My.Resources.MustSpecifyDataLocationInSettings)
        End If

        ' Downloads go under the Download subfolder of the data location, which is created on
        ' demand so callers can write into it right away.
        Dim folderPath = Path.Combine(My.Settings.DataLocation, "Download")
        Directory.CreateDirectory(folderPath)

        Return folderPath
    End Function


    ''' <summary>
    ''' The shared constructor runs before the class is first used. It hooks the settings so that a
    ''' change to the portal user name, portal password or data location drops the cached
    ''' configuration, and the next connection fetches and parses it again.
    ''' </summary>
    Shared Sub New()
        ' Permet de réinitialiser la configuration FTP si elle change.
        AddHandler My.Settings.PropertyChanged, Sub(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
                                                    If {"PortailVALVOBEXUsername", "PortailVALVOBEXPassword", "DataLocation"}.Contains(e.PropertyName) Then
                                                        _ftpConfiguration = Nothing
                                                    End If
                                                End Sub
    End Sub


    ''' <summary>
    ''' Configurations permettant de se connecter au serveur FTP.
    ''' </summary>
    Public Class FtpConfiguration
        Public ReadOnly Property Name As String
        Public ReadOnly Property Host As String
        Public ReadOnly Property Port As Integer
        Public ReadOnly Property Username As String
        Public ReadOnly Property Password As String
        Public ReadOnly Property Folder As String

        Public Sub New(name As String, host As String, port As Integer, username As String, password As String, folder As String)
            Me.Name = name
            Me.Host = host
            Me.Port = port
            Me.Username = username
            Me.Password = password
            Me.Folder = folder
        End Sub
    End Class

    ''' <summary> 
    ''' To connect to DALNOREL ftp
    ''' </summary> 
    Private Shared Async Function ConnectToFtp() As Task(Of SftpClient)
        ' The configuration comes from the shared cache, or it is fetched and parsed on first use.
        Dim config = Await GetFtpConfiguration()
        Dim client As SftpClient = Nothing

        ' Authentication failures are caught before the general handler, so they get their own
        ' message. In both cases the half-built client is disposed before the localized exception
        ' is thrown.
        Try
            client = New SftpClient(config.Host, config.Port, config.Username, config.Password)
            Await client.ConnectAsync(Threading.CancellationToken.None)
        Catch ex As SshAuthenticationException
            client?.Dispose()
            Throw New ApplicationException(My.Resources.UnableToAuthenticateToTheCloud)
        Catch ex As Exception
            client?.Dispose()
            Throw New ApplicationException(My.Resources.UnableToConnectToCloudHost)
        End Try

        Try
            ' An empty folder leaves the client in the server's default directory. Otherwise later
            ' relative paths resolve against the configured folder.
            If Not String.IsNullOrEmpty(config.Folder) Then
                client.ChangeDirectory(config.Folder)
            End If
        Catch ex As Exception
            client.Dispose()
            Throw New ApplicationException(My.Resources.UnableToAccessFolderCloud)
        End Try

        ' The caller owns the connected client and must dispose it. Every caller in this class
        ' wraps it in Using.
        Return client
    End Function

    ''' <summary>
    ''' Getting list of files on a given path (ftp)
    ''' </summary>
    Public Shared Async Function GetFilesOnFtp(Optional path As String = "") As Task(Of List(Of ISftpFile))
        Dim files As New List(Of ISftpFile)

        ' The connection lives only for this listing and is closed when the Using block ends, even
        ' if enumeration fails.
        Using ftp = Await ConnectToFtp()
            Dim enumerator = ftp.ListDirectoryAsync(path, Threading.CancellationToken.None).GetAsyncEnumerator()

            While Await enumerator.MoveNextAsync()
                Dim file As ISftpFile = enumerator.Current
                ' Directories and entries whose names contain characters that are invalid in a
                ' local file name are skipped, so every returned name can be used as a local file
                ' name.
                If Not IO.Path.GetInvalidFileNameChars.Any(Function(c) file.Name.Contains(c)) _
                   AndAlso Not file.IsDirectory Then
                    files.Add(file)
                End If
            End While
        End Using

        Return files
    End Function

    ''' <summary>
    ''' Deleting files on ftp
    ''' </summary>
    Public Shared Async Function DeleteFilesOnFtp(filesToDelete As List(Of String), Optional path As String = "") As Task
        Using ftp = Await ConnectToFtp()
            For Each fileName In filesToDelete
                ' The remote path is prefixed only when path is non-empty: path "in" and "a.txt"
                ' give "in/a.txt". Deletions run one after another, so a failure stops the
                ' remaining ones and propagates.
                Await ftp.DeleteFileAsync(If(String.IsNullOrEmpty(path), fileName, path & "/" & fileName), Threading.CancellationToken.None)
            Next
        End Using
    End Function

    ''' <summary>
    ''' Getting VALVOBEX log file on a given path (ftp)
    ''' </summary>
    Public Shared Async Function GetValvobexLogFilesOnFTP(Optional path As String = "") As Task(Of List(Of ValvobexLogFtpEntry))

        Dim ftpEntries As List(Of ValvobexLogFtpEntry)

        Using ftp = Await ConnectToFtp()
            Dim machineIDs As List(Of String)
            ' The private overload reuses this open connection for the listing.
            ftpEntries = Await GetValvobexLogFilesOnFTP(ftp, path)
            ' When no machine ID list is returned, no filtering is done. Either way, folders come
            ' first because True sorts above False in descending order, and entries are then
            ' ordered by file name.
            machineIDs = Await PortailVALVOBEXManager.GetActiveMachineIDs(False)
            If machineIDs IsNot Nothing Then
                Return ftpEntries.Where(Function(e) machineIDs.Contains(e.MachineID)).OrderByDescending(Function(s) s.IsFolder).ThenBy(Function(s) s.FileName).ToList()
            Else
                Return ftpEntries.OrderByDescending(Function(s) s.IsFolder).ThenBy(Function(s) s.FileName).ToList()
            End If
        End Using

    End Function

    ''' <summary>
    ''' Getting VALVOBEX log file on a given path (ftp)
    ''' </summary>
    Private Shared Async Function GetValvobexLogFilesOnFTP(ftp As SftpClient, Optional path As String = "") As Task(Of List(Of ValvobexLogFtpEntry))
        Dim files As New List(Of ValvobexLogFtpEntry)

        Dim enumerator = ftp.ListDirectoryAsync(path, Threading.CancellationToken.None).GetAsyncEnumerator()

        While Await enumerator.MoveNextAsync()
            Dim file As ISftpFile = enumerator.Current
            ' Unlike GetFilesOnFtp, directories are kept here and flagged through IsDirectory.
            ' Each entry gets an empty child list.
            If Not IO.Path.GetInvalidFileNameChars.Any(Function(c) file.Name.Contains(c)) Then
                ' The full path is always path & "/" & name, so an empty path with "x.log" gives
                ' "/x.log".
                files.Add(New ValvobexLogFtpEntry(file.Name, path & "/" & file.Name, file.Length, file.LastWriteTime, file.IsDirectory, New List(Of ValvobexLogFtpEntry)))
            End If
        End While

        Return files
    End Function

    ''' <summary>
    ''' Download a file from ftp
    ''' </summary>
    Public Shared Async Function DownloadFile(filePath As String, outputFolder As String, progressChanged As Action(Of Integer), cancellationToken As Threading.CancellationToken, Optional alwaysOverwriteLocalFile As Boolean = False) As Task(Of String)
        Dim ftp = Await ConnectToFtp()

        Using ftp
            ' The name is taken after the last "/". When there is no slash, LastIndexOf returns
            ' -1, so the whole path is used as the name.
            Dim fileName = filePath.Substring(filePath.LastIndexOf("/") + 1)
            Dim localPath = Path.Combine(outputFolder, fileName)

            ' An existing local file is compared by size only. For example, a local size of 500
            ' against a remote size of 1000 leads to a new download, while an equal or larger
            ' local file is returned as is without downloading.
            If IO.File.Exists(localPath) Then
                If alwaysOverwriteLocalFile Then
                    IO.File.Delete(localPath)
                Else
                    Dim fileInfo = New FileInfo(localPath)

                    If fileInfo.Length < ftp.Get(filePath).Length Then
                        'if files are different
                        IO.File.Delete(localPath)
                    Else
                        Return localPath
                    End If
                End If
            End If

            ' The remote size is the denominator for the progress percentage.
            Dim downloadFileSize = ftp.GetAttributes(filePath).Size

            Using fs = IO.File.Create(localPath)
                ' Cancellation closes the local stream, which makes the download fail. The catch
                ' then turns that failure into an OperationCanceledException when cancellation was
                ' requested, and rethrows the original error otherwise.
                cancellationToken.Register(Sub() fs.Close())

                Try
                    ftp.DownloadFile(filePath, fs, Sub(prgr)
                                                       ' The callback receives the bytes transferred so
                                                       ' far: 250 of 1000 reports 25.
                                                       Dim transfertPercentage = CDbl(prgr) / downloadFileSize * 100
                                                       progressChanged?.Invoke(CInt(transfertPercentage))
                                                   End Sub)
                Catch
                    cancellationToken.ThrowIfCancellationRequested()
                    Throw
                End Try
            End Using

            Return localPath
        End Using
    End Function


    ''' <summary>
    ''' To upload a file to DALNOREL ftp
    ''' </summary>
    Public Shared Async Function UploadFile(localPath As String, remoteFolder As String, progressChanged As Action(Of Integer), cancellationToken As Threading.CancellationToken?) As Task
        Dim ftp = Await ConnectToFtp()

        Using ftp
            ' The remote folder gets a trailing "/" if needed, so "up" and "C:\x\a.csv" give
            ' "up/a.csv".
            Dim fileName = Path.GetFileName(localPath)
            Dim remotePath = remoteFolder
            If Not remotePath.EndsWith("/") Then remotePath &= "/"

            remotePath &= fileName

            ' Progress(Of T) raises ProgressChanged through the synchronization context captured
            ' here, so progressChanged may run later on the creating thread rather than inside the
            ' transfer.
            Dim progressIndicator As Progress(Of KeyValuePair(Of Long, Long)) = New Progress(Of KeyValuePair(Of Long, Long))
            AddHandler progressIndicator.ProgressChanged, Sub(sender As Object, pair As KeyValuePair(Of Long, Long))
                                                              Dim transfertPercentage = pair.Key / pair.Value * 100
                                                              progressChanged?.Invoke(CInt(transfertPercentage))
                                                          End Sub

            ' FileShare.ReadWrite lets the upload read a file that other processes still have open
            ' for writing.
            Using fileStream As FileStream = IO.File.Open(localPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If cancellationToken IsNot Nothing Then
                    ' The token is optional. When it is given, cancellation closes the stream to
                    ' stop the transfer, mirroring DownloadFile.
                    cancellationToken.Value.Register(Sub() fileStream.Close())
                End If

                Try
                    ' True allows an existing remote file to be overwritten. Each report pairs the
                    ' bytes uploaded with the total stream length for the percentage.
                    ftp.UploadFile(fileStream, remotePath, True, Sub(uploaded) DirectCast(progressIndicator, IProgress(Of KeyValuePair(Of Long, Long))).Report(New KeyValuePair(Of Long, Long)(CLng(uploaded), fileStream.Length)))
                Catch
                    If cancellationToken IsNot Nothing Then
                        cancellationToken.Value.ThrowIfCancellationRequested()
                    End If
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' To validate DALNOREL ftp
    ''' </summary>
    Public Shared Async Function IsConfigurationValid() As Task(Of Boolean)
        ' Validity here only means that the settings content could be fetched and parsed; no
        ' connection is attempted. Any exception yields False, and a success leaves the
        ' configuration cached.
        Try
            Await GetFtpConfiguration()
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Async Function GetFtpConfiguration() As Task(Of FtpConfiguration)
        ' The first call fetches and parses the settings content. Later calls reuse the cached
        ' result until the settings handler clears it.
        If _ftpConfiguration Is Nothing Then
            _ftpConfiguration = GetFtpConfiguration(Await PortailVALVOBEXManager.GetPWD(False))
        End If

        Return _ftpConfiguration
    End Function

End Class
End Namespace
