<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmRegistration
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

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbSoftwareCode As System.Windows.Forms.TextBox
    Friend WithEvents btnRegister As System.Windows.Forms.Button
    Friend WithEvents tbRegistrationKey As System.Windows.Forms.TextBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnEvaluate As System.Windows.Forms.Button
    Friend WithEvents lblEvaluationTime As System.Windows.Forms.Label
    Friend WithEvents ActiveLock1 As Axnslock17vb6.AxActiveLock

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmRegistration))
        Me.tbSoftwareCode = New System.Windows.Forms.TextBox
        Me.tbRegistrationKey = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnRegister = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnEvaluate = New System.Windows.Forms.Button
        Me.lblEvaluationTime = New System.Windows.Forms.Label
        Me.ActiveLock1 = New Axnslock17vb6.AxActiveLock
        CType(Me.ActiveLock1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tbSoftwareCode
        '
        Me.tbSoftwareCode.Location = New System.Drawing.Point(16, 108)
        Me.tbSoftwareCode.Name = "tbSoftwareCode"
        Me.tbSoftwareCode.Size = New System.Drawing.Size(208, 20)
        Me.tbSoftwareCode.TabIndex = 0
        Me.tbSoftwareCode.Text = ""
        '
        'tbRegistrationKey
        '
        Me.tbRegistrationKey.Location = New System.Drawing.Point(16, 156)
        Me.tbRegistrationKey.Name = "tbRegistrationKey"
        Me.tbRegistrationKey.Size = New System.Drawing.Size(208, 20)
        Me.tbRegistrationKey.TabIndex = 1
        Me.tbRegistrationKey.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 140)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Registration Key"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(184, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Your Copy Key"
        '
        'btnRegister
        '
        Me.btnRegister.Location = New System.Drawing.Point(152, 188)
        Me.btnRegister.Name = "btnRegister"
        Me.btnRegister.TabIndex = 4
        Me.btnRegister.Text = "Register"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(18, 188)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 23)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(216, 24)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "To receive a registration number, please contact us  at:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(CType(0, Byte), CType(0, Byte), CType(192, Byte))
        Me.Label4.Location = New System.Drawing.Point(72, 37)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 16)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "800-555-0199"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btnEvaluate
        '
        Me.btnEvaluate.Location = New System.Drawing.Point(81, 188)
        Me.btnEvaluate.Name = "btnEvaluate"
        Me.btnEvaluate.Size = New System.Drawing.Size(64, 23)
        Me.btnEvaluate.TabIndex = 9
        Me.btnEvaluate.Text = "Evaluate"
        '
        'lblEvaluationTime
        '
        Me.lblEvaluationTime.Location = New System.Drawing.Point(24, 56)
        Me.lblEvaluationTime.Name = "lblEvaluationTime"
        Me.lblEvaluationTime.Size = New System.Drawing.Size(200, 24)
        Me.lblEvaluationTime.TabIndex = 10
        '
        'ActiveLock1
        '
        Me.ActiveLock1.Enabled = True
        Me.ActiveLock1.Location = New System.Drawing.Point(232, 144)
        Me.ActiveLock1.Name = "ActiveLock1"
        Me.ActiveLock1.OcxState = CType(resources.GetObject("ActiveLock1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ActiveLock1.Size = New System.Drawing.Size(32, 31)
        Me.ActiveLock1.TabIndex = 11
        '
        'frmRegistration
        '
        Me.AcceptButton = Me.btnRegister
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(240, 222)
        Me.Controls.Add(Me.ActiveLock1)
        Me.Controls.Add(Me.lblEvaluationTime)
        Me.Controls.Add(Me.btnEvaluate)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnRegister)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbRegistrationKey)
        Me.Controls.Add(Me.tbSoftwareCode)
        Me.Name = "frmRegistration"
        Me.Text = "Registration"
        CType(Me.ActiveLock1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
