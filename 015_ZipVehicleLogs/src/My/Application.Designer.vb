Namespace My
    ''' <summary>
    ''' The start: runs the ZipVehicleLogs form and ends when it closes.
    ''' </summary>
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ZipVehicleLogs.ZipVehicleLogs
            ' Mono sizes this Fixed3D window for no caption, then puts the caption inside that size,
            ' which leaves a negative client height that it fails to paint: the client gets back
            ' one line's height for the progress bar.
            If Me.MainForm.ClientSize.Height < 0 Then
                Me.MainForm.ClientSize = New Global.System.Drawing.Size(Me.MainForm.ClientSize.Width, Me.MainForm.Font.Height)
            End If
        End Sub
    End Class
End Namespace
