Imports System.IO
Imports Xunit
Imports ZipVehicleLogs

Public Class ZipVehicleLogsTests

    Private Shared Function SevenZipList(ByVal archive As String) As String()
        Dim p As Process = Process.Start(New ProcessStartInfo("7z", "l """ & archive & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' All output is read before WaitForExit, so a full pipe cannot block 7z; lines are split
        ' on LF alone.
        Dim lines() As String = p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.None)
        p.WaitForExit()
        Return lines
    End Function

    <Fact>
    Public Sub SplitRegexTakesTheFileLinesOf7zOutput()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "a b.log"), "123456")
        ' -ms=off makes a non-solid archive; the one file holds six bytes and has a space in its
        ' name.
        Process.Start(New ProcessStartInfo("7z", "a -ms=off """ & folder & "/x.7z"" """ & folder & "/a b.log""") With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit()
        Dim lines() As String = SevenZipList(folder & "/x.7z")
        Dim regex As New CRegexMatching
        Dim matches() As String = {}

        ' matches is overwritten by each matching line, so it is matched again below on the single
        ' file line.
        Dim fileLines = lines.Where(Function(l) regex.splitRegex(CRegexMatching.TRegexpType.Regex_LogFile, l, matches)).ToList()

        Assert.Single(fileLines)
        regex.splitRegex(CRegexMatching.TRegexpType.Regex_LogFile, fileLines(0), matches)
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd"), matches(1))
        Assert.Matches("^\d\d:\d\d:\d\d$", matches(7))
        ' "6" is the size of "123456"; the compressed size between size and path is skipped by the
        ' optional group.
        Assert.Equal("6", matches(12))
        ' The path group keeps the space, as (\S.*) takes the rest of the line.
        Assert.Equal("a b.log", matches(13))
        Assert.Contains(lines, Function(l) l.Contains("Date      Time    Attr"))
        Assert.Contains(lines, Function(l) l.StartsWith("-------------------"))
        Assert.Contains(lines, Function(l) l.Contains("1 files"))
        ' On a totals line the attribute column is blank, so [.A-Z]{5} cannot match and the line
        ' is refused.
        Assert.False(regex.splitRegex(CRegexMatching.TRegexpType.Regex_LogFile, "2026-12-16 02:19:48                  12345           10  1 files", matches))
    End Sub

    ''' <summary>
    ''' Lays out an installation under a new root: a 7z launcher that runs the given lines first,
    ''' a log folder for each name and old.7z, an archive of old.log. Gives the program's start.
    ''' </summary>
    Private Shared Function Install(ByVal launcher As String, ByVal folders() As String, ByRef root As String, ByRef logs As String) As ProcessStartInfo
        root = Path.Combine(Path.GetTempPath(), "zip-" & Guid.NewGuid().ToString("N"))
        logs = Path.Combine(root, "user", "Desktop", "clip_logs", "VehicleLogs")
        Dim work As String = Path.Combine(root, "Apps", "Zip", "bin")
        Directory.CreateDirectory(Path.Combine(root, "External", "tools", "bin"))
        Directory.CreateDirectory(Path.Combine(root, "Data", "User", "Logs"))
        Directory.CreateDirectory(work)
        ' The 7z.exe script runs the launcher lines first, then execs the real 7z with every
        ' backslash in each argument turned into "/", so Windows-style paths work.
        File.WriteAllText(Path.Combine(root, "External", "tools", "bin", "7z.exe"), "#!/bin/bash" & vbLf & launcher & vbLf & "exec 7z ""${@//\\//}""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(root, "External", "tools", "bin", "7z.exe")).WaitForExit()
        ' The link's name holds literal backslashes; with work as the working folder, the
        ' program's relative path "..\..\..\External\tools\bin\7z.exe" resolves to this one file.
        Process.Start("ln", "-s ../../../External/tools/bin/7z.exe '" & work & "/..\..\..\External\tools\bin\7z.exe'").WaitForExit()
        ' Every folder, and "old", gets a log file whose text is its own name.
        For Each name As String In folders.Concat({"old"})
            Directory.CreateDirectory(Path.Combine(logs, name))
            File.WriteAllText(Path.Combine(logs, name, name & ".log"), name)
        Next
        ' -sdel removes old.log once it is archived, leaving the folder empty, so the
        ' non-recursive Delete succeeds.
        Process.Start(New ProcessStartInfo("7z", "a -ms=off -sdel """ & logs & "/old.7z"" """ & logs & "/old/*""") With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit()
        Directory.Delete(Path.Combine(logs, "old"))
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZipVehicleLogs.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = work}
        ' Logs are then found under root/user/Desktop, and Temp points at root, where the second
        ' test reads ListFile.txt.
        start.EnvironmentVariables("USERPROFILE") = Path.Combine(root, "user")
        start.EnvironmentVariables("Temp") = root
        Return start
    End Function

    <Fact>
    Public Sub TheFormZipsEachLogFolderAndDropsEmptiedArchives()
        Dim root As String = Nothing, logs As String = Nothing
        ' An empty launcher lets every call go straight to the real 7z.
        Dim start As ProcessStartInfo = Install("", {"log1", "log2"}, root, logs)

        Dim run As Process = Process.Start(start)

        Assert.True(run.WaitForExit(60000))
        ' Only log1.7z and log2.7z may remain: their folders are gone, and old.7z is removed once
        ' old.log has been deleted from it.
        Assert.Equal({"log1.7z", "log2.7z"}, Directory.GetFileSystemEntries(logs).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        Assert.Contains(SevenZipList(Path.Combine(logs, "log1.7z")), Function(l) l.EndsWith("log1.log"))
        Dim log As String = File.ReadAllText(Path.Combine(root, "Data", "User", "Logs", "ZipVehicleLogs.log"))
        Assert.Contains("deleting file old.log in archive", log)
        Assert.Contains("zipping log1.7z", log)
        Assert.Contains("old.7z is now empty, deleting", log)
        Assert.Contains("End of treatment", log)
    End Sub

    <Fact>
    Public Sub NoLogIsLostWhen7zFailsToDeleteToZipOrToList()
        Dim root As String = Nothing, logs As String = Nothing
        ' The launcher exits with 2 whenever the first argument is "d", so every deletion from an
        ' archive fails.
        Dim start As ProcessStartInfo = Install("[ ""$1"" = d ] && exit 2", {"bad"}, root, logs)
        ' bad.7z is not a valid archive, so zipping into it or listing it fails as well.
        File.WriteAllText(Path.Combine(logs, "bad.7z"), "damaged")

        Dim run As Process = Process.Start(start)

        Assert.True(run.WaitForExit(60000))
        ' The log file stays in its folder, the damaged archive keeps its bytes, old.7z still
        ' holds old.log, and old.log is absent from ListFile.txt.
        Assert.True(File.Exists(Path.Combine(logs, "bad", "bad.log")))
        Assert.Equal("damaged", File.ReadAllText(Path.Combine(logs, "bad.7z")))
        Assert.Contains(SevenZipList(Path.Combine(logs, "old.7z")), Function(l) l.EndsWith("old.log"))
        Assert.DoesNotContain("old.log", File.ReadAllText(Path.Combine(root, "ListFile.txt")))
    End Sub
End Class
