<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_BarCodeConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf MyResolveEventHandler
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_BarCodeConfig))
        Me.lblMTC = New System.Windows.Forms.Label
        Me.lblVIN = New System.Windows.Forms.Label
        Me.lblComPortNumber = New System.Windows.Forms.Label
        Me.edtCOMPort = New System.Windows.Forms.TextBox
        Me.lblLeaveEmptyToDisable = New System.Windows.Forms.Label
        Me.lblToTest = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblMTC
        '
        Me.lblMTC.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMTC.Location = New System.Drawing.Point(13, 169)
        Me.lblMTC.Name = "lblMTC"
        Me.lblMTC.Size = New System.Drawing.Size(434, 177)
        Me.lblMTC.TabIndex = 8
        Me.lblMTC.Text = "MTC"
        '
        'lblVIN
        '
        Me.lblVIN.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblVIN.Location = New System.Drawing.Point(13, 146)
        Me.lblVIN.Name = "lblVIN"
        Me.lblVIN.Size = New System.Drawing.Size(434, 23)
        Me.lblVIN.TabIndex = 7
        Me.lblVIN.Text = "VIN"
        '
        'lblComPortNumber
        '
        Me.lblComPortNumber.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblComPortNumber.Location = New System.Drawing.Point(88, 24)
        Me.lblComPortNumber.Name = "lblComPortNumber"
        Me.lblComPortNumber.Size = New System.Drawing.Size(359, 16)
        Me.lblComPortNumber.TabIndex = 6
        Me.lblComPortNumber.Text = "COM port (example: 'COM1' without quotes)"
        '
        'edtCOMPort
        '
        Me.edtCOMPort.Location = New System.Drawing.Point(12, 20)
        Me.edtCOMPort.Name = "edtCOMPort"
        Me.edtCOMPort.Size = New System.Drawing.Size(70, 20)
        Me.edtCOMPort.TabIndex = 5
        '
        'lblLeaveEmptyToDisable
        '
        Me.lblLeaveEmptyToDisable.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLeaveEmptyToDisable.Location = New System.Drawing.Point(88, 56)
        Me.lblLeaveEmptyToDisable.Name = "lblLeaveEmptyToDisable"
        Me.lblLeaveEmptyToDisable.Size = New System.Drawing.Size(359, 17)
        Me.lblLeaveEmptyToDisable.TabIndex = 9
        Me.lblLeaveEmptyToDisable.Text = "Leave empty to disable"
        '
        'lblToTest
        '
        Me.lblToTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblToTest.Location = New System.Drawing.Point(88, 89)
        Me.lblToTest.Name = "lblToTest"
        Me.lblToTest.Size = New System.Drawing.Size(359, 57)
        Me.lblToTest.TabIndex = 10
        Me.lblToTest.Text = "To test, scan an ECCD 2D code: the VIN and MTC should be displayed below)"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(13, 52)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(68, 82)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 11
        Me.PictureBox1.TabStop = False
        '
        'Form_BarCodeConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 364)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblToTest)
        Me.Controls.Add(Me.lblLeaveEmptyToDisable)
        Me.Controls.Add(Me.lblMTC)
        Me.Controls.Add(Me.lblVIN)
        Me.Controls.Add(Me.lblComPortNumber)
        Me.Controls.Add(Me.edtCOMPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form_BarCodeConfig"
        Me.Text = "CLIP Barcode Reader Config"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblMTC As System.Windows.Forms.Label
    Friend WithEvents lblVIN As System.Windows.Forms.Label
    Friend WithEvents lblComPortNumber As System.Windows.Forms.Label
    Friend WithEvents edtCOMPort As System.Windows.Forms.TextBox
    Friend WithEvents lblLeaveEmptyToDisable As System.Windows.Forms.Label
    Friend WithEvents lblToTest As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
