Option Strict On
Option Explicit On 

Imports Microsoft.Win32

Public Class frmRegistration
#Region " Windows Form Designer generated code "

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
	End Sub

#End Region

    ''' <summary>
    ''' Trial length in days, checked against ActiveLock1.UsedDays both when the form loads and when
    ''' Evaluate is clicked.
    ''' </summary>
    Private Const EVALUATEDAYS As Integer = 10
    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click
        ' The result is reported back through the Registration event handled below, so this
        ' handler leaves the form open.
        ActiveLock1.Register(tbRegistrationKey.Text)
    End Sub

    Private Sub btnEvaluate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEvaluate.Click
        'Check if evaluation period passed
        If ActiveLock1.UsedDays < EVALUATEDAYS Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' btnCancel has DialogResult Cancel in the designer, so the caller sees Cancel.
        Me.Close()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' For a registered user the trial text and the Evaluate check are skipped and
        ' lblEvaluationTime stays blank.
        If ActiveLock1.RegisteredUser = False Then
            'Check if evaluation period passed
            If ActiveLock1.UsedDays >= EVALUATEDAYS Or ActiveLock1.LastRunDate > Now() Then
                btnEvaluate.Enabled = False
                lblEvaluationTime.Text = "Your evaluation time has expired please register your product"
                lblEvaluationTime.ForeColor = Color.Red
            Else
                ' With UsedDays 3 this shows "You have 7 days left to evaluate".
                lblEvaluationTime.Text = "You have " & CStr(EVALUATEDAYS - ActiveLock1.UsedDays) & " days left to evaluate"
            End If
        End If
        UpdateControls()
    End Sub

    Private Sub UpdateControls()
        tbSoftwareCode.Text = ActiveLock1.SoftwareCode
        ' This is the per-user key where VB's SaveSetting stores values, read here to show a key
        ' that was saved earlier.
        Dim regkey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\" & _
                                                                    ActiveLock1.SoftwareName & "\" & _
                                                                    ActiveLock1.RegistryPath)
        ' OpenSubKey returns Nothing when the key is absent, and then the text box keeps its
        ' current text.
        If regkey Is Nothing = False Then
            tbRegistrationKey.Text = CStr(regkey.GetValue("LiberationKey"))
        End If
    End Sub

    Private Sub ActiveLock1_Registration1(ByVal sender As Object, ByVal e As Axnslock17vb6.__ActiveLock_RegistrationEvent) Handles ActiveLock1.Registration
        If e.wasSuccessful = True Then
            MsgBox("Thank you!", MsgBoxStyle.Information, "Weldavan Registration")
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MsgBox("You didn't type the right key, sorry.", MsgBoxStyle.OKOnly Or MsgBoxStyle.Exclamation, "Weldavan Registration")
        End If
    End Sub

End Class
