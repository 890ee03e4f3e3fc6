Public Class frmAbout

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

  Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
    Me.Close()
  End Sub

  Private Sub frmAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' Replaces the designer's "Version: " label text with the application's product version
    ' instead of adding to it.
    Me.lblVersion.Text = Application.ProductVersion
  End Sub

  Private Sub btnRegistration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegistration.Click
    ' The registration form opens modally, so the about box waits until it closes.
    Dim licensekey As New frmRegistration()
    licensekey.ShowDialog()
  End Sub
End Class
