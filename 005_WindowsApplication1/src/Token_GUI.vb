Imports System.ComponentModel
Imports System
Imports Microsoft.Win32
Public Class Token_GUI
    Inherits System.Windows.Forms.Form

    Dim strComputer As String
    Dim objWMIService As Object
    Dim colDevices As Object
    Dim strDeviceName As String
    Dim strQuotes As Char
    Dim arrDeviceNames() As String
    Dim colUSBDevices As Object

    Dim IndexBG As Integer

    Dim StrQuery As String

    Dim NbrTokenDetected As Integer     'Used to know if a token was connected at the beginning

    Private Sub Token_GUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no control box or border, the window has no close button.
        Me.ControlBox = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.CenterToScreen()
        Me.TopMost = True

        ' Indices follow ImageList1's key order: 0 LEDN, 1 LEDR, 2 LEDV.
        PictureBox1.Image = ImageList1.Images(1)  '(A) index of the red pic

        Timer1.Interval = 1000
        Timer1.Start()

    End Sub


    ''' <summary>
    ''' Runs on the UI thread each second, so a slow WMI query stalls the window.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick


        strComputer = "."

        StrQuery = "SELECT * FROM win32_PnPEntity WHERE Description = 'USB Token'"


        objWMIService = GetObject("winmgmts:\\" & strComputer & "\root\cimv2") '(A)
        colDevices = objWMIService.ExecQuery(StrQuery)

        NbrTokenDetected = colDevices.count       'NbrTokenDetected is used when window is closed

        If (colDevices.count > 0) Then
            PictureBox1.Image = ImageList1.Images(2)    '(A) index of the green pic
            System.Environment.Exit(0)
            Me.Close()
        End If

    End Sub


    Private Sub Token_GUI_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The field starts at 0, so closing before the first tick also exits with -1.
        If (NbrTokenDetected = 0) Then System.Environment.Exit(-1)  'No Token detected: just exit
    End Sub
End Class
