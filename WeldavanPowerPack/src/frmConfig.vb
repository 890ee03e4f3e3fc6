Imports CustomerPricing

Public Class frmConfig

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	Private asm As AppSettingsManager

	Private Sub frmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' The text box is filled from the stored QBFileLocation setting when the form loads;
		' nothing in this form writes the text back.
		asm = AppSettingsManager.GetManager

		Me.tbQBFileLocation.Text = asm.GetValue("QBFileLocation")
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		' Hide keeps this instance and its controls alive instead of closing and disposing them.
		Me.Hide()

	End Sub
End Class
