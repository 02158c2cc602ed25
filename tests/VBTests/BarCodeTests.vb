Imports System.Collections.Concurrent
Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports OTCLIP

''' <summary>
''' A socat pty pair stands for the scanner: the listener opens one end, the test writes scans to
''' the other. Run with stubs/PtyModemLines preloaded (see run-tests.sh).
''' </summary>
Public Class Scanner
    Implements IDisposable

    ''' <summary>
    ''' Each Scanner gets its own path under the temp folder, named by a new GUID, so tests that run
    ''' at once never share a link; socat makes this path one end of the pty pair and PortName &amp;
    ''' "-device" the other.
    ''' </summary>
    Public ReadOnly PortName As String = Path.Combine(Path.GetTempPath(), "scan-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_socat As Process

    Public Sub New()
        ' Both ends are raw with echo off, so bytes written to the device end reach the listener's
        ' end unchanged and nothing is echoed back into the scans.
        m_socat = Process.Start("socat", "pty,raw,echo=0,link=" & PortName & " pty,raw,echo=0,link=" & PortName & "-device")
        ' socat makes the links after the process has started, so the constructor waits in 50 ms
        ' steps until the device link exists; Scan would fail without it.
        While Not File.Exists(PortName & "-device")
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public Sub Scan(ByVal text As String)
        ' No line ending is added: callers end each scan with CR or LF themselves, as the listener
        ' only raises a line once it reads one of them.
        File.WriteAllText(PortName & "-device", text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_socat.Kill()
    End Sub
End Class

Public Class BarCodeListenerTests

    <Fact>
    Public Sub EachScannedLineWithVinAndMtcIsRaised()
        Using scanner As New Scanner
            ' The handler runs on the listener's reader thread, so a BlockingCollection hands each
            ' scan to the test thread, and TryTake waits with a timeout.
            Dim scans As New BlockingCollection(Of String)
            Dim listener As New BarCodeListener
            ' VIN and MTC are joined with "|" so one comparison checks both values and their
            ' order.
            AddHandler listener.BarCodeInfo, Sub(vin, mtc) scans.Add(vin & "|" & mtc)

            listener.COMPort = scanner.PortName
            ' Three lines: the first ends in CR, the third in LF, and the middle one has no ";",
            ' so Split gives one field and readBarCode drops it; exactly two events are expected,
            ' in this order.
            scanner.Scan("VF1ABC123;MTC42" & vbCr & "VF1NOMTC" & vbLf & "VF1DEF456;MTC77" & vbLf)

            Dim scan As String = Nothing
            Assert.True(scans.TryTake(scan, 5000))
            Assert.Equal("VF1ABC123|MTC42", scan)
            Assert.True(scans.TryTake(scan, 5000))
            Assert.Equal("VF1DEF456|MTC77", scan)

            ' An empty port closes the listener's port and starts no reader, so the scan below
            ' must raise nothing within one second.
            listener.COMPort = ""
            scanner.Scan("VF1AFTER00;MTC00" & vbCr)
            Assert.False(scans.TryTake(scan, 1000))
        End Using
    End Sub

    <Fact>
    Public Sub APortThatCannotBeOpenedLeavesTheListenerClosed()
        Dim listener As New BarCodeListener

        ' The setter catches the failed Open and returns, so Record.Exception must give Nothing.
        Assert.Null(Record.Exception(Sub() listener.COMPort = "/dev/no-such-port"))
    End Sub
End Class

Public Class BarCodeWindowTests

    ''' <summary>
    ''' The subclass exposes the protected OnActivated, so the test can run the form's Activated
    ''' handling without the window gaining focus.
    ''' </summary>
    Private Class Window
        Inherits CLIP_BarCodeListener.Form_BarCodeConfig

        Public Sub Activate()
            OnActivated(EventArgs.Empty)
        End Sub
    End Class

    Private Shared Function Label(ByVal form As Form, ByVal name As String) As String
        ' Find with True also searches nested controls; indexing (0) throws when no control has
        ' the name.
        Return form.Controls.Find(name, True)(0).Text
    End Function

    <Fact>
    Public Sub TheWindowShowsTheDictionaryTextsAndEachScan()
        ' The dictionary folder is made three levels above the test binaries and removed in the
        ' Finally block; the label assertions expect the window to take its text from the entry
        ' written here, and the other label has no entry, so its fallback text is expected.
        Dim dictionary As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "Clip"))
        Directory.CreateDirectory(Path.Combine(dictionary, "Data", "GenAppli", "Location"))
        File.WriteAllText(Path.Combine(dictionary, "Data", "GenAppli", "Location", "diagOnCan_FR.bqm"), "59662=Port COM du lecteur" & vbLf)
        Try
            ' The window is disposed before the scanner, so its port is closed before socat is
            ' killed.
            Using scanner As New Scanner, window As New Window
                window.Show()
                window.Activate()
                Assert.Equal("Port COM du lecteur", Label(window, "lblComPortNumber"))
                Assert.Equal("!Leave empty to disable!", Label(window, "lblLeaveEmptyToDisable"))

                window.Controls.Find("edtCOMPort", True)(0).Text = scanner.PortName
                scanner.Scan("VF1ABC123;MTC42" & vbCr)
                Dim until As Date = Date.Now.AddSeconds(5)
                ' The event comes from the reader thread, so the loop pumps UI messages with
                ' DoEvents until lblMTC shows the scan or five seconds pass.
                While Label(window, "lblMTC") <> "MTC: MTC42" And Date.Now < until
                    Application.DoEvents()
                End While

                Assert.Equal("VIN: VF1ABC123", Label(window, "lblVIN"))
                Assert.Equal("MTC: MTC42", Label(window, "lblMTC"))
                ' Clearing the port box closes the listener's port before the scanner is disposed.
                window.Controls.Find("edtCOMPort", True)(0).Text = ""
            End Using
        Finally
            Directory.Delete(dictionary, True)
        End Try
    End Sub
End Class
