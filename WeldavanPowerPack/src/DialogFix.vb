Public Class DialogFix

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	''' <summary>
	''' DialogResult is set before Close, so a caller using ShowDialog reads OK when Run Fix was
	''' pressed; Cancel below returns Cancel the same way.
	''' </summary>
	Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Me.DialogResult = DialogResult.Cancel
		Me.Close()
	End Sub
End Class
