Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Reflection

Imports OTCLIP

Public Class Form_BarCodeConfig
    Dim s_COMPortLabelTextCode As String = "59662"
    Dim s_LeaveEmptyToDisableTextCode As String = "59663"
    Dim s_ToTestTextCode As String = "59664"
    Dim s_BarCodeConfigurationTitleTextCode As String = "59665"
    Dim WithEvents _listener As New BarCodeListener

    Public Delegate Sub updateInfosDelegate(ByVal VIN As String, ByVal MTC As String) 'declare a delegate to allow the update of the GUI from the listener

    Dim _bText As CBTextDotNet
    'text folder
    Private s_DicFolderPath As String = "..\..\..\Clip\Data\GenAppli\Location"
    Dim s_AssemblyFolder As String

    Public Sub New()
        'OTCLIP doesn't directly refer to assemblies in the CLP bin folder, but use AssemblyResolve event to load them
        'this allow you to move them elsewhere if you wish (you lose references !) 

        Dim assemblyPath As String = New Uri(Assembly.GetExecutingAssembly().CodeBase).AbsolutePath
        s_AssemblyFolder = New FileInfo(assemblyPath).Directory.FullName


        ' Registered before loadDic, so assembly binds that fail while the dictionary loads reach
        ' MyResolveEventHandler.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf MyResolveEventHandler)

        Me.InitializeComponent()

        loadDic() 'preload dic
    End Sub

    Private Sub _listener_BarCodeInfo(ByVal VIN As String, ByVal MTC As String) Handles _listener.BarCodeInfo
        'info retrieved from barcode
        If lblMTC.InvokeRequired Then
            ' The listener may raise this event off the UI thread; Invoke marshals the label
            ' update to the form's thread and waits for it to finish.
            Me.Invoke(New updateInfosDelegate(AddressOf updateInfos), VIN, MTC)
        Else
            updateInfos(VIN, MTC)
        End If
    End Sub
    ''' <summary>
    ''' update GUI : VIn/MTC info after retrieved after a successfull barcode decode
    ''' </summary>
    ''' <param name="VIN">for CLIP user : i.e. not encrypted VIN number</param>
    ''' <param name="MTC">for CLIP user : i.e. not encrypted MTC number</param>
    ''' <remarks></remarks>
    Private Sub updateInfos(ByVal VIN As String, ByVal MTC As String)
        Me.lblVIN.Text = "VIN: " + VIN
        Me.lblMTC.Text = "MTC: " + MTC
    End Sub


    Private Sub edtCOMPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles edtCOMPort.TextChanged
        ' Every keystroke is forwarded, including an empty box.
        _listener.COMPort = edtCOMPort.Text
    End Sub
    ''' <summary>
    ''' quick function that allow to ... load dic) ...
    ''' if the location folder and the accessible type of language bqm file can be found, load a dic, else don't
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function loadDic() As Boolean
        ' Once a dictionary loads it is kept, but a failed load is retried on every Activated.
        If Not IsNothing(_bText) Then
            Return True
        End If

        ' The relative path climbs three folders above the assembly folder before descending into
        ' Clip.
        Dim sLocRoot As String = Path.GetFullPath(s_AssemblyFolder + "\" + s_DicFolderPath)
        If Not folderExists(sLocRoot) Then
            Return False
        End If

        Dim sDicNamePerFolder() As String = System.IO.Directory.GetFiles(sLocRoot, "diagOnCan_*.bqm")

        ' This is the match count, so an empty result gives -1 - 0 + 1 = 0.
        If UBound(sDicNamePerFolder) - LBound(sDicNamePerFolder) + 1 <= 0 Then
            Return False
        End If
        ' Only the first match is used when several dictionaries exist.
        Dim sDicName = getFilename(sDicNamePerFolder(LBound(sDicNamePerFolder)))
        _bText = New CBTextDotNet("DiagOnCan", sLocRoot, sDicName, "!", "!")

        Return True
    End Function
    ''' <summary>
    ''' to be called, assembly resolve event handler for the borneo assembly needed in traces
    ''' </summary>
    ''' <param name="sender">not used</param>
    ''' <param name="args">check name</param>
    ''' <returns>found assembly or nothing</returns>
    ''' <remarks>for example '..\..\MyAppli\bin\borneo\messages.dll' </remarks>
    Public Function MyResolveEventHandler(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
        ' This handler is called only when the common language runtime tries to bind to the assembly and fails.
        Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()

        Dim referencedAssemblies() As AssemblyName = executingAssembly.GetReferencedAssemblies
        For Each refAssemblyName As AssemblyName In referencedAssemblies

            'Check if the assembly name (i.e. before the first",") is working - if yes, then use that assembly
            If refAssemblyName.FullName.Substring(0, refAssemblyName.FullName.IndexOf(",")) = args.Name.Substring(0, args.Name.IndexOf(",")) Then
                'yes the assembly has been found, load it then
                Dim myAssembly As String = System.IO.Path.GetFullPath(s_AssemblyFolder + "\..\borneo\") + (args.Name.Substring(0, args.Name.IndexOf(",")) + ".dll")
                ' The DLL is taken from a borneo folder that sits beside the assembly's own
                ' folder, named after the part of args.Name before the first comma.
                Return System.Reflection.Assembly.LoadFrom(myAssembly)
            End If
        Next
        ' Returning Nothing for an unreferenced name lets the runtime report its usual load
        ' failure.
        Return Nothing

    End Function
    ''' <summary>
    ''' get meaningful text from dictionary and update label text
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Form_BarCodeConfig_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        'try use dic for translation
        If loadDic() Then
            lblComPortNumber.Text = _bText.getText(s_COMPortLabelTextCode, "COM port (example: 'COM1' without quotes)")
            lblLeaveEmptyToDisable.Text = _bText.getText(s_LeaveEmptyToDisableTextCode, "Leave empty to disable")
            lblToTest.Text = _bText.getText(s_ToTestTextCode, "To test, scan an ECCD 2D code: the VIN and MTC should be displayed below)")

            ' This fallback title differs from the designer's caption.
            Me.Text = _bText.getText(s_BarCodeConfigurationTitleTextCode, "Barcode scanner for CLIP : configuration screen")
        End If


    End Sub
End Class
