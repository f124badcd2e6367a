Imports System.IO
Imports System.Threading
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.FTP
Imports Xunit
Imports PortailVALVOBEXManager = PrisaVio.PortailVALVOBEXManager
Imports Settings = PrisaVio.My.MySettings

''' <summary>
''' The cloud profiles window's job beneath its view model (which holds a Window, so it does not load here): the calls
''' CloudProfilesViewModel's Upload, Download and cloud Delete commands make, in their order, between Listes and the
''' *Profiles tables.
''' </summary>
<Collection("Database")>
Public Class CloudProfilesTests
    Implements IClassFixture(Of CloudFixture), IDisposable

    Private ReadOnly _data As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New(cloud As CloudFixture)
        Directory.CreateDirectory(_data)
        Settings.Default.DataLocation = _data
        Settings.Default.PortailVALVOBEXUsername = CloudFixture.User
        Settings.Default.PortailVALVOBEXPassword = PortailVALVOBEXManager.EncryptString(PortailVALVOBEXManager.ToSecureString(CloudFixture.Password))
        Database.DatabasePath = Path.Combine(_data, "config.smfdata")
        Database.CreateNewDatabase(Database.DatabasePath, New List(Of String) From {"Road", "Ditch"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Database.DatabasePath = Nothing
        CloudFixture.ClearCloudFolder()
        Directory.Delete(_data, True)
    End Sub

    <Fact>
    Public Async Function EventProfile_UploadedDownloadedAndDeleted_AddsOnlyNewEventsAndReplacesTheSameNamedProfile() As Task
        ' Upload: the profile is exported to a temporary folder, whose files go to Listes.
        Dim upload = Directory.CreateDirectory(Path.Combine(_data, "up")).FullName
        ListProfile.ExportEvents(upload, New ListProfile("Day", {"road ", "Grading"}.ToList))
        For Each file In Directory.GetFiles(upload)
            Await FTPManager.UploadFile(file, "Listes", Nothing, Nothing)
        Next
        Dim cloudItem = (Await FTPManager.GetFilesOnFtp("Listes")).Single
        Assert.StartsWith(ListProfile.GetFilePrefixFromType(ListProfile.Types.Event) & "_", cloudItem.Name)

        ' Download over a local profile whose name differs only in case and spaces.
        Await Database.EventsProfiles.Add(New ListProfile(" DAY", {"Ditch"}.ToList))
        Dim download = Directory.CreateDirectory(Path.Combine(_data, "down")).FullName
        Dim values = ListProfile.GetValues(Await FTPManager.DownloadFile("Listes/" + cloudItem.Name, download, Nothing, CancellationToken.None, False))
        Dim loadedEvents = Await Database.Events.Query
        Await Database.Events.Add((From v In values Where loadedEvents.Any(Function(e) (e.Name.Trim().ToLower() = v.Trim().ToLower())) = False Select New [Event](v, Nothing, False, Nothing)).ToList)
        Dim localItem = (Await Database.EventsProfiles.Query).FirstOrDefault(Function(e) e.Name.Trim.ToLower = "day")
        Await Database.EventsProfiles.Delete({localItem}.ToList)
        Await Database.EventsProfiles.Add(New ListProfile("Day", values))

        ' "road " is the stored "Road"; "Grading" comes in with its paid status to be determined.
        Assert.Equal({"Ditch", "Grading", "Road"}, (Await Database.Events.Query).Select(Function(e) e.Name).OrderBy(Function(n) n))
        Assert.Null((Await Database.Events.Query).Single(Function(e) e.Name = "Grading").IsPaid)
        Dim profile = (Await Database.EventsProfiles.Query).Single
        Assert.Equal({"Day", "road ", "Grading"}, {profile.Name}.Concat(profile.Values))

        Await FTPManager.DeleteFilesOnFtp({cloudItem.Name}.ToList, "Listes")
        Assert.Empty(Await FTPManager.GetFilesOnFtp("Listes"))
    End Function
End Class
