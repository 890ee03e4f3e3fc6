<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShippingAddressSelect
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

    Friend WithEvents dvAddressList As ActiveListView.ActiveListView
    Friend WithEvents dgcIsDefault As System.Windows.Forms.DataGridBoolColumn
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSelect As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnSelect = New System.Windows.Forms.Button
        Me.dgcIsDefault = New System.Windows.Forms.DataGridBoolColumn
        Me.dvAddressList = New ActiveListView.ActiveListView
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(336, 288)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(416, 288)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.TabIndex = 5
        Me.btnSelect.Text = "Select"
        '
        'dvAddressList
        '
        Me.dvAddressList.AllowUserSort = True
        Me.dvAddressList.AutoDiscover = False
        Me.dvAddressList.DataMember = Nothing
        Me.dvAddressList.DataSource = Nothing
        Me.dvAddressList.DefaultImageIndex = -1
        Me.dvAddressList.EvenRowColor = System.Drawing.Color.LightGoldenrodYellow
        Me.dvAddressList.FullRowSelect = True
        Me.dvAddressList.HideSelection = False
        Me.dvAddressList.KeyField = ""
        Me.dvAddressList.Location = New System.Drawing.Point(0, 0)
        Me.dvAddressList.MultiSelect = False
        Me.dvAddressList.Name = "dvAddressList"
        Me.dvAddressList.OddRowColor = System.Drawing.Color.Wheat
        Me.dvAddressList.Size = New System.Drawing.Size(496, 280)
        Me.dvAddressList.SortField = ""
        Me.dvAddressList.TabIndex = 7
        Me.dvAddressList.UseCustomRowColors = False
        Me.dvAddressList.View = System.Windows.Forms.View.Details
        '
        'frmShippingAddressSelect
        '
        Me.AcceptButton = Me.btnSelect
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(496, 318)
        Me.Controls.Add(Me.dvAddressList)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSelect)
        Me.Name = "frmShippingAddressSelect"
        Me.Text = "Shipping Address List"
        Me.ResumeLayout(False)

    End Sub

End Class
