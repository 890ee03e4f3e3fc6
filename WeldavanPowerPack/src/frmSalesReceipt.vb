Imports Weldavan.ExceptionHandling
Imports ActiveControlBinder
Imports CustomerPricing
Imports QBUtilities
Public Class frmSalesReceipt
    Inherits EditForm
    Private WithEvents mSalesReceipt As SalesReceipt
    Private mBinder As ControlBinder
    Private mCustomer As Customer

    Private cboProducts As ComboBox

#Region " Init "
    Private Shared mForm As frmSalesReceipt

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    ''' <summary>
    ''' Connects to the accounting file first, then fills the customer, payment, deposit, sales rep
    ''' and product lists from the shared globals. The session stays open until
    ''' EndSessionCloseConnection runs on Cancel or in OnClosing.
    ''' </summary>
    Private Sub frmSalesReceipt_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Try
            CustomerPricing.QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error connecting to QB")
            Me.Close()
            Exit Sub
        End Try
        Try
            ' Column 0 of the customer combo is hidden so only FullName shows. Clearing Text
            ' leaves no customer preselected. cboCustomerList_ValueChanged later reads Cells(0) of
            ' the selected row, which is this hidden column.
            With cboCustomerList
                .DisplayMember = "FullName"
                .ValueMember = "ID"
                .DataSource = GCustomerList
                .DisplayLayout.Bands(0).Columns(0).Hidden = True
                .Text = ""
            End With
            Dim PaymentMethodList As PaymentMethodList = Globals.GPaymentMethodList
            ' The payment, deposit and sales rep combos each show Value and carry Key. DataBind
            ' ties their SelectedValue to the receipt's properties.
            With cboPaymentMethod
                .DisplayMember = "Value"
                .ValueMember = "Key"
                .DataSource = PaymentMethodList.BindableList
            End With
            Dim DepositToAccountList As DepositToAccountList = Globals.GDepositToAccountList
            With cboDepositToAccount
                .DisplayMember = "Value"
                .ValueMember = "Key"
                .DataSource = DepositToAccountList.BindableList
            End With
            Dim SalesRepList As SalesRepList = Globals.GSalesRepList
            With cboSalesRep
                .DisplayMember = "Value"
                .ValueMember = "Key"
                .DataSource = SalesRepList.BindableList
            End With
            ' value list in the grid for product list
            ug.DisplayLayout.ValueLists.Add("Products")
            Dim li As Infragistics.Win.ValueListItemsCollection
            li = ug.DisplayLayout.ValueLists("Products").ValueListItems
            Dim pi As Structures.ProductInfo

            For Each pi In GProductList
                ' Products with an empty ProductID are left out of the dropdown.
                If pi.ProductID <> "" Then
                    li.Add(pi.ProductID, pi.FullName)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error loading one of the lists")
        End Try
        ' The handler is attached only after the DataSource and Text changes above. Those changes
        ' therefore never trigger customer loading.
        AddHandler cboCustomerList.ValueChanged, AddressOf cboCustomerList_ValueChanged
    End Sub

    ''' <summary>
    ''' Rebuilds every binding for the current mSalesReceipt and runs after each customer selection.
    ''' The old BinderManager is disposed so no control stays tied to the previous receipt.
    ''' </summary>
    Protected Overrides Sub DataBind()

        Try
            If Not mBinderManager Is Nothing Then mBinderManager.Dispose()
            mBinderManager = New BinderManager(New ErrorProvider)
            With mBinderManager
                With .Add(mSalesReceipt, True)
                    ' Both save buttons are enabled only while the receipt reports IsValid and
                    ' IsSavable.
                    .Add(btnSave, "Enabled", "IsValid", "IsSavable")
                    .Add(btnSaveClose, "Enabled", "IsValid", "IsSavable")
                    .Add("IsDirty", chkIsDirty)
                    .Add("TxnDate", dtpTxnDate)
                    .Add("RefNumber", tbRefNumber, , False)

                    .Add("BAddress1", tbBAddress1, , False)
                    .Add("BAddress2", tbBAddress2, , False)
                    .Add("BCity", tbBCity, , False)
                    .Add("BState", tbBState, , False)
                    .Add("BPostalCode", tbBPostalCode, , False)

                    .Add("SAddress1", tbSAddress1, , False)
                    .Add("SAddress2", tbSAddress2, , False)
                    .Add("SCity", tbSCity, , False)
                    .Add("SState", tbSState, , False)
                    .Add("SPostalCode", tbSPostalCode, , False)
                    .Add("TxnDate", dtpTxnDate)
                    .Add("CheckNumber", tbCheckNumber, , False)
                    .Add("FOB", tbFOB, , False)
                    ' Total is displayed in currency format, "c".
                    .Add("Total", tbTotal, "c", False)
                End With
                ' Shows any validation errors at once and moves focus to the first invalid
                ' control.
                .DisplayErrors()
                .FocusInvalid()
            End With

            'set combo to select the selected deposit to account
            Util.BindField(cboDepositToAccount, "SelectedValue", mSalesReceipt, "DepositToAccount")
            Util.BindField(cboPaymentMethod, "SelectedValue", mSalesReceipt, "PaymentMethod")
            Util.BindField(cboSalesRep, "SelectedValue", mSalesReceipt, "SalesRepRef")

            ' The grid is bound to the new receipt's line items before the base class finishes
            ' binding.
            SetupGrid()
            MyBase.DataBind()
        Catch ex As Exception
            MsgBox("Error binding field" & vbCrLf & ex.Message)
        End Try


    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        MyBase.ApplyEditSave()
    End Sub

    ''' <summary>
    ''' Cancel discards edits through CancelEdit, disconnects and closes the form. OnClosing then
    ''' runs its own disconnect as the form closes.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        CancelEdit()
        Try
            CustomerPricing.QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox("Error disconnecting from QB" & vbCrLf & ex.Message)
        End Try
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every close path passes through here, including Save &amp; Close and the window's close box.
    ''' A disconnect error is only reported and does not stop the close.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            CustomerPricing.QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox("Error disconnecting from QB" & vbCrLf & ex.Message)
        End Try
        MyBase.OnClosing(e)
    End Sub

    Private Sub SetupGrid()
        Try
            ug.SetDataBinding(mSalesReceipt.LineItems, Nothing, True)

            ' The ItemID cells become a dropdown of the product list loaded in Load.
            ug.DisplayLayout.Bands(0).Columns("ItemID").ValueList = ug.DisplayLayout.ValueLists("Products")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error in invoice items")
        End Try


    End Sub

    ''' <summary>
    ''' An empty selection clears the whole form. Otherwise the chosen customer is loaded, a new
    ''' receipt is started from it, and the form begins editing and rebinds.
    ''' </summary>
    Private Sub cboCustomerList_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If cboCustomerList.Value Is Nothing Then
            Me.ResetControls()
            Exit Sub
        End If
        Try
            ' SetModel stores the customer as mModel, which the next line casts back to Customer.
            SetModel(Customer.GetCustomer(CType(cboCustomerList.SelectedRow.Cells(0).Value, String)))
            If mModel Is Nothing Then Exit Sub
            mCustomer = CType(mModel, Customer)
            ' Each customer change replaces the receipt, so unsaved lines from the previous
            ' customer are dropped.
            mSalesReceipt = mCustomer.NewSalesReceipt
            lnkShippingAddresses.Enabled = True
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        BeginEdit()
        DataBind()
    End Sub

    Private Sub btnSaveClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Drops the customer and receipt and blanks every bill-to, ship-to and top-level text or combo
    ''' field. The grid then gets an empty line-item list, and the save buttons and address link
    ''' stay disabled until a customer is picked again.
    ''' </summary>
    Protected Overrides Sub ResetControls()
        If Not mBinderManager Is Nothing Then mBinderManager.Dispose()
        mSalesReceipt = Nothing
        mCustomer = Nothing
        mModel = Nothing

        Dim c As Control
        For Each c In GroupBillTo.Controls
            If TypeOf c Is TextBox OrElse TypeOf c Is TextBox Then c.Text = ""
        Next
        For Each c In GroupShipTo.Controls
            If TypeOf c Is TextBox OrElse TypeOf c Is TextBox Then c.Text = ""
        Next
        dtpTxnDate.Checked = False
        For Each c In Me.Controls
            If TypeOf c Is ComboBox OrElse TypeOf c Is TextBox Then c.Text = ""
        Next
        ' A fresh receipt's LineItems leaves the grid with no rows from the previous sale.
        ug.DataSource = SalesReceipt.NewSalesReceipt.LineItems
        cboCustomerList.Text = ""
        btnSave.Enabled = False
        btnSaveClose.Enabled = False
        lnkShippingAddresses.Enabled = False
    End Sub
    ''' <summary>
    ''' Copies the address picked in the dialog into the receipt's ship-to fields. The bound text
    ''' boxes pick up the change from the receipt. Closing the dialog without a choice leaves
    ''' Address as Nothing, and the receipt is not changed.
    ''' </summary>
    Private Sub lnkShippingAddresses_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkShippingAddresses.LinkClicked
        Dim frm As frmShippingAddressSelect
        If mCustomer Is Nothing Then Exit Sub
        frm = New frmShippingAddressSelect
        frm.Customer = mCustomer
        frm.ShowDialog(Me)
        frm.Dispose()
        If frm.Address Is Nothing Then Exit Sub
        Dim da As Address = frm.Address
        mSalesReceipt.SAddress1 = da.Address1
        mSalesReceipt.SAddress2 = da.Address2
        mSalesReceipt.SAddress3 = da.Address3
        mSalesReceipt.SCity = da.City
        mSalesReceipt.SState = da.State
        mSalesReceipt.SPostalCode = da.PostalCode
        mSalesReceipt.SCountry = da.Country

    End Sub
    ''' <summary>
    ''' Clicking a column header sorts the grid by that single column.
    ''' </summary>
    Private Sub ug_InitializeLayout(ByVal sender As System.Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles ug.InitializeLayout
        e.Layout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortSingle
    End Sub
    ''' <summary>
    ''' Moving into the grid puts the first cell into edit.
    ''' </summary>
    Private Sub ug_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ug.Enter
        UltraGridHelper.activateFirstCell(ug, True)
    End Sub

    ''' <summary>
    ''' Only one instance exists at a time: a live form is activated, and a missing or disposed one
    ''' is created and shown. With IsDialog, ShowDialog blocks, so the form returned has already
    ''' closed and been disposed.
    ''' </summary>
    Public Shared Function LoadForm(Optional ByVal IsDialog As Boolean = False, Optional ByVal Owner As IWin32Window = Nothing) As frmSalesReceipt
        If mForm Is Nothing OrElse mForm.IsDisposed Then
            mForm = New frmSalesReceipt
            If IsDialog Then
                mForm.ShowDialog(Owner)
                mForm.Dispose()
            Else
                mForm.Show()
            End If
        Else
            mForm.Activate()
        End If
        Return mForm
    End Function

    ''' <summary>
    ''' Opens the product list form and selects the customer whose ID is the combo's current Value.
    ''' Nothing happens when no customer is chosen.
    ''' </summary>
    Private Sub btnSetupCustomer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSetupCustomer.Click
        If cboCustomerList.Value Is Nothing Then Exit Sub
        Dim f As frmProductList = frmProductList.LoadForm(False, Nothing)
        f.SelectCustomer(CStr(cboCustomerList.Value))
    End Sub

End Class
