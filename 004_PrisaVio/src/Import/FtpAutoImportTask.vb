' Finds machine log files on the FTP server that would add days missing from the local database,
' then downloads and imports them per machine. GetFtpEntriesToDownload builds one list per
' machine, paired with that machine's latest database day. AreNewFilesAvailableToDownload only
' checks whether that result is non-empty. ExecuteProcessAsync downloads each machine's files,
' runs an ImportValvobexLogTask on them, merges its errors and records the files as imported so
' later runs skip them.
Imports EvneTia
Imports EvneTia.SQLite
Imports System.Threading

Namespace Import
	Public Class FtpAutoImportTask
		Inherits PrisaVio.Processing.ProcessingTask

		''' <summary>
		''' Used twice: as the age limit in days for waypoint-suffix files, and as the number of
		''' days before its log date that a .logpkg file is taken to cover.
		''' </summary>
		Private Const DAYS_TO_DOWNLOAD As Integer = 21
		''' <summary>
		''' Merged from each machine's import task; a repeated key overwrites the earlier entry, and
		''' nothing here clears it between runs.
		''' </summary>
		Private _importErrors As New Dictionary(Of String, Exception)

		Protected Overrides ReadOnly Property TaskDisplayName() As String
			Get
				Return My.Resources.FTPDownload
			End Get
		End Property

		Public ReadOnly Property ImportErrors() As Dictionary(Of String, Exception)
			Get
				Return _importErrors
			End Get
		End Property

		Public Sub New(ByVal callerWindow As System.Windows.Window)
			MyBase.New(callerWindow)
			IsMultiProgress = True
		End Sub

		Protected Overrides Sub Validate()

		End Sub

		Protected Overrides Sub CleanUpAfterException()

		End Sub

		Private Shared Async Function GetFtpEntriesToDownload() As Task(Of List(Of (Date, List(Of PrisaVio.FTP.ValvobexLogFtpEntry))))

			Dim projectStartDate = Await EvneTia.SQLite.Database.ProjectStartDate.GetStartDate()
			Dim importedFiles = Await EvneTia.SQLite.Database.ImportedFiles.Query()
			Dim filesToDownload = Await PrisaVio.FTP.FTPManager.GetValvobexLogFilesOnFTP("")

			' AndAlso binds tighter than OrElse, so this age limit applies only to waypoint-suffix
			' files; files matched by extension pass here regardless of age.
			filesToDownload = filesToDownload.Where(Function(f) ValvobexLogFileInfo.GSFLOG_FILE_EXTENSIONS.Contains(System.IO.Path.GetExtension(f.FileName).ToLower) _
																OrElse f.FileName.ToLower.EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX.ToLower) AndAlso (System.DateTime.Now - f.FileDate).TotalDays < DAYS_TO_DOWNLOAD).ToList()

			'group by machine
			Dim filesByMachine = filesToDownload.GroupBy(Function(f) New LogMachine(f.MachineID, f.MachineName))

			Dim itemsToDownload = New List(Of (Date, List(Of PrisaVio.FTP.ValvobexLogFtpEntry)))()
			Dim hiddenMachines = Await EvneTia.SQLite.Database.HiddenMachines.Query()

			For Each g In filesByMachine
				Dim machine = g.Key

				If String.IsNullOrEmpty(machine.Name) OrElse String.IsNullOrEmpty(machine.ID) Then
					Continue For
				End If

				If hiddenMachines.Any(Function(hm) hm.MachineName = machine.Name AndAlso hm.MachineID = machine.ID) Then
					Continue For
				End If

				' A file counts as imported only when a record has the same name and an equal or
				' larger size, so a file that grew on the server is offered again. File dates up
				' to 30 days away in either direction pass.
				Dim machineFilesToDownload = g.Where(Function(f) Not importedFiles.Any(Function(imported) imported.FileName = f.FileName AndAlso imported.FileSize >= f.FileSize)) _
																	.Where(Function(ftpEntry) Not String.IsNullOrEmpty(ftpEntry.MachineName) _
																						AndAlso Not String.IsNullOrEmpty(ftpEntry.MachineID) _
																						AndAlso ftpEntry.LogDate IsNot Nothing) _
																	.Where(Function(ftpEntry) Math.Abs((System.DateTime.Now - ftpEntry.FileDate).TotalDays) <= 30)

				If projectStartDate.HasValue Then
					' CBool is needed because comparing the nullable LogDate yields a nullable
					' Boolean.
					machineFilesToDownload = machineFilesToDownload.Where(Function(ftpEntry) CBool(ftpEntry.LogDate >= projectStartDate))
				End If

				If Not machineFilesToDownload.Any Then

				Else
					Dim databaseDays = Await Database.QueryDates(machine)
					Dim latestDatabaseDay As Date
					Dim dbDatesList As List(Of Date)

					If Not databaseDays.Any() Then
						latestDatabaseDay = Date.MinValue
						dbDatesList = databaseDays
					Else
						latestDatabaseDay = databaseDays.OrderByDescending(Function(d) d).First()
						' The latest day is left out of the known dates, so files dated on that
						' day still count as adding days and are downloaded again.
						dbDatesList = databaseDays.Except({latestDatabaseDay}).ToList
					End If

					Dim ftpEntriesToDownload = New List(Of PrisaVio.FTP.ValvobexLogFtpEntry)

					' Newest first. With database days D-2, D-1 and D, dbDatesList is {D-2, D-1}.
					' A file dated D is taken and D joins the list, so a second file dated D is
					' skipped. A plain file dated D-1 is skipped because it is before D.
					For Each ftpEntry In machineFilesToDownload.OrderByDescending(Function(f) f.LogDate)

						'compute days covered by the fileToDownload
						Dim days = New List(Of Date)
						days.Add(ftpEntry.LogDate.Value)

						If ftpEntry.FileName.ToLower.EndsWith(".logpkg") Then
							For i = 1 To DAYS_TO_DOWNLOAD
								days.Add(ftpEntry.LogDate.Value.AddDays(-i))
							Next
						End If

						'if fileToDownload includes days not already in db, add fileToDownload to download list
						Dim addedDays = days.Where(Function(d) d >= latestDatabaseDay).Except(dbDatesList)

						If addedDays.Any Then
							ftpEntriesToDownload.Add(ftpEntry)
							dbDatesList.Add(ftpEntry.LogDate.Value)
						End If

					Next

					If ftpEntriesToDownload.Any Then
						' Item1 passes the latest database day to the import task; it is
						' Date.MinValue when the machine has no days yet.
						itemsToDownload.Add((latestDatabaseDay, ftpEntriesToDownload))
					End If
				End If


			Next

			Return itemsToDownload
		End Function


		Public Shared Async Function AreNewFilesAvailableToDownload() As Task(Of Boolean)
			Dim itemsToDownload = Await GetFtpEntriesToDownload()

			Return itemsToDownload.Any

		End Function

		Protected Overrides Async Function ExecuteProcessAsync() As Task

			Status = My.Resources.Download

			Dim timeZoneInfo = Await Database.GetTimeZoneAsync()

			Dim itemsToDownload = Await GetFtpEntriesToDownload()

			If Not itemsToDownload.Any Then
				Throw New ApplicationException(My.Resources.AucunNouveauFichierÀImporter)
			End If

			MaxNumberOfSteps = itemsToDownload.Sum(Function(e) e.Item2.Count)
			ResetStep()

			Dim filesImportedState = New List(Of String)

			For Each itemToDownload In itemsToDownload
				Dim importedFiles = New List(Of String)

				For Each f In itemToDownload.Item2.OrderBy(Function(e) e.FileName)
					SubStatus = f.FileName
					' If cancelled, files downloaded so far are not yet recorded as imported, so a
					' later run offers them again.
					Me.CancellationTokenSource.Token.ThrowIfCancellationRequested()
					ResetSubStep()
					Dim fullDownloadedFileName = Await PrisaVio.FTP.FTPManager.DownloadFile(f.FullPath, PrisaVio.FTP.FTPManager.GetFtpDownloadPath(), Sub(i As Integer) SetSubStep(i), CancellationTokenSource.Token, False)

					filesImportedState.Add(System.IO.Path.GetFileName(fullDownloadedFileName))
					importedFiles.Add(fullDownloadedFileName)

					PerformStep()
				Next

				Dim importValvobexLogTask = New ImportValvobexLogTask(importedFiles, timeZoneInfo, CallerWindow, itemToDownload.Item1, False)
				' The nested task reports into this task's sub-step and shares its cancellation
				' source.
				importValvobexLogTask.UseExistingProgress(New Progress(Of PrisaVio.Processing.ProcessingTask.TaskProgress)(Sub(taskProgress As PrisaVio.Processing.ProcessingTask.TaskProgress) SetSubStep(taskProgress.Progress)), CancellationTokenSource)
				Await importValvobexLogTask.Execute()

				For Each kvp As KeyValuePair(Of String, Exception) In importValvobexLogTask.ImportErrors
					_importErrors(kvp.Key) = kvp.Value
				Next

				' The FTP size stored here is what the name-and-size check in
				' GetFtpEntriesToDownload compares against.
				Await Database.ImportedFiles.Add(itemToDownload.Item2.Select(Function(f) New EvneTia.ImportedFile(f.FileName, f.FileSize)).ToList())


				CancellationTokenSource.Token.ThrowIfCancellationRequested()

			Next

			Await ImportHistory.Log(filesImportedState)

		End Function

	End Class
End Namespace
