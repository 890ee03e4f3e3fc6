Partial Class frmConfig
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
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents tbQBFileLocation As System.Windows.Forms.TextBox
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.tbQBFileLocation = New System.Windows.Forms.TextBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'tbQBFileLocation
		'
		Me.tbQBFileLocation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.tbQBFileLocation.Location = New System.Drawing.Point(16, 40)
		Me.tbQBFileLocation.Name = "tbQBFileLocation"
		Me.tbQBFileLocation.Size = New System.Drawing.Size(224, 20)
		Me.tbQBFileLocation.TabIndex = 0
		Me.tbQBFileLocation.Text = ""
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(16, 24)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(224, 16)
		Me.Label1.TabIndex = 3
		Me.Label1.Text = "Current QuickBook company file"
		'
		'btnCancel
		'
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(160, 96)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.TabIndex = 4
		Me.btnCancel.Text = "Cancel"
		'
		'frmConfig
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(248, 126)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.tbQBFileLocation)
		Me.Name = "frmConfig"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Configuration"
		Me.TopMost = True
		Me.ResumeLayout(False)

	End Sub

End Class
