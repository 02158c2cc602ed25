Imports System.IO

''' <summary>
''' Form that runs once when shown: it frees space by deleting the oldest files inside the 7z
''' archives, zips every log subfolder into its own archive, then drops archives left with no files.
''' </summary>
Public Class ZipVehicleLogs

    Dim StrCommand As String
    Dim ListCmd() As String
    Dim bCmdLine As Boolean

    Dim LogFolder As String
    Dim StartTime As Date

    Const ArchFormat As String = "7z"
    ''' <summary>
    ''' Relative paths are resolved against the current working directory, not the executable's
    ''' folder.
    ''' </summary>
    Const cZipexe As String = "..\..\..\External\tools\bin\7z.exe"

    Const cLogZipper As String = "../../../Data/User/Logs/ZipVehicleLogs.log"

    Const cZipCreateArgument As String = "a"
    ''' <summary>
    ''' Appended after the folder path, so "\*" adds the folder's contents. -sdel removes source
    ''' files once they are stored. -ms=off keeps the archive non-solid, so the "d" command can
    ''' later remove single files.
    ''' </summary>
    Const cZipCreateOption As String = "\* -mx3 -mmt=on -ms=off -sdel -stl -t7z"


    Const cZipListArgument As String = "l"

    Const cZipDeleteArgument As String = "d"
    ''' <summary>
    ''' -r makes the path match in subfolders of the archive as well.
    ''' </summary>
    Const cZipDeleteOption As String = " -r -stl"

    '-- Used by the processor to create and start a new process that runs the compression appplication
    Dim psi As ProcessStartInfo
    Dim cmd As Process
    Dim Proc As ProcessStartInfo


    ' Used to hold the file to be extracted
    Dim myRegexMatching As New CRegexMatching

    '--- Used for the file listing 
    Dim ListFileName As String
    Dim ListFile As StreamWriter

    Dim LogFile As StreamWriter

    Dim ListFileFolder As String

    Dim bFlagDebug As Boolean

    ' DATE    HEURE   TAILLE    NOM 
    Const Index_Date As Integer = 1
    ''' <summary>
    ''' Positions in the match array filled by splitRegex; they must follow the groups of
    ''' Regex_LogFile.
    ''' </summary>
    Const Index_Time As Integer = 7
    Const Index_Taille As Integer = 12
    Const Index_Path As Integer = 13

    Dim ZipContent As New List(Of LogInfo)

    ''' <summary>
    ''' 100 MiB = 104,857,600 bytes. It is the headroom required on C:\ and also the amount the
    ''' cleanup tries to delete.
    ''' </summary>
    Const MaxLogSize As Integer = 100 * 1024 * 1024


    ''' <summary>
    ''' One file entry listed inside an archive. The date and size are kept as the text read from
    ''' the listing.
    ''' </summary>
    Public Structure LogInfo
        Dim LogDate As String
        Dim LogSize As String
        Dim LogPath As String
        Dim ArchiveName As String
        Dim Flag_Delete As Boolean
    End Structure

    ''' <summary>
    ''' Opens the log on first use, overwriting the previous run's file. The timestamp is the time
    ''' elapsed since StartTime, e.g. 00:00:01.2500000.
    ''' </summary>
    Private Sub LogStep(ByVal strFunction As String, ByVal strLog As String)
        If (LogFile Is Nothing) Then
            LogFile = New StreamWriter(cLogZipper)
        End If

        Dim TimeStamp As String = (Date.Now.Subtract(StartTime)).ToString
        LogFile.WriteLine(TimeStamp & " : " & strFunction & " - " & strLog)
    End Sub


    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        StartTime = Date.Now
        Dim bError As Boolean = False
        LogStep("Form1_Load", "Start zip process ...")
        bFlagDebug = False
        bCmdLine = False
        StrCommand = Command().ToLower
        If StrCommand <> "" Then
            bCmdLine = True
            ListCmd = StrCommand.Split(","c)
            For Each cmd As String In ListCmd
                ' Arguments are comma-separated and lower-cased. "-debug" forces the archive
                ' cleanup to run even with enough free space.
                If cmd = "-debug" Then
                    bFlagDebug = True
                    LogStep("Form1_Load", "Argument passed : " & cmd)
                End If
            Next
        End If


        LogFolder = Environment.ExpandEnvironmentVariables("%USERPROFILE%\Desktop\clip_logs\VehicleLogs")
        If Not System.IO.Directory.Exists(LogFolder) Then
            LogStep("Form1_Load", "ERROR " & LogFolder & " Not found")
            bError = True
        End If

        If Not System.IO.File.Exists(cZipexe) Then
            LogStep("Form1_Load", "ERROR ..\..\..\External\tools\bin\7z.exe Not found")
            bError = True
        End If
        If (bError) Then
            ' LogStep has already run above, so LogFile is open here.
            LogFile.Close()
            Me.Close()
        End If

    End Sub

    Private Function GetTotalFreeSpace(driveName As String) As Long
        Dim drive As IO.DriveInfo
        For Each drive In IO.DriveInfo.GetDrives()
            ' DriveInfo names carry a trailing backslash, so callers must pass "C:\" rather than
            ' "C:".
            If drive.IsReady = True And drive.Name = driveName Then
                LogStep("ZipLogs_Shown", "GetTotalFreeSpace : " & drive.TotalFreeSpace.ToString)
                Return drive.TotalFreeSpace
            End If
        Next

        Return -1
    End Function

    Private Sub ZipLogs_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        ' Returns -1 when C:\ is missing or not ready. That is always below the required space, so
        ' the cleanup runs.
        Dim FreeDiskSpace As Long = GetTotalFreeSpace("C:\")
        Dim logFileInfo As FileInfo


        LogStep("ZipLogs_Shown", "Start Scanning Log files ...")

        Text = "Scanning Log files ..."
        ' Lets the new title repaint before the blocking archive scan.
        My.Application.DoEvents()

        Dim bError As Boolean = False

        '----- Need to create a list file in a temp folder 
        ListFileFolder = Environment.ExpandEnvironmentVariables("%Temp%")
        LogStep("ZipLogs_Shown", "ListFileFolder =" & ListFileFolder)
        '---- Need to open all log files

        LogStep("ZipLogs_Shown", "LogFolder =" & LogFolder)

        myRegexMatching.setOutputFolder(ListFileFolder)

        psi = New ProcessStartInfo
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentUICulture.TextInfo.OEMCodePage)

        ' LogInfo is a Structure, so each Add stores a copy and reusing CurrentLog is harmless.
        Dim CurrentLog As LogInfo
        Dim total As Long = 0
        Dim output As String
        Dim ListMatches() As String = {}

        Dim ResortedZipContent As IEnumerable(Of LogInfo)
        Dim maxArchive As Integer
        Dim iArchive As Integer
        Dim ArchiveName As String
        Dim iLogfile As Integer

        ' Foreach archive to analyse
        For Each ArchiveFile As String In System.IO.Directory.GetFiles(LogFolder, "*.7z")
            '----- Here we can open all 7z archives to find their names and products
            ' 2. Open an archive (just a dir now, to see if it works ...)
            With psi
                .FileName = cZipexe
                .Arguments = cZipListArgument & " """ & ArchiveFile & """"
                .UseShellExecute = False
                .RedirectStandardError = False
                .RedirectStandardOutput = True
                .CreateNoWindow = True
            End With
            ' Lets go own an use it -------------------------------------------------------------------------------
            cmd = New Process With {.StartInfo = psi}
            cmd.Start()

            ' Lets get the archive content
            Do While Not cmd.StandardOutput.EndOfStream
                output = cmd.StandardOutput.ReadLine
                ' Lines that do not match are ignored, so only file entries are collected.
                If myRegexMatching.splitRegex(CRegexMatching.TRegexpType.Regex_LogFile, output, ListMatches) Then
                    LogStep("ZipLogs_Shown", "found archive --> in " & ArchiveFile)
                    LogStep("ZipLogs_Shown", " : " & output)
                    ' The later sort compares this string. Oldest-first holds only while the date
                    ' and time text sort as text in time order.
                    CurrentLog.LogDate = ListMatches(Index_Date) & " _ " & ListMatches(Index_Time)
                    CurrentLog.LogSize = ListMatches(Index_Taille)
                    CurrentLog.LogPath = ListMatches(Index_Path)
                    CurrentLog.ArchiveName = ArchiveFile
                    CurrentLog.Flag_Delete = False
                    LogStep("ZipLogs_Shown", "LogDate:" & CurrentLog.LogDate & "    LogSize:" & CurrentLog.LogSize & "    LogPath:" & CurrentLog.LogPath & "    ArchiveName:" & CurrentLog.ArchiveName)
                    ' Sum of all archived file sizes, compared with free space below.
                    total += CDbl(CurrentLog.LogSize)
                    ZipContent.Add(CurrentLog)
                End If
            Loop
            cmd.Dispose()
        Next

        ' lets order by date
        ' ------------------
        ResortedZipContent = From LogInfo As LogInfo In ZipContent Order By LogInfo.LogDate
        LogStep("ZipLogs_Shown", "Sorted log files by date")
        ' DATE    HEURE   TAILLE    NOM 
        For Each SortedLog As LogInfo In ResortedZipContent
            LogStep("ZipLogs_Shown", " " & SortedLog.LogDate & "   " & SortedLog.ArchiveName & "    " & SortedLog.LogPath & "    " & SortedLog.LogSize)
        Next


        ' #### Treatment and Delete file ###


        '### ZIPPING PART ####


        If (FreeDiskSpace < (total + MaxLogSize) Or bFlagDebug) Then
            LogStep("ZipLogs_Shown", "critical disk space, need to free space ...")
            LogStep("ZipLogs_Shown", "Deleting oldest archives ")

            Text = "Deleting oldest archives to free space ..."
            My.Application.DoEvents()

            ' Counts file entries, not archives. ResortedZipContent is a query that re-sorts
            ' ZipContent on each Count or index call. ZipContent is not changed here, so the order
            ' stays stable.
            maxArchive = ResortedZipContent.Count ' foreach archive present try to find the oldest files to delete
            total = 0
            iLogfile = 0
            ' Overwritten each run. It records every archive and path whose delete succeeded.
            ListFile = New StreamWriter(ListFileFolder & "\ListFile.txt")

            ' Deletes oldest entries until at least MaxLogSize bytes are counted or the list ends.
            ' Example: 60 MB then 50 MB gives 110 MB, so two files go.
            While (total < MaxLogSize And iLogfile < maxArchive)
                ' LogSize is text converted to a number here. A non-numeric size throws.
                total = total + ResortedZipContent(iLogfile).LogSize    ' its size ...
                ArchiveName = ResortedZipContent(iLogfile).ArchiveName
                LogStep("ZipLogs_Shown", "deleting file " & ResortedZipContent(iLogfile).LogPath & " in archive " & ArchiveName)

                ' 3. we delete the file
                With psi
                    ' Lets define the 7z arguments
                    .FileName = cZipexe
                    .Arguments = cZipDeleteArgument & " """ & ArchiveName & """ """ & ResortedZipContent(iLogfile).LogPath & """" & cZipDeleteOption
                    .UseShellExecute = False
                    .RedirectStandardError = True
                    .RedirectStandardOutput = True
                    .CreateNoWindow = True
                End With
                ' Lets go own an use it -------------------------------------------------------------------------------
                cmd = New Process With {.StartInfo = psi}
                ' -- Starting process to delete file
                '-- Let deleting the file
                Try
                    cmd.Start()
                Catch ex As Exception
                    LogStep("ZipLogs_Shown", "Error deleting : unable to delete " & ResortedZipContent(iLogfile).LogPath & "; probably in use in CLIP.")
                    output = cmd.StandardError.ReadToEnd
                    If output <> "" Then
                        LogStep("ZipLogs_Shown", "ERROR !" & vbCrLf & output)
                    End If
                End Try

                ' Waiting for process to end
                Do
                Loop Until cmd.HasExited = True


                ' Garder les noms de fichier/path pour les ajouter à la liste lorsque le résultat est valide    PB --> sur BootupVMDebug.log
                If cmd.ExitCode = 0 Then
                    ListFile.WriteLine(ArchiveName & " : " & ResortedZipContent(iLogfile).LogPath)
                Else
                    total = total - ResortedZipContent(iLogfile).LogSize
                End If
                cmd.Dispose()
                iLogfile += 1
            End While
            ListFile.Close()
        End If


        ' Find or create missing archive and zip files !
        LogStep("ZipLogs_Shown", "zipping new created logs ...")


        Dim maxValue As Integer
        Dim LogDirs() As String = System.IO.Directory.GetDirectories(LogFolder)
        maxValue = LogDirs.Length
        Dim iLogFolder As Integer = 0
        Text = "Compressing new logs ..."
        ZipProgressBar.Maximum = maxValue
        ZipProgressBar.Value = iLogFolder
        Me.Refresh()
        My.Application.DoEvents()


        For Each LogDir As String In LogDirs
            Console.WriteLine(LogDir)
            Dim foldernames() As String = LogDir.Split("\"c, "/"c)

            If (foldernames.Length <> 0) Then

                Dim folder As String = foldernames(foldernames.Length - 1)

                ' lets zip the folder
                With psi
                    .FileName = cZipexe
                    ' "a" adds to an existing archive of the same name, so a folder zipped again
                    ' is merged into its old archive.
                    .Arguments = cZipCreateArgument & " """ & LogFolder & "\" & folder & ".7z""  """ & LogDir & """" & cZipCreateOption
                    .UseShellExecute = False
                    .RedirectStandardError = True
                    .RedirectStandardOutput = True
                    .CreateNoWindow = True
                End With
                LogStep("ZipLogs_Shown", "zipping " & folder & ".7z")
                cmd = New Process With {.StartInfo = psi}
                Try
                    cmd.Start()
                Catch ex As Exception
                    ' NOK not able to create archive ??! seems different than ours ... probably in use, but in CLIP we don't have scheduled task ! to be checked.
                    LogStep("ZipLogs_Shown", "Error zipping : unable to add " & folder & "; probably in use in CLIP.")
                    output = cmd.StandardError.ReadToEnd
                    If output <> "" Then
                        LogStep("ZipLogs_Shown", "ERROR !" & vbCrLf & output)
                    End If
                End Try
                iLogFolder += 1
                ZipProgressBar.Value = iLogFolder
                Text = "Compressing new logs, " & iLogFolder.ToString & "/" & maxValue.ToString & " ..."
                Me.Refresh()
                My.Application.DoEvents()

                ' Waiting for process to end
                Do Until cmd.HasExited = True
                    ' ReadToEnd blocks until 7z closes its error stream, so this effectively waits
                    ' for the archive to finish.
                    My.Application.DoEvents()
                    output = cmd.StandardError.ReadToEnd
                    If output <> "" Then
                        LogStep("ZipLogs_Shown", "ERROR !" & vbCrLf & output)
                    End If
                Loop
                ' Lets delete the folder
                LogStep("ZipLogs_Shown", "deleting folder " & LogDir)

                Try
                    ' Runs only after 7z has exited without error. -sdel has already removed the
                    ' stored files, and this removes the remaining folder tree.
                    If cmd.ExitCode = 0 Then System.IO.Directory.Delete(LogDir, True)

                Catch ex As Exception
                    LogStep("ZipLogs_Shown", "Error : " & vbCrLf & vbCrLf & ex.ToString)

                End Try
                cmd.Dispose()
            End If
        Next

        ' Must follow the deletions above, which can leave archives with no files.
        CleanZipFolders()

        LogStep("ZipLogs_Shown", "End of treatment")
        LogFile.Close()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Deletes every .7z in LogFolder that 7z lists without error and with no line matching
    ''' Regex_LogFile.
    ''' </summary>
    Public Sub CleanZipFolders()
        ' ## CHECKS for empty archives


        Dim output As String
        Dim ListMatches() As String = {}

        ' Foreach archive to analyse
        For Each ArchiveFile As String In System.IO.Directory.GetFiles(LogFolder, "*.7z")
            '----- Here we can open all 7z archives to find their names and products
            ' 2. Open an archive (just a dir now, to see if it works ...)
            With psi
                .FileName = cZipexe
                .Arguments = cZipListArgument & " """ & ArchiveFile & """"
                .UseShellExecute = False
                .RedirectStandardError = True
                .RedirectStandardOutput = True
                .CreateNoWindow = True
            End With
            ' Lets go own an use it -------------------------------------------------------------------------------
            cmd = New Process With {.StartInfo = psi}
            Try
                cmd.Start()
            Catch ex As Exception
                ' NOK not able to create archive ??! seems different than ours ... probably in use, but in CLIP we don't have scheduled task ! to be checked.
                LogStep("ZipLogs_Shown", "Error deleting : unable to delete empty folder " & ArchiveFile & "; probably in use in CLIP.")
                output = cmd.StandardError.ReadToEnd
                If output <> "" Then
                    LogStep("ZipLogs_Shown", "ERROR !" & vbCrLf & output)
                End If
            End Try

            ' Lets get the archive content
            Dim count As Integer = 0
            Do While Not cmd.StandardOutput.EndOfStream
                output = cmd.StandardOutput.ReadLine
                If myRegexMatching.splitRegex(CRegexMatching.TRegexpType.Regex_LogFile, output, ListMatches) Then
                    count += 1
                End If
            Loop
            cmd.WaitForExit()


            ' ### And delete archives with no file, when they could be listed

            If count = 0 And cmd.ExitCode = 0 Then
                LogStep("ZipLogs_Shown", "deleting file " & ArchiveFile & " is now empty, deleting ... ")
                File.Delete(ArchiveFile)

            End If
            cmd.Dispose()
        Next
    End Sub

End Class
