' Shared file-system helpers for the application: a private temp folder under the user's temp
' directory, random unique names inside it, collision-free output file and folder names, file-name
' cleanup, lock checks, short-path lookup, chunked copying with progress, and relative path
' computation. The shared constructor runs once, before any member of the class is first used, and
' empties or creates the temp folder, so temp files do not carry over from one run to the next.
' The temp helpers take names from GetRandomFileName and check the disk until they find a free
' one.
Imports EvneTia
Imports System.IO
Imports System.Windows
Imports System.Threading
Imports System.ComponentModel

Public Class File
    Private Shared _random As New Random()

    ''' <summary>
    ''' Skipped in the WPF designer so that opening a view there does not wipe or create folders on
    ''' disk. Each file and subfolder is deleted on its own and errors are swallowed, so items still
    ''' held open elsewhere are left behind.
    ''' </summary>
    Shared Sub New()
        If Not DesignerProperties.GetIsInDesignMode(New DependencyObject()) Then
            If Directory.Exists(TempFolderPath) Then
                For Each fileName In Directory.GetFiles(TempFolderPath)
                    Try
                        IO.File.Delete(fileName)
                    Catch
                    End Try
                Next
                For Each folder In Directory.GetDirectories(TempFolderPath)
                    Try
                        Directory.Delete(folder, True)
                    Catch
                    End Try
                Next
            Else
                Directory.CreateDirectory(TempFolderPath)
            End If
        End If
    End Sub

    Public Shared ReadOnly Property TempFolderPath As String
        Get
            ' The trailing separator marks the result as a folder path.
            Return Path.Combine(Path.GetTempPath(), "PrisaVio\")
        End Get
    End Property
    Public Shared ReadOnly Property ApplicationPath As String
        Get
            Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    Public Shared ReadOnly Property AppDataPath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VALVOBEX\DALNOREL Windows\")
        End Get
    End Property

    Public Shared Function GetUniqueTempFile(Optional extension As String = ".tmp") As String
        ' Dots are stripped so that ".txt" and "txt" both give a single dot in the name; "tar.gz"
        ' becomes "targz".
        extension = extension.Replace(".", "")

        Dim tmpDir As String = TempFolderPath
        If Not Directory.Exists(tmpDir) Then
            Directory.CreateDirectory(tmpDir)
        End If

        ' Names are "tmp" plus four hex characters, so 65536 are possible; the loop retries until
        ' the name is not on disk. Only the path is returned and no file is created.
        Dim fileName As String = GetRandomFileName() + "." + extension
        While IO.File.Exists(Path.Combine(TempFolderPath, fileName))
            fileName = GetRandomFileName() + "." + extension
        End While

        Return Path.Combine(TempFolderPath, fileName)
    End Function

    Public Shared Function GetUniqueTempFile(subDirectory As String, Optional extension As String = ".tmp") As String
        extension = extension.Replace(".", "")

        Dim tmpDir As String = TempFolderPath
        If Not Directory.Exists(tmpDir) Then
            Directory.CreateDirectory(tmpDir)
        End If
        ' The subfolder is taken relative to the temp folder and is created on demand, including
        ' any nested parts.
        Dim subDir As String = Path.Combine(tmpDir, subDirectory)
        If Not Directory.Exists(subDir) Then
            Directory.CreateDirectory(subDir)
        End If


        Dim fileName As String = GetRandomFileName() + "." + extension
        ' subDir is already rooted, so Path.Combine discards TempFolderPath and the check runs
        ' inside subDir.
        While IO.File.Exists(Path.Combine(TempFolderPath, subDir, fileName))
            fileName = GetRandomFileName() + "." + extension
        End While

        Return Path.Combine(TempFolderPath, subDir, fileName)
    End Function

    Public Shared Function CreateAndGetUniqueTempFolder() As String
        Dim tmpDir As String = TempFolderPath
        If Not Directory.Exists(tmpDir) Then
            Directory.CreateDirectory(tmpDir)
        End If

        Dim dirName As String = GetRandomFileName()
        ' Files are checked as well as folders because a folder cannot be created where a file of
        ' that name exists.
        While IO.File.Exists(Path.Combine(TempFolderPath, dirName)) OrElse Directory.Exists(Path.Combine(TempFolderPath, dirName))
            dirName = GetRandomFileName()
        End While

        Dim subDir As String = Path.Combine(TempFolderPath, dirName)
        Directory.CreateDirectory(subDir)

        Return subDir
    End Function

    ''' <summary>
    ''' Draws four characters from a 16-symbol alphabet using the shared Random, giving names such
    ''' as "tmp3FA0".
    ''' </summary>
    Private Shared Function GetRandomFileName() As String
        Dim alphabet As String = "ABCDEF0123456789"
        Return "tmp" & alphabet.Chars(_random.Next(0, 16)) & alphabet.Chars(_random.Next(0, 16)) & alphabet.Chars(_random.Next(0, 16)) & alphabet.Chars(_random.Next(0, 16))
    End Function

    Public Shared Function TrimTrailingNumbers(fileName As String) As String
        Return TrimCharacters(fileName, "0123456789")
    End Function

    Public Shared Function TrimTrailingNumbersAndUnderscore(fileName As String) As String
        Return TrimCharacters(fileName, "0123456789_")
    End Function

    ''' <summary>
    ''' Removes listed characters from the end one at a time. If nothing would remain, the original
    ''' string is returned instead, so "123" stays "123" while "report12" becomes "report".
    ''' </summary>
    Private Shared Function TrimCharacters(str As String, charactersToTrim As String)
        Dim output = String.Copy(str)

        While output.Length > 0 AndAlso charactersToTrim.Contains(output.Last())
            output = output.Substring(0, output.Length - 1)
            If output.Length = 0 Then
                Return str
            End If
        End While

        Return output
    End Function

    ''' <summary>
    ''' A folder that does not exist yet is returned unchanged. Otherwise, starting at 2, the loop
    ''' replaces the name's trailing digits with a counter until no folder of that name exists: if
    ''' "C:\out\run1" exists it tries "C:\out\run2", then "run3", and so on.
    ''' </summary>
    Public Shared Function GetUniqueOutputFolder(outputFolder As String) As String
        Dim outputFolderName As String = Path.GetFileName(outputFolder)
        Dim outputFolderParentFolder As String = Path.GetDirectoryName(outputFolder)

        Dim uniqueOutputFoldername As String = outputFolder
        Dim i As Integer = 2

        While Directory.Exists(uniqueOutputFoldername)
            uniqueOutputFoldername = Path.Combine(outputFolderParentFolder, TrimTrailingNumbers(outputFolderName) + i.ToString())
            i = i + 1
        End While

        Return uniqueOutputFoldername
    End Function

    Public Shared Function GetUniqueOutputPath(outputPath As String) As String
        Dim directory As String = Path.GetDirectoryName(outputPath)
        Dim fileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(outputPath)
        ' The base name drops trailing digits and then underscores, so "report_3" becomes "report"
        ' and the candidates are "report_2", "report_3" and so on. The first candidate is the
        ' unchanged name; only the suffixed ones use the base.
        Dim filename As String = TrimTrailingNumbers(Path.GetFileNameWithoutExtension(outputPath))
        filename = filename.Trim("_"c)
        Dim extension As String = Path.GetExtension(outputPath)

        Dim i As Integer = 2

        outputPath = Path.Combine(directory, fileNameWithoutExtension + extension)
        While IO.File.Exists(outputPath)
            outputPath = Path.Combine(directory, filename & "_" & i.ToString() + extension)
            i = i + 1
        End While

        Return outputPath
    End Function

    Public Shared Function GetSafeFileName(fileName As String) As String
        ' Each run of invalid characters becomes one underscore because empty pieces are dropped,
        ' and trailing dots are removed: "a::b?c." gives "a_b_c".
        Return String.Join("_", fileName.Split(Path.GetInvalidFileNameChars(), StringSplitOptions.RemoveEmptyEntries)).TrimEnd("."c)
    End Function

    ''' <summary>
    ''' Opening for read with FileShare.None fails with an IOException while any other handle is
    ''' open. A missing file raises FileNotFoundException, which derives from IOException, so it
    ''' also yields True. Other exceptions, such as access denied, propagate.
    ''' </summary>
    <DebuggerHidden()>
    Public Shared Function IsFileLocked(filePath As String) As Boolean
        Dim file As New FileInfo(filePath)
        Dim stream As IO.FileStream = Nothing

        Try
            stream = file.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Catch ex As IO.IOException
            Return True
        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try
        Return False
    End Function

    Private Const MAX_PATH As Integer = 255
    Public Shared Function GetShortPath(path As String) As String
        ' Fills a 255-character buffer through the Win32 call and returns whatever the buffer
        ' holds; the call's return value is not examined.
        Dim shortPath As New Text.StringBuilder(MAX_PATH)
        GetShortPathName(path, shortPath, MAX_PATH)
        Return shortPath.ToString()
    End Function

    <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function GetShortPathName(
                                        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)>
                ByVal path As String,
                                        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)>
                ByVal shortPath As Text.StringBuilder,
                                        ByVal shortPathLength As Integer) _
                                        As Integer
    End Function

    Public Shared Sub CopyWithProgress(sourcePath As String, targetPath As String, progressCallback As Action(Of Integer), cancellationToken As System.Threading.CancellationToken)
        ' Upper bound 1048575 gives a 1 MiB buffer of 1048576 bytes.
        Dim buffer(1048575) As Byte
        ' Starting at -1 makes the first chunk always report. After that the callback fires only
        ' when the rounded percentage changes.
        Dim progress As Integer = -1
        ' FileShare.ReadWrite lets the source be copied while another process still has it open
        ' for writing.
        Using source As FileStream = IO.File.Open(sourcePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim fileSize As Long = source.Length
            Using dest As FileStream = IO.File.Create(targetPath)
                Dim totalBytes As Long = 0
                Dim currentBlockSize As Integer = 0
                currentBlockSize = source.Read(buffer, 0, buffer.Length)

                ' An empty source never enters the loop, so an empty target is created and no
                ' progress is reported.
                While (currentBlockSize > 0)
                    ' Checked before each write and throws OperationCanceledException; the Using
                    ' blocks close both streams, leaving a partial target file.
                    cancellationToken.ThrowIfCancellationRequested()

                    totalBytes += currentBlockSize
                    dest.Write(buffer, 0, currentBlockSize)
                    ' For a 3 MiB source this reports 33, 67 and 100, because CInt rounds 33.33
                    ' and 66.67.
                    Dim percentageComplete As Integer = CInt(CDbl(totalBytes) / CDbl(fileSize) * 100)
                    If percentageComplete <> progress Then
                        progressCallback.Invoke(percentageComplete)
                    End If
                    progress = percentageComplete
                    currentBlockSize = source.Read(buffer, 0, buffer.Length)
                End While
            End Using
        End Using
    End Sub

    Public Shared Function GetRelativePath(fromPath As String, toPath As String) As String
        If String.IsNullOrEmpty(fromPath) Then Throw New ArgumentNullException("fromPath")
        If String.IsNullOrEmpty(toPath) Then Throw New ArgumentNullException("toPath")

        ' Paths without an extension are treated as folders and get a trailing separator, so
        ' MakeRelativeUri works relative to the folder itself and not its parent. For example,
        ' going from "C:\a\b" to "C:\a\c\d.txt" gives "../c/d.txt".
        Dim fromUri As Uri = New Uri(AppendDirectorySeparatorChar(fromPath))
        Dim toUri As Uri = New Uri(AppendDirectorySeparatorChar(toPath))

        If fromUri.Scheme <> toUri.Scheme Then Return toPath ' path can't be made relative.

        Dim relativeUri As Uri = fromUri.MakeRelativeUri(toUri)
        ' MakeRelativeUri escapes characters such as spaces as %20; unescaping restores them.
        Dim relativePath As String = Uri.UnescapeDataString(relativeUri.ToString())

        ' URI output uses forward slashes, so file paths are turned back into platform separators,
        ' as in "..\c\d.txt".
        If String.Equals(toUri.Scheme, Uri.UriSchemeFile, StringComparison.OrdinalIgnoreCase) Then
            relativePath = relativePath.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar)
        End If

        Return relativePath
    End Function

    Private Shared Function AppendDirectorySeparatorChar(inputPath As String) As String
        ' Append a slash only if the path is a directory and does not have a slash.
        If Not Path.HasExtension(inputPath) AndAlso Not inputPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            Return inputPath & Path.DirectorySeparatorChar
        End If

        Return inputPath
    End Function

End Class
