Partial Class frmProductList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabPriceList As System.Windows.Forms.TabPage
    Friend WithEvents tabAddressList As System.Windows.Forms.TabPage
    Friend WithEvents dgcIsDefault As System.Windows.Forms.DataGridBoolColumn
    Friend WithEvents ug As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents cboCustomerList As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents btnPrint As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnImport As Infragistics.Win.Misc.UltraButton
    Friend WithEvents ugAddressList As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents chkIsDirty As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnCancel As Infragistics.Win.Misc.UltraButton

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim UltraGridColumn1 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("ProductID", 0)
        Dim UltraGridBand1 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("", -1)
        Dim UltraGridColumn2 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Description", 1)
        Dim UltraGridColumn3 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Price", 2)
        Dim UltraGridColumn4 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("LastPurchased", 3)
        Dim UltraGridBand2 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("", -1)
        Dim UltraGridColumn5 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Address1", 0)
        Dim UltraGridColumn6 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Address2", 1)
        Dim UltraGridColumn7 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Address3", 2)
        Dim UltraGridColumn8 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("City", 3)
        Dim UltraGridColumn9 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("State", 4)
        Dim UltraGridColumn10 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("PostalCode", 5)
        Dim UltraGridColumn11 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Country", 6)
        Dim UltraGridBand4 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("", -1)
        Dim UltraGridColumn12 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("FullName", 0)
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.tabPriceList = New System.Windows.Forms.TabPage
        Me.ug = New Infragistics.Win.UltraWinGrid.UltraGrid
        Me.btnImport = New Infragistics.Win.Misc.UltraButton
        Me.btnPrint = New Infragistics.Win.Misc.UltraButton
        Me.tabAddressList = New System.Windows.Forms.TabPage
        Me.ugAddressList = New Infragistics.Win.UltraWinGrid.UltraGrid
        Me.dgcIsDefault = New System.Windows.Forms.DataGridBoolColumn
        Me.cboCustomerList = New Infragistics.Win.UltraWinGrid.UltraCombo
        Me.chkIsDirty = New System.Windows.Forms.CheckBox
        Me.btnOK = New Infragistics.Win.Misc.UltraButton
        Me.btnCancel = New Infragistics.Win.Misc.UltraButton
        Me.TabControl1.SuspendLayout()
        Me.tabPriceList.SuspendLayout()
        CType(Me.ug, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabAddressList.SuspendLayout()
        CType(Me.ugAddressList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboCustomerList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabPriceList)
        Me.TabControl1.Controls.Add(Me.tabAddressList)
        Me.TabControl1.Location = New System.Drawing.Point(8, 96)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(504, 384)
        Me.TabControl1.TabIndex = 2
        '
        'tabPriceList
        '
        Me.tabPriceList.BackColor = System.Drawing.SystemColors.Control
        Me.tabPriceList.Controls.Add(Me.ug)
        Me.tabPriceList.Controls.Add(Me.btnImport)
        Me.tabPriceList.Controls.Add(Me.btnPrint)
        Me.tabPriceList.Location = New System.Drawing.Point(4, 22)
        Me.tabPriceList.Name = "tabPriceList"
        Me.tabPriceList.Size = New System.Drawing.Size(496, 358)
        Me.tabPriceList.TabIndex = 0
        Me.tabPriceList.Text = "Price List"
        '
        'ug
        '
        Me.ug.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.ug.DisplayLayout.AutoFitColumns = True
        UltraGridColumn1.Header.Caption = "Product"
        UltraGridColumn1.Header.VisiblePosition = 0
        UltraGridColumn1.Width = 83
        UltraGridColumn2.Header.VisiblePosition = 1
        UltraGridColumn2.Width = 234
        UltraGridColumn3.DataType = GetType(Double)
        UltraGridColumn3.Format = "c"
        UltraGridColumn3.Header.VisiblePosition = 2
        UltraGridColumn3.Width = 67
        UltraGridColumn4.DataType = GetType(Date)
        UltraGridColumn4.Header.Caption = "Last Purchased"
        UltraGridColumn4.Header.VisiblePosition = 3
        UltraGridColumn4.Width = 91
        UltraGridBand1.Columns.AddRange(New Object() {UltraGridColumn1, UltraGridColumn2, UltraGridColumn3, UltraGridColumn4})
        Me.ug.DisplayLayout.BandsSerializer.Add(UltraGridBand1)
        Me.ug.DisplayLayout.Override.AllowAddNew = Infragistics.Win.UltraWinGrid.AllowAddNew.TemplateOnTop
        Me.ug.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.ug.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ug.Location = New System.Drawing.Point(0, 40)
        Me.ug.Name = "ug"
        Me.ug.Size = New System.Drawing.Size(496, 320)
        Me.ug.TabIndex = 4
        '
        'btnImport
        '
        Me.btnImport.Enabled = False
        Me.btnImport.Location = New System.Drawing.Point(328, 8)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(80, 23)
        Me.btnImport.TabIndex = 6
        Me.btnImport.Text = "Import"
        '
        'btnPrint
        '
        Me.btnPrint.Enabled = False
        Me.btnPrint.Location = New System.Drawing.Point(416, 8)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.TabIndex = 5
        Me.btnPrint.Text = "Print"
        '
        'tabAddressList
        '
        Me.tabAddressList.Controls.Add(Me.ugAddressList)
        Me.tabAddressList.Location = New System.Drawing.Point(4, 22)
        Me.tabAddressList.Name = "tabAddressList"
        Me.tabAddressList.Size = New System.Drawing.Size(496, 358)
        Me.tabAddressList.TabIndex = 1
        Me.tabAddressList.Text = "Address List"
        '
        'ugAddressList
        '
        Me.ugAddressList.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.ugAddressList.DisplayLayout.AutoFitColumns = True
        UltraGridColumn5.Header.Caption = "Address 1"
        UltraGridColumn5.Header.VisiblePosition = 0
        UltraGridColumn5.Width = 73
        UltraGridColumn6.Header.Caption = "Address 2"
        UltraGridColumn6.Header.VisiblePosition = 1
        UltraGridColumn6.Width = 67
        UltraGridColumn7.Header.Caption = "Address 3"
        UltraGridColumn7.Header.VisiblePosition = 2
        UltraGridColumn7.Width = 67
        UltraGridColumn8.Header.VisiblePosition = 3
        UltraGridColumn8.Width = 67
        UltraGridColumn9.Header.VisiblePosition = 4
        UltraGridColumn9.Width = 67
        UltraGridColumn10.Header.VisiblePosition = 5
        UltraGridColumn10.Width = 67
        UltraGridColumn11.Header.VisiblePosition = 6
        UltraGridColumn11.Width = 67
        UltraGridBand2.Columns.AddRange(New Object() {UltraGridColumn5, UltraGridColumn6, UltraGridColumn7, UltraGridColumn8, UltraGridColumn9, UltraGridColumn10, UltraGridColumn11})
        Me.ugAddressList.DisplayLayout.BandsSerializer.Add(UltraGridBand2)
        Me.ugAddressList.DisplayLayout.Override.AllowAddNew = Infragistics.Win.UltraWinGrid.AllowAddNew.TemplateOnTop
        Me.ugAddressList.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.ugAddressList.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ugAddressList.Location = New System.Drawing.Point(0, 7)
        Me.ugAddressList.Name = "ugAddressList"
        Me.ugAddressList.Size = New System.Drawing.Size(496, 353)
        Me.ugAddressList.TabIndex = 5
        '
        'dgcIsDefault
        '
        Me.dgcIsDefault.AllowNull = False
        Me.dgcIsDefault.FalseValue = False
        Me.dgcIsDefault.HeaderText = "Default"
        Me.dgcIsDefault.MappingName = "IsDefault"
        Me.dgcIsDefault.NullValue = Nothing
        Me.dgcIsDefault.TrueValue = True
        Me.dgcIsDefault.Width = 75
        '
        'cboCustomerList
        '
        Me.cboCustomerList.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.cboCustomerList.DisplayLayout.AutoFitColumns = True
        UltraGridColumn12.Header.Caption = ""
        UltraGridColumn12.Header.VisiblePosition = 0
        UltraGridColumn12.Width = 285
        UltraGridBand4.ColHeadersVisible = False
        UltraGridBand4.Columns.AddRange(New Object() {UltraGridColumn12})
        Me.cboCustomerList.DisplayLayout.BandsSerializer.Add(UltraGridBand4)
        Me.cboCustomerList.DisplayLayout.MaxRowScrollRegions = 1
        Me.cboCustomerList.DisplayLayout.Override.RowSizing = Infragistics.Win.UltraWinGrid.RowSizing.AutoFree
        Me.cboCustomerList.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.cboCustomerList.DisplayMember = ""
        Me.cboCustomerList.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboCustomerList.Location = New System.Drawing.Point(16, 24)
        Me.cboCustomerList.Name = "cboCustomerList"
        Me.cboCustomerList.Size = New System.Drawing.Size(304, 22)
        Me.cboCustomerList.TabIndex = 1
        Me.cboCustomerList.ValueMember = ""
        '
        'chkIsDirty
        '
        Me.chkIsDirty.Location = New System.Drawing.Point(-376, -16)
        Me.chkIsDirty.Name = "chkIsDirty"
        Me.chkIsDirty.Size = New System.Drawing.Size(30, 24)
        Me.chkIsDirty.TabIndex = 7
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(440, 488)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "Save"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(352, 488)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        '
        'frmProductList
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(520, 518)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkIsDirty)
        Me.Controls.Add(Me.cboCustomerList)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "frmProductList"
        Me.Text = "Customer Setup"
        Me.TabControl1.ResumeLayout(False)
        Me.tabPriceList.ResumeLayout(False)
        CType(Me.ug, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabAddressList.ResumeLayout(False)
        CType(Me.ugAddressList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboCustomerList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
