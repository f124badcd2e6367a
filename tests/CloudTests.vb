Imports System.IO
Imports System.Threading
Imports EvneTia
Imports Newtonsoft.Json.Linq
Imports PortailVALVOBEXManager = PrisaVio.PortailVALVOBEXManager
Imports PrisaVio.FTP
Imports Xunit
Imports Res = PrisaVio.My.Resources.Resources
Imports Settings = PrisaVio.My.MySettings

''' <summary>
''' The cloud on this machine (tests/cloud/setup.sh has run): the portal stand-in, reached through
''' https://portal.example, and the SFTP server, whose user sees /srv/cloud as its root.
''' </summary>
Public Class CloudFixture
    Implements IDisposable

    ''' <summary>
    ''' ClearCloudFolder empties this folder and MakeCloudFile writes into it directly on disk, and
    ''' the SFTP server then serves those files from its root.
    ''' </summary>
    Public Const CloudFolder As String = "/srv/cloud"
    ''' <summary>
    ''' StartPortal registers all three accounts with Password; Disabled carries the disabled flag,
    ''' so the portal refuses it both on login and on export.
    ''' </summary>
    Public Const User As String = "user@test.example", Disabled As String = "off@test.example", Admin As String = "admin@portal.example"
    Public Const Password As String = "secret"
    ''' <summary>
    ''' A fresh temporary folder given to the portal as --store; the tests read what the portal
    ''' received from it, under the account's name or, for the admin, under the client's ID.
    ''' </summary>
    Public ReadOnly Store As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private _portal As PortalApi.Portal

    Public Sub New()
        ' Files an interrupted run left.
        ClearCloudFolder()
        StartPortal()
    End Sub

    ''' <summary>
    ''' A new start forgets every token issued before.
    ''' </summary>
    Public Sub StartPortal()
        ' The new portal is started on the same port 5080, so the running one is disposed first;
        ' on the first call _portal is Nothing and nothing is disposed.
        _portal?.Dispose()
        ' The five comma-separated --sftp values are what GetPWD's answer decodes to; GetClients
        ' gives the --client pair back as ID and name, and the two --machine IDs are the machines
        ' whose logs get listed.
        _portal = New PortalApi.Portal({"--port", "5080", "--store", Store, "--sftp", "127.0.0.1,2222,cloud,cloud-13,/",
            "--account", $"{User},{Password}", "--account", $"{Disabled},{Password},disabled", "--account", $"{Admin},{Password}",
            "--client", "C7,Client Seven", "--machine", "G12", "--machine", "T3"})
    End Sub

    ''' <summary>
    ''' Deletes only files, in the root and in the list-profiles folder, never the folders
    ''' themselves; every test's Dispose calls it, so each test starts with an empty cloud.
    ''' </summary>
    Public Shared Sub ClearCloudFolder()
        For Each folder In {CloudFolder, Path.Combine(CloudFolder, FTPManager.LIST_PROFILES_FOLDER_NAME)}
            For Each file In Directory.GetFiles(folder)
                IO.File.Delete(file)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The cloud folder is left as the last test's Dispose cleared it; only the portal and its
    ''' store are removed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _portal.Dispose()
        If Directory.Exists(Store) Then Directory.Delete(Store, True)
    End Sub
End Class

