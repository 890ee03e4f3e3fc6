Partial Class frmInvoice
    Inherits EditForm

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents cboShipMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboTerms As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkIsDirty As System.Windows.Forms.CheckBox
    Friend WithEvents dtpTxnDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents tbRefNumber As System.Windows.Forms.TextBox
    Friend WithEvents tbBAddress1 As System.Windows.Forms.TextBox
    Friend WithEvents tbSPostalCode As System.Windows.Forms.TextBox
    Friend WithEvents tbSState As System.Windows.Forms.TextBox
    Friend WithEvents tbSCity As System.Windows.Forms.TextBox
    Friend WithEvents tbSAddress3 As System.Windows.Forms.TextBox
    Friend WithEvents tbSAddress2 As System.Windows.Forms.TextBox
    Friend WithEvents tbSAddress1 As System.Windows.Forms.TextBox
    Friend WithEvents tbBState As System.Windows.Forms.TextBox
    Friend WithEvents tbBCity As System.Windows.Forms.TextBox
    Friend WithEvents tbBAddress3 As System.Windows.Forms.TextBox
    Friend WithEvents tbBAddress2 As System.Windows.Forms.TextBox
    Friend WithEvents tbBPostalCode As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents dtpShipDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboSalesRep As System.Windows.Forms.ComboBox
    Friend WithEvents GroupShipTo As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBillTo As System.Windows.Forms.GroupBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tbPO As System.Windows.Forms.TextBox
    Friend WithEvents tbTotal As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lnkShippingAddresses As System.Windows.Forms.LinkLabel
    Friend WithEvents ug As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents cboCustomerList As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents btnSetupCustomer As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnCancel As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnSave As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnSaveClose As Infragistics.Win.Misc.UltraButton
    Friend WithEvents Label9 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim UltraGridBand1 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("", -1)
        Dim UltraGridColumn1 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("ItemID", 0)
        Dim UG_ItemDescription As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Description", 1)
        Dim UltraGridColumn2 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Amount", 2)
        Dim UltraGridColumn3 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Qty", 3)
        Dim UltraGridColumn4 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Total", 4)
        Dim UltraGridBand2 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("", -1)
        Dim UltraGridColumn5 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("FullName", 0)
        Me.cboShipMethod = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.cboTerms = New System.Windows.Forms.ComboBox
        Me.dtpTxnDate = New System.Windows.Forms.DateTimePicker
        Me.Label3 = New System.Windows.Forms.Label
        Me.tbSPostalCode = New System.Windows.Forms.TextBox
        Me.tbSState = New System.Windows.Forms.TextBox
        Me.tbSCity = New System.Windows.Forms.TextBox
        Me.tbSAddress3 = New System.Windows.Forms.TextBox
        Me.tbSAddress2 = New System.Windows.Forms.TextBox
        Me.tbSAddress1 = New System.Windows.Forms.TextBox
        Me.GroupShipTo = New System.Windows.Forms.GroupBox
        Me.lnkShippingAddresses = New System.Windows.Forms.LinkLabel
        Me.GroupBillTo = New System.Windows.Forms.GroupBox
        Me.tbBState = New System.Windows.Forms.TextBox
        Me.tbBCity = New System.Windows.Forms.TextBox
        Me.tbBAddress3 = New System.Windows.Forms.TextBox
        Me.tbBAddress2 = New System.Windows.Forms.TextBox
        Me.tbBPostalCode = New System.Windows.Forms.TextBox
        Me.tbBAddress1 = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.tbRefNumber = New System.Windows.Forms.TextBox
        Me.chkIsDirty = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.dtpShipDate = New System.Windows.Forms.DateTimePicker
        Me.Label6 = New System.Windows.Forms.Label
        Me.cboSalesRep = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.tbPO = New System.Windows.Forms.TextBox
        Me.tbTotal = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.ug = New Infragistics.Win.UltraWinGrid.UltraGrid
        Me.cboCustomerList = New Infragistics.Win.UltraWinGrid.UltraCombo
        Me.btnSetupCustomer = New Infragistics.Win.Misc.UltraButton
        Me.btnCancel = New Infragistics.Win.Misc.UltraButton
        Me.btnSave = New Infragistics.Win.Misc.UltraButton
        Me.btnSaveClose = New Infragistics.Win.Misc.UltraButton
        Me.Label9 = New System.Windows.Forms.Label
        Me.GroupShipTo.SuspendLayout()
        Me.GroupBillTo.SuspendLayout()
        CType(Me.ug, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboCustomerList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cboShipMethod
        '
        Me.cboShipMethod.Location = New System.Drawing.Point(9, 254)
        Me.cboShipMethod.Name = "cboShipMethod"
        Me.cboShipMethod.Size = New System.Drawing.Size(121, 21)
        Me.cboShipMethod.TabIndex = 5
        Me.cboShipMethod.TabStop = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Gray
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(8, 238)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 16)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Ship Method"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Gray
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(136, 238)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 16)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Terms"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cboTerms
        '
        Me.cboTerms.Location = New System.Drawing.Point(136, 254)
        Me.cboTerms.Name = "cboTerms"
        Me.cboTerms.Size = New System.Drawing.Size(121, 21)
        Me.cboTerms.TabIndex = 6
        Me.cboTerms.TabStop = False
        '
        'dtpTxnDate
        '
        Me.dtpTxnDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dtpTxnDate.Location = New System.Drawing.Point(601, 32)
        Me.dtpTxnDate.Name = "dtpTxnDate"
        Me.dtpTxnDate.ShowCheckBox = True
        Me.dtpTxnDate.Size = New System.Drawing.Size(113, 20)
        Me.dtpTxnDate.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Gray
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(601, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Date"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbSPostalCode
        '
        Me.tbSPostalCode.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbSPostalCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbSPostalCode.Location = New System.Drawing.Point(192, 104)
        Me.tbSPostalCode.Name = "tbSPostalCode"
        Me.tbSPostalCode.Size = New System.Drawing.Size(88, 21)
        Me.tbSPostalCode.TabIndex = 6
        Me.tbSPostalCode.Text = ""
        '
        'tbSState
        '
        Me.tbSState.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbSState.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbSState.Location = New System.Drawing.Point(125, 104)
        Me.tbSState.Name = "tbSState"
        Me.tbSState.Size = New System.Drawing.Size(64, 21)
        Me.tbSState.TabIndex = 5
        Me.tbSState.Text = ""
        '
        'tbSCity
        '
        Me.tbSCity.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbSCity.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbSCity.Location = New System.Drawing.Point(16, 104)
        Me.tbSCity.Name = "tbSCity"
        Me.tbSCity.Size = New System.Drawing.Size(104, 21)
        Me.tbSCity.TabIndex = 4
        Me.tbSCity.Text = ""
        '
        'tbSAddress3
        '
        Me.tbSAddress3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbSAddress3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbSAddress3.Location = New System.Drawing.Point(16, 80)
        Me.tbSAddress3.Name = "tbSAddress3"
        Me.tbSAddress3.Size = New System.Drawing.Size(264, 21)
        Me.tbSAddress3.TabIndex = 3
        Me.tbSAddress3.Text = ""
        '
        'tbSAddress2
        '
        Me.tbSAddress2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbSAddress2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbSAddress2.Location = New System.Drawing.Point(16, 56)
        Me.tbSAddress2.Name = "tbSAddress2"
        Me.tbSAddress2.Size = New System.Drawing.Size(264, 21)
        Me.tbSAddress2.TabIndex = 2
        Me.tbSAddress2.Text = ""
        '
        'tbSAddress1
        '
        Me.tbSAddress1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbSAddress1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbSAddress1.Location = New System.Drawing.Point(16, 32)
        Me.tbSAddress1.Name = "tbSAddress1"
        Me.tbSAddress1.Size = New System.Drawing.Size(264, 21)
        Me.tbSAddress1.TabIndex = 1
        Me.tbSAddress1.Text = ""
        '
        'GroupShipTo
        '
        Me.GroupShipTo.Controls.Add(Me.tbSState)
        Me.GroupShipTo.Controls.Add(Me.tbSCity)
        Me.GroupShipTo.Controls.Add(Me.tbSAddress3)
        Me.GroupShipTo.Controls.Add(Me.tbSAddress2)
        Me.GroupShipTo.Controls.Add(Me.tbSAddress1)
        Me.GroupShipTo.Controls.Add(Me.tbSPostalCode)
        Me.GroupShipTo.Controls.Add(Me.lnkShippingAddresses)
        Me.GroupShipTo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.GroupShipTo.Location = New System.Drawing.Point(521, 72)
        Me.GroupShipTo.Name = "GroupShipTo"
        Me.GroupShipTo.Size = New System.Drawing.Size(296, 144)
        Me.GroupShipTo.TabIndex = 4
        Me.GroupShipTo.TabStop = False
        Me.GroupShipTo.Text = " Ship To: "
        '
        'lnkShippingAddresses
        '
        Me.lnkShippingAddresses.Enabled = False
        Me.lnkShippingAddresses.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lnkShippingAddresses.Location = New System.Drawing.Point(144, 10)
        Me.lnkShippingAddresses.Name = "lnkShippingAddresses"
        Me.lnkShippingAddresses.Size = New System.Drawing.Size(136, 16)
        Me.lnkShippingAddresses.TabIndex = 0
        Me.lnkShippingAddresses.TabStop = True
        Me.lnkShippingAddresses.Text = "More Shipping Addresses"
        Me.lnkShippingAddresses.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBillTo
        '
        Me.GroupBillTo.Controls.Add(Me.tbBState)
        Me.GroupBillTo.Controls.Add(Me.tbBCity)
        Me.GroupBillTo.Controls.Add(Me.tbBAddress3)
        Me.GroupBillTo.Controls.Add(Me.tbBAddress2)
        Me.GroupBillTo.Controls.Add(Me.tbBPostalCode)
        Me.GroupBillTo.Controls.Add(Me.tbBAddress1)
        Me.GroupBillTo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.GroupBillTo.Location = New System.Drawing.Point(16, 72)
        Me.GroupBillTo.Name = "GroupBillTo"
        Me.GroupBillTo.Size = New System.Drawing.Size(296, 144)
        Me.GroupBillTo.TabIndex = 3
        Me.GroupBillTo.TabStop = False
        Me.GroupBillTo.Text = " Bill To: "
        '
        'tbBState
        '
        Me.tbBState.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbBState.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbBState.Location = New System.Drawing.Point(124, 104)
        Me.tbBState.Name = "tbBState"
        Me.tbBState.Size = New System.Drawing.Size(48, 21)
        Me.tbBState.TabIndex = 4
        Me.tbBState.Text = ""
        '
        'tbBCity
        '
        Me.tbBCity.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbBCity.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbBCity.Location = New System.Drawing.Point(16, 104)
        Me.tbBCity.Name = "tbBCity"
        Me.tbBCity.Size = New System.Drawing.Size(104, 21)
        Me.tbBCity.TabIndex = 3
        Me.tbBCity.Text = ""
        '
        'tbBAddress3
        '
        Me.tbBAddress3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbBAddress3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbBAddress3.Location = New System.Drawing.Point(16, 80)
        Me.tbBAddress3.Name = "tbBAddress3"
        Me.tbBAddress3.Size = New System.Drawing.Size(264, 21)
        Me.tbBAddress3.TabIndex = 2
        Me.tbBAddress3.Text = ""
        '
        'tbBAddress2
        '
        Me.tbBAddress2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbBAddress2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbBAddress2.Location = New System.Drawing.Point(16, 56)
        Me.tbBAddress2.Name = "tbBAddress2"
        Me.tbBAddress2.Size = New System.Drawing.Size(264, 21)
        Me.tbBAddress2.TabIndex = 1
        Me.tbBAddress2.Text = ""
        '
        'tbBPostalCode
        '
        Me.tbBPostalCode.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbBPostalCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbBPostalCode.Location = New System.Drawing.Point(176, 104)
        Me.tbBPostalCode.Name = "tbBPostalCode"
        Me.tbBPostalCode.Size = New System.Drawing.Size(104, 21)
        Me.tbBPostalCode.TabIndex = 5
        Me.tbBPostalCode.Text = ""
        '
        'tbBAddress1
        '
        Me.tbBAddress1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbBAddress1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.tbBAddress1.Location = New System.Drawing.Point(16, 32)
        Me.tbBAddress1.Name = "tbBAddress1"
        Me.tbBAddress1.Size = New System.Drawing.Size(264, 21)
        Me.tbBAddress1.TabIndex = 0
        Me.tbBAddress1.Text = ""
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Gray
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.White
        Me.Label4.Location = New System.Drawing.Point(721, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 16)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "Invoice #"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbRefNumber
        '
        Me.tbRefNumber.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbRefNumber.Location = New System.Drawing.Point(721, 32)
        Me.tbRefNumber.Name = "tbRefNumber"
        Me.tbRefNumber.Size = New System.Drawing.Size(112, 20)
        Me.tbRefNumber.TabIndex = 2
        Me.tbRefNumber.Text = ""
        '
        'chkIsDirty
        '
        Me.chkIsDirty.Enabled = False
        Me.chkIsDirty.Location = New System.Drawing.Point(-408, 120)
        Me.chkIsDirty.Name = "chkIsDirty"
        Me.chkIsDirty.Size = New System.Drawing.Size(76, 24)
        Me.chkIsDirty.TabIndex = 30
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Gray
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Location = New System.Drawing.Point(264, 239)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 16)
        Me.Label5.TabIndex = 32
        Me.Label5.Text = "Ship Date"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dtpShipDate
        '
        Me.dtpShipDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dtpShipDate.Location = New System.Drawing.Point(264, 255)
        Me.dtpShipDate.Name = "dtpShipDate"
        Me.dtpShipDate.ShowCheckBox = True
        Me.dtpShipDate.Size = New System.Drawing.Size(113, 20)
        Me.dtpShipDate.TabIndex = 7
        Me.dtpShipDate.TabStop = False
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Gray
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.White
        Me.Label6.Location = New System.Drawing.Point(384, 240)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(120, 16)
        Me.Label6.TabIndex = 36
        Me.Label6.Text = "Sales Rep"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cboSalesRep
        '
        Me.cboSalesRep.Location = New System.Drawing.Point(384, 256)
        Me.cboSalesRep.Name = "cboSalesRep"
        Me.cboSalesRep.Size = New System.Drawing.Size(121, 21)
        Me.cboSalesRep.TabIndex = 8
        Me.cboSalesRep.TabStop = False
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.Gray
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(512, 240)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(112, 16)
        Me.Label7.TabIndex = 38
        Me.Label7.Text = "PO"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbPO
        '
        Me.tbPO.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbPO.Location = New System.Drawing.Point(512, 256)
        Me.tbPO.Name = "tbPO"
        Me.tbPO.Size = New System.Drawing.Size(112, 20)
        Me.tbPO.TabIndex = 9
        Me.tbPO.TabStop = False
        Me.tbPO.Text = ""
        '
        'tbTotal
        '
        Me.tbTotal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbTotal.Location = New System.Drawing.Point(695, 496)
        Me.tbTotal.Name = "tbTotal"
        Me.tbTotal.Size = New System.Drawing.Size(136, 20)
        Me.tbTotal.TabIndex = 12
        Me.tbTotal.Text = ""
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(592, 499)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(100, 16)
        Me.Label8.TabIndex = 11
        Me.Label8.Text = "Total:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ug
        '
        Me.ug.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.ug.DisplayLayout.AutoFitColumns = True
        UltraGridColumn1.DataType = GetType(System.Guid)
        UltraGridColumn1.Header.Caption = "Product"
        UltraGridColumn1.Header.VisiblePosition = 0
        UltraGridColumn1.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.DropDownValidate
        UltraGridColumn1.Width = 121
        UG_ItemDescription.Header.VisiblePosition = 1
        UG_ItemDescription.Width = 412
        UltraGridColumn2.DataType = GetType(Double)
        UltraGridColumn2.Format = "c"
        UltraGridColumn2.Header.VisiblePosition = 2
        UltraGridColumn2.Width = 101
        UltraGridColumn3.DataType = GetType(Double)
        UltraGridColumn3.Header.VisiblePosition = 3
        UltraGridColumn3.Width = 80
        UltraGridColumn4.DataType = GetType(Double)
        UltraGridColumn4.Format = "c"
        UltraGridColumn4.Header.VisiblePosition = 4
        UltraGridColumn4.Width = 89
        UltraGridBand1.Columns.AddRange(New Object() {UltraGridColumn1, UG_ItemDescription, UltraGridColumn2, UltraGridColumn3, UltraGridColumn4})
        Me.ug.DisplayLayout.BandsSerializer.Add(UltraGridBand1)
        Me.ug.DisplayLayout.Override.AllowAddNew = Infragistics.Win.UltraWinGrid.AllowAddNew.TemplateOnBottom
        Me.ug.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.ug.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.ug.Location = New System.Drawing.Point(8, 288)
        Me.ug.Name = "ug"
        Me.ug.Size = New System.Drawing.Size(824, 192)
        Me.ug.TabIndex = 10
        '
        'cboCustomerList
        '
        Me.cboCustomerList.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.cboCustomerList.DisplayLayout.AutoFitColumns = True
        UltraGridBand2.ColHeadersVisible = False
        UltraGridColumn5.Header.Enabled = False
        UltraGridColumn5.Header.VisiblePosition = 0
        UltraGridColumn5.Width = 285
        UltraGridBand2.Columns.AddRange(New Object() {UltraGridColumn5})
        UltraGridBand2.Header.Enabled = False
        Me.cboCustomerList.DisplayLayout.BandsSerializer.Add(UltraGridBand2)
        Me.cboCustomerList.DisplayLayout.MaxRowScrollRegions = 1
        Me.cboCustomerList.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Me.cboCustomerList.DisplayLayout.Override.RowSizing = Infragistics.Win.UltraWinGrid.RowSizing.AutoFixed
        Me.cboCustomerList.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.cboCustomerList.DisplayMember = ""
        Me.cboCustomerList.DisplayStyle = Infragistics.Win.EmbeddableElementDisplayStyle.OfficeXP
        Me.cboCustomerList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.cboCustomerList.Location = New System.Drawing.Point(16, 40)
        Me.cboCustomerList.Name = "cboCustomerList"
        Me.cboCustomerList.Size = New System.Drawing.Size(304, 21)
        Me.cboCustomerList.TabIndex = 0
        Me.cboCustomerList.ValueMember = ""
        '
        'btnSetupCustomer
        '
        Me.btnSetupCustomer.Location = New System.Drawing.Point(328, 40)
        Me.btnSetupCustomer.Name = "btnSetupCustomer"
        Me.btnSetupCustomer.Size = New System.Drawing.Size(96, 23)
        Me.btnSetupCustomer.TabIndex = 61
        Me.btnSetupCustomer.Text = "Setup Customer"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(576, 528)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 68
        Me.btnCancel.Text = "Cancel"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(656, 528)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.TabIndex = 67
        Me.btnSave.Text = "Save"
        '
        'btnSaveClose
        '
        Me.btnSaveClose.Location = New System.Drawing.Point(736, 528)
        Me.btnSaveClose.Name = "btnSaveClose"
        Me.btnSaveClose.Size = New System.Drawing.Size(96, 23)
        Me.btnSaveClose.TabIndex = 66
        Me.btnSaveClose.Text = "Save && Close"
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label9.Location = New System.Drawing.Point(16, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(304, 23)
        Me.Label9.TabIndex = 71
        Me.Label9.Text = "Invoice"
        '
        'frmInvoice
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(840, 560)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnSaveClose)
        Me.Controls.Add(Me.btnSetupCustomer)
        Me.Controls.Add(Me.cboCustomerList)
        Me.Controls.Add(Me.ug)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.tbTotal)
        Me.Controls.Add(Me.tbPO)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cboSalesRep)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.dtpShipDate)
        Me.Controls.Add(Me.chkIsDirty)
        Me.Controls.Add(Me.tbRefNumber)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GroupBillTo)
        Me.Controls.Add(Me.GroupShipTo)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dtpTxnDate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboTerms)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboShipMethod)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "frmInvoice"
        Me.Text = "Create Invoice"
        Me.GroupShipTo.ResumeLayout(False)
        Me.GroupBillTo.ResumeLayout(False)
        CType(Me.ug, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboCustomerList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
