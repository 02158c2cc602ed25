Imports System.IO
Imports Xunit

Public Class TokenWindowTests

    Private Shared Function StartWindow(ByVal description As String) As Process
        ' Each run writes its own XML file, named by a new GUID, so the two tests never read each
        ' other's data.
        Dim data As String = Path.Combine(Path.GetTempPath(), "token-" & Guid.NewGuid().ToString("N") & ".xml")
        ' The only thing that changes between the tests is the Description of this one
        ' Win32_PnPEntity instance.
        File.WriteAllText(data, "<Wmi><Instance Class='Win32_PnPEntity'><Property Name='Description'>" & description & "</Property></Instance></Wmi>")
        ' UseShellExecute must be False for the environment variable below to reach the child
        ' process.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsApplication1.exe") & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("WMI_DATA") = data
        Return Process.Start(start)
    End Function

    <Fact>
    Public Sub WithoutATokenTheWindowKeepsWaiting()
        Dim window As Process = StartWindow("USB Mass Storage")

        ' The window is expected to be still running after four seconds; it is then killed so it
        ' does not outlive the test.
        Assert.False(window.WaitForExit(4000))
        window.Kill()
    End Sub

    <Fact>
    Public Sub ATokenMakesTheWindowExitWithZero()
        Dim window As Process = StartWindow("USB Token")

        Assert.True(window.WaitForExit(20000))
        Assert.Equal(0, window.ExitCode)
    End Sub
End Class