''' <summary>
''' The cloud jobs through PortailVALVOBEXManager and FTPManager as the program calls them. My.Settings is Shared
''' state that the Database tests' callers read too, so this is in the Database collection.
''' </summary>
<Collection("Database")>
Public Class CloudTests
    Implements IClassFixture(Of CloudFixture), IDisposable

    Private ReadOnly _cloud As CloudFixture
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own data folder, and
    ''' downloads land in its Download subfolder.
    ''' </summary>
    Private ReadOnly _data As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New(cloud As CloudFixture)
        _cloud = cloud
        Directory.CreateDirectory(_data)
        Settings.Default.DataLocation = _data
        ' Each test starts as User because SignIn writes Shared settings, and an earlier test may
        ' have left the admin or the disabled account signed in.
        SignIn(CloudFixture.User)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloudFixture.ClearCloudFolder()
        Directory.Delete(_data, True)
    End Sub

    Private Shared Sub SignIn(user As String)
        Settings.Default.PortailVALVOBEXUsername = user
        ' Only the settings change here; nothing reaches the portal until a manager method runs.
        Settings.Default.PortailVALVOBEXPassword = PortailVALVOBEXManager.EncryptString(PortailVALVOBEXManager.ToSecureString(CloudFixture.Password))
    End Sub

    ''' <summary>
    ''' A file the machines would have sent to the cloud.
    ''' </summary>
    Private Shared Sub MakeCloudFile(name As String, Optional content As String = "log", Optional age As Integer = 0)
        Dim filePath = Path.Combine(CloudFixture.CloudFolder, name)
        File.WriteAllText(filePath, content)
        ' age moves the last-write time that many days back; 0 leaves it at now.
        File.SetLastWriteTime(filePath, Date.Now.AddDays(-age))
    End Sub

    <Fact>
    Public Async Function ValidateLogin_AcceptsAnAccountAndRefusesBadOrDisabledOnes() As Task
        Await PortailVALVOBEXManager.ValidateLogin(CloudFixture.User, CloudFixture.Password, PortailVALVOBEXManager.Environment.Prod)

        ' A wrong password and a disabled account both throw ApplicationException, and only their
        ' resource messages tell them apart.
        Dim bad = Await Assert.ThrowsAsync(Of ApplicationException)(Function() PortailVALVOBEXManager.ValidateLogin(CloudFixture.User, "wrong", PortailVALVOBEXManager.Environment.Prod))
        Assert.Equal(Res.ImpossibleDeSeConnecterAuPortailVALVOBEXAvecLesInformationsSpécifiésVeuillezVérifierVotreNomDUsagerEtVotreMotDePasse, bad.Message)
        Dim disabled = Await Assert.ThrowsAsync(Of ApplicationException)(Function() PortailVALVOBEXManager.ValidateLogin(CloudFixture.Disabled, CloudFixture.Password, PortailVALVOBEXManager.Environment.Prod))
        Assert.Equal(Res.VotreCompteEstInactifSurLePortailVALVOBEX, disabled.Message)
    End Function

    <Fact>
    Public Async Function GetPWD_GivesTheSftpServerAndLogsInAgainWhenTheTokenIsRefused() As Task
        Dim pwd = Await PortailVALVOBEXManager.GetPWD()
        ' GetFtpConfiguration decodes GetPWD's string into the server's settings, and the same
        ' string is kept in PortailVALVOBEXLastPWD.
        Dim config = FTPManager.GetFtpConfiguration(pwd)
        Assert.Equal({"127.0.0.1", "2222", "cloud", "cloud-13", "/"}, {config.Host, config.Port.ToString, config.Username, config.Password, config.Folder})
        Assert.Equal(pwd, Settings.Default.PortailVALVOBEXLastPWD)

        ' The restarted portal answers 401 to the old token.
        _cloud.StartPortal()
        ' The same string comes back only if GetPWD signs in again after the refusal instead of
        ' failing; the SFTP values the portal holds have not changed.
        Assert.Equal(pwd, Await PortailVALVOBEXManager.GetPWD())
    End Function

    <Fact>
    Public Async Function AdminAccount_WorksForTheClientOfTheDataFolder() As Task
        SignIn(CloudFixture.Admin)
        ' The admin account needs a client chosen in the configuration before a token can be set
        ' up, while GetClients already answers without one.
        Dim noClient = Await Assert.ThrowsAsync(Of ApplicationException)(Function() PortailVALVOBEXManager.SetupToken())
        Assert.Equal("Vous devez spécifier le client dans la configuration.", noClient.Message)
        Assert.Equal({"C7 Client Seven"}, (Await PortailVALVOBEXManager.GetClients(PortailVALVOBEXManager.Host)).Select(Function(c) c.Id & " " & c.Name))

        ' Once the data folder names client C7, the admin's settings reach the portal under the
        ' client's folder in the store, not under the account's name as they do for User.
        FTPManager.ImportClientID(_data, "C7")
        Await PortailVALVOBEXManager.SetWorkEventSettings()
        Assert.True(File.Exists(Path.Combine(_cloud.Store, "C7", "settings.txt")))
    End Function

    <Fact>
    Public Async Function CloudFolder_ListsFilesAndDownloadsThemBySize() As Task
        Const name = "2024_05_13_Grader 12_G12.gsflogdb"
        MakeCloudFile(name)
        ' Listes is a folder, so it is not listed.
        Assert.Equal({name}, (Await FTPManager.GetFilesOnFtp()).Select(Function(f) f.Name))

        Dim progress As New List(Of Integer)
        ' The local path is the Download folder under DataLocation plus the cloud name; progress
        ' is reported in percent and ends at 100.
        Dim localPath = Await FTPManager.DownloadFile("/" & name, FTPManager.GetFtpDownloadPath(), AddressOf progress.Add, CancellationToken.None)
        Assert.Equal(Path.Combine(_data, "Download", name), localPath)
        Assert.Equal("log", File.ReadAllText(localPath))
        Assert.Equal(100, progress.Last)

        ' A local copy at least as long as the cloud's is kept, unless overwriting is asked for.
        File.WriteAllText(localPath, "longer")
        ' Here the local file holds 6 bytes against the cloud's 3, so this call changes nothing,
        ' and only the next call, with True, writes "log" again.
        Await FTPManager.DownloadFile("/" & name, FTPManager.GetFtpDownloadPath(), Nothing, CancellationToken.None)
        Assert.Equal("longer", File.ReadAllText(localPath))
        Await FTPManager.DownloadFile("/" & name, FTPManager.GetFtpDownloadPath(), Nothing, CancellationToken.None, True)
        Assert.Equal("log", File.ReadAllText(localPath))
    End Function

    <Fact>
    Public Async Function LogFiles_AreThoseOfTheActiveMachines() As Task
        ' Only names whose machine ID is one of the portal's machines, G12 or T3, are kept: the X9
        ' log and notes.txt drop out, and both G12 files, log and waypoint, come back as root
        ' paths.
        For Each name In {"2024_05_14_Grader 12_G12.gsflogdb", "2024_05_13_Grader 12_G12_waypoint.geogsf", "2024_05_13_Truck 9_X9.gsflogdb", "notes.txt"}
            MakeCloudFile(name)
        Next

        Dim entries = Await FTPManager.GetValvobexLogFilesOnFTP()
        Assert.Equal({"/2024_05_13_Grader 12_G12_waypoint.geogsf", "/2024_05_14_Grader 12_G12.gsflogdb"}, entries.Select(Function(e) e.FullPath))
        ' Listing the logs also saves the portal's machine IDs in the settings.
        Assert.Equal({"G12", "T3"}, Settings.Default.PortailVALVOBEXLastMachineIDs.Cast(Of String))
    End Function

    <Fact>
    Public Async Function WeekExport_SendsTheSettingsAndTheWeekToThePortal() As Task
        ' Monday is DayOfWeek 1 and is sent as it is; the week-number adjustment of 2 is sent with
        ' its sign flipped, as weekOffset=-2.
        Settings.Default.FirstDayOfWeek = DayOfWeek.Monday
        Settings.Default.WeekNumberAjustment = 2
        Await PortailVALVOBEXManager.SetWorkEventSettings()
        Assert.Equal("firstDayOfWeek=1&weekOffset=-2", File.ReadAllText(Path.Combine(_cloud.Store, CloudFixture.User, "settings.txt")))

        Dim events = {New ValvobexLogEvent("Grader 12", "G12", New Date(2024, 5, 14, 8, 0, 0), "Road", "", "North", "Ann", "Cli", 1.5, False, "", False, Nothing)}.ToList
        Dim adjustments = {New ValvobexLogEventAdjustment(1, "G12", "Grader 12", New Date(2024, 5, 15), 0.5, "Road", "North", "Ann", "Cli", "fix", Nothing)}.ToList
        ' The week's approval and the machine's contractor reach every row sent: both rows carry
        ' Approved and Con along with machine ID G12.
        Dim week As New DbWeek(New LogMachine("G12", "Grader 12"), 2024, 20, False, DbWeekApprobation.Approved, "Sue", "")
        Dim machine As New DbMachine("Grader 12", "Grader", 40, False, New Contractor(1, "Con", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' A fixed offset with no daylight saving keeps the conversion plain: local midnight on 13
        ' May is 05:00 UTC, and 23:59:59 on 19 May is 04:59:59 UTC on 20 May.
        Dim utcMinus5 = TimeZoneInfo.CreateCustomTimeZone("UTC-5", TimeSpan.FromHours(-5), "UTC-5", "UTC-5")
        Await PortailVALVOBEXManager.ExportValvobexLogEvents(events, adjustments, week, machine, New Date(2024, 5, 13), New Date(2024, 5, 19), utcMinus5)

        ' insert-1.json holds what the portal received for this account's first export; its rows
        ' are under GsflogEventValues.
        Dim sent = JObject.Parse(File.ReadAllText(Path.Combine(_cloud.Store, CloudFixture.User, "insert-1.json")))
        Dim rows = sent("GsflogEventValues")
        Assert.Equal({"G12 2 Approved Con", "G12 1 Approved Con"}, rows.Select(Function(r) $"{r("machine_id")} {r("paid")} {r("verification")} {r("contractor")}"))
        ' The week runs from midnight to 23:59:59 in the project's time zone.
        Assert.Equal({New Date(2024, 5, 13, 5, 0, 0), New Date(2024, 5, 20, 4, 59, 59)}, {sent("StartTimeStamp").Value(Of Date), sent("EndTimeStamp").Value(Of Date)})

        ' A disabled account is refused on export with the same message as on login.
        SignIn(CloudFixture.Disabled)
        Dim disabled = Await Assert.ThrowsAsync(Of ApplicationException)(Function() PortailVALVOBEXManager.ExportValvobexLogEvents(events, adjustments, week, machine, New Date(2024, 5, 13), New Date(2024, 5, 19), utcMinus5))
        Assert.Equal(Res.VotreCompteEstInactifSurLePortailVALVOBEX, disabled.Message)
    End Function
End Class
