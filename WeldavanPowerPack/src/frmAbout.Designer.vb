Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblComputerCode As System.Windows.Forms.Label
    Friend WithEvents btnClose As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnRegistration As Infragistics.Win.Misc.UltraButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAbout))
    Me.Label1 = New System.Windows.Forms.Label()
    Me.PictureBox1 = New System.Windows.Forms.PictureBox()
    Me.lblVersion = New System.Windows.Forms.Label()
    Me.lblComputerCode = New System.Windows.Forms.Label()
    Me.btnClose = New Infragistics.Win.Misc.UltraButton()
    Me.btnRegistration = New Infragistics.Win.Misc.UltraButton()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label1.ForeColor = System.Drawing.Color.DarkSlateBlue
    Me.Label1.Location = New System.Drawing.Point(24, 120)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(240, 24)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "Weldavan PowerPack"
    Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'PictureBox1
    '
    Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
    Me.PictureBox1.Location = New System.Drawing.Point(-16, 8)
    Me.PictureBox1.Name = "PictureBox1"
    Me.PictureBox1.Size = New System.Drawing.Size(248, 112)
    Me.PictureBox1.TabIndex = 1
    Me.PictureBox1.TabStop = False
    '
    'lblVersion
    '
    Me.lblVersion.Location = New System.Drawing.Point(8, 192)
    Me.lblVersion.Name = "lblVersion"
    Me.lblVersion.Size = New System.Drawing.Size(224, 16)
    Me.lblVersion.TabIndex = 2
    Me.lblVersion.Text = "Version: "
    Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'lblComputerCode
    '
    Me.lblComputerCode.Location = New System.Drawing.Point(8, 208)
    Me.lblComputerCode.Name = "lblComputerCode"
    Me.lblComputerCode.Size = New System.Drawing.Size(232, 16)
    Me.lblComputerCode.TabIndex = 4
    Me.lblComputerCode.Text = "Computer Code:"
    Me.lblComputerCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'btnClose
    '
    Me.btnClose.Location = New System.Drawing.Point(208, 232)
    Me.btnClose.Name = "btnClose"
    Me.btnClose.TabIndex = 6
    Me.btnClose.Text = "Close"
    '
    'btnRegistration
    '
    Me.btnRegistration.Location = New System.Drawing.Point(128, 232)
    Me.btnRegistration.Name = "btnRegistration"
    Me.btnRegistration.TabIndex = 7
    Me.btnRegistration.Text = "Registration"
    '
    'Label2
    '
    Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label2.ForeColor = System.Drawing.Color.DarkSlateBlue
    Me.Label2.Location = New System.Drawing.Point(24, 148)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(240, 24)
    Me.Label2.TabIndex = 8
    Me.Label2.Text = "Designed For QuickBooks"
    Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'frmAbout
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.BackColor = System.Drawing.Color.White
    Me.ClientSize = New System.Drawing.Size(292, 266)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.btnRegistration)
    Me.Controls.Add(Me.btnClose)
    Me.Controls.Add(Me.lblComputerCode)
    Me.Controls.Add(Me.lblVersion)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.PictureBox1)
    Me.Name = "frmAbout"
    Me.Text = "About"
    Me.ResumeLayout(False)

  End Sub

End Class
