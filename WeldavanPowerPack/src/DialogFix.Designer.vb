Imports Infragistics.Win.Misc

Partial Class DialogFix
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose( ByVal disposing As Boolean )
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose( disposing )
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	Friend WithEvents btnCancel As Infragistics.Win.Misc.UltraButton
	Friend WithEvents btnOK As Infragistics.Win.Misc.UltraButton
	Friend WithEvents UltraLabel1 As UltraLabel
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim ultraAppearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
		Me.btnCancel = New Infragistics.Win.Misc.UltraButton()
		Me.btnOK = New Infragistics.Win.Misc.UltraButton()
		Me.UltraLabel1 = New Infragistics.Win.Misc.UltraLabel()
		Me.SuspendLayout()
		'
		'btnCancel
		'
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(48, 80)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.TabIndex = 0
		Me.btnCancel.Text = "Cancel"
		'
		'btnOK
		'
		Me.btnOK.Location = New System.Drawing.Point(152, 80)
		Me.btnOK.Name = "btnOK"
		Me.btnOK.TabIndex = 1
		Me.btnOK.Text = "Run Fix"
		'
		'UltraLabel1
		'
		ultraAppearance1.FontData.Name = "Arial"
		ultraAppearance1.TextHAlign = Infragistics.Win.HAlign.Center
		Me.UltraLabel1.Appearance = ultraAppearance1
		Me.UltraLabel1.Location = New System.Drawing.Point(32, 16)
		Me.UltraLabel1.Name = "UltraLabel1"
		Me.UltraLabel1.Size = New System.Drawing.Size(216, 48)
		Me.UltraLabel1.TabIndex = 2
		Me.UltraLabel1.Tag = "QuickBooks has not been registred corectly with it's integrated software. Would y" & _
		"ou like to run a fix now?"
		Me.UltraLabel1.Text = "QuickBooks has not been registred corectly with it's integrated software. Would y" & _
		"ou like to run a fix now?"
		'
		'DialogFix
		'
		Me.AcceptButton = Me.btnOK
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(272, 126)
		Me.Controls.Add(Me.UltraLabel1)
		Me.Controls.Add(Me.btnOK)
		Me.Controls.Add(Me.btnCancel)
		Me.Name = "DialogFix"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.Text = "Run Fix?"
		Me.ResumeLayout(False)

	End Sub

End Class
