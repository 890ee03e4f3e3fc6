Partial Class frmImportFromInvoices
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
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radioMax As System.Windows.Forms.RadioButton
    Friend WithEvents radioMin As System.Windows.Forms.RadioButton
    Friend WithEvents RadioLatest As System.Windows.Forms.RadioButton
    Friend WithEvents chkOverride As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.radioMax = New System.Windows.Forms.RadioButton()
        Me.radioMin = New System.Windows.Forms.RadioButton()
        Me.RadioLatest = New System.Windows.Forms.RadioButton()
        Me.chkOverride = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RadioLatest)
        Me.GroupBox1.Controls.Add(Me.radioMin)
        Me.GroupBox1.Controls.Add(Me.radioMax)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(248, 96)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "For an item sold at several prices use"
        '
        'radioMax
        '
        Me.radioMax.Location = New System.Drawing.Point(16, 20)
        Me.radioMax.Name = "radioMax"
        Me.radioMax.Size = New System.Drawing.Size(216, 20)
        Me.radioMax.TabIndex = 0
        Me.radioMax.Text = "The highest price"
        '
        'radioMin
        '
        Me.radioMin.Location = New System.Drawing.Point(16, 44)
        Me.radioMin.Name = "radioMin"
        Me.radioMin.Size = New System.Drawing.Size(216, 20)
        Me.radioMin.TabIndex = 1
        Me.radioMin.Text = "The lowest price"
        '
        'RadioLatest
        '
        Me.RadioLatest.Checked = True
        Me.RadioLatest.Location = New System.Drawing.Point(16, 68)
        Me.RadioLatest.Name = "RadioLatest"
        Me.RadioLatest.Size = New System.Drawing.Size(216, 20)
        Me.RadioLatest.TabIndex = 2
        Me.RadioLatest.TabStop = True
        Me.RadioLatest.Text = "The latest price"
        '
        'chkOverride
        '
        Me.chkOverride.Location = New System.Drawing.Point(28, 112)
        Me.chkOverride.Name = "chkOverride"
        Me.chkOverride.Size = New System.Drawing.Size(232, 20)
        Me.chkOverride.TabIndex = 1
        Me.chkOverride.Text = "Override prices already in the list"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(104, 144)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(185, 144)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'frmImportFromInvoices
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(272, 178)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkOverride)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmImportFromInvoices"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Import Prices from History"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
