Imports CustomerPricing
Imports Infragistics.Win.UltraWinGrid
Imports QBFC4Lib

''' <summary>
''' Invoice entry form. Loading it opens the accounting session and fills the pick lists. Choosing a
''' customer loads that customer, creates a new invoice from it and binds every control to that
''' invoice. Closing the form ends the session.
''' </summary>
Public Class frmInvoice

    ''' <summary>
    ''' Invoice being edited. It is created from mCustomer when a customer is picked, bound to the
    ''' controls and the line-item grid by DataBind and SetupGrid, and set back to Nothing by
    ''' ResetControls.
    ''' </summary>
    Private WithEvents mInvoice As Invoice
    Private mBinder As ActiveControlBinder.ControlBinder
    ''' <summary>
    ''' Customer loaded for the selected list entry. The shipping-address link reads it and does
    ''' nothing while it is Nothing.
    ''' </summary>
    Private mCustomer As Customer
    Private cboProducts As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Single shared instance that LoadForm reuses until it has been disposed.
    ''' </summary>
    Private Shared mForm As frmInvoice

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Opens the session in multi-user mode, which may launch the application's UI. Then binds the
    ''' customer, ship method, terms and sales rep lists and builds the product value list.
    ''' </summary>
    Private Sub frmInvoice_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Open connection to QuickBooks
            Call QBUtil.OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error connecting to QB")
            Me.Close()
            Return
        End Try
        Try
            With Me.cboCustomerList
                .DisplayMember = "FullName"
                .ValueMember = "ID"
                .DataSource = Globals.GCustomerList
                ' Hides the first column, so only FullName shows in the drop-down. The selection
                ' handler still reads the customer key from cell 0 of the selected row.
                .DisplayLayout.Bands(0).Columns(0).Hidden = True
                .Text = ""
            End With

            ' Each of the three lists is bound as Key/Value pairs. The Key becomes the
            ' SelectedValue that DataBind ties to the invoice's TermsRef, ShipMethodRef and
            ' SalesRepRef.
            With Globals.GShipMethodList
                Me.cboShipMethod.DisplayMember = "Value"
                Me.cboShipMethod.ValueMember = "Key"
                Me.cboShipMethod.DataSource = .BindableList
            End With
            With Globals.GTermsList
                Me.cboTerms.DisplayMember = "Value"
                Me.cboTerms.ValueMember = "Key"
                Me.cboTerms.DataSource = .BindableList
            End With
            With Globals.GSalesRepList
                Me.cboSalesRep.DisplayMember = "Value"
                Me.cboSalesRep.ValueMember = "Key"
                Me.cboSalesRep.DataSource = .BindableList
            End With
            ' The "Products" value list maps product ID to full name. SetupGrid attaches it to the
            ' ItemID column, so cells show names but hold IDs. Entries with an empty ProductID are
            ' skipped.
            Me.ug.DisplayLayout.ValueLists.Add("Products")
            With ug.DisplayLayout.ValueLists("Products").ValueListItems
                For Each pi As Structures.ProductInfo In Globals.GProductList
                    If pi.ProductID <> "" Then .Add(pi.ProductID, pi.FullName)
                Next
            End With

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error loading one of the lists")
        End Try
        ' Attached last, so setting the data source and clearing the text above cannot run the
        ' customer-loading handler.
        AddHandler Me.cboCustomerList.ValueChanged, AddressOf cboCustomerList_ValueChanged

    End Sub

    ''' <summary>
    ''' Runs on every customer change, and each change replaces any previous unsaved invoice with a
    ''' new one from the chosen customer. A Nothing value, such as cleared text, does nothing.
    ''' </summary>
    Private Sub cboCustomerList_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not Me.cboCustomerList.Value Is Nothing Then
            Try
                SetModel(Customer.GetCustomer(CStr(Me.cboCustomerList.SelectedRow.Cells(0).Value)))
                If mModel Is Nothing Then Return
                mCustomer = CType(mModel, Customer)
                mInvoice = mCustomer.NewInvoice
                lnkShippingAddresses.Enabled = True
            Catch ex As Exception
                MsgBox(ex.Message)
                Return
            End Try
            BeginEdit()
            DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Disposes the previous binder manager, then binds the save buttons and the text and date
    ''' fields to mInvoice. It shows rule errors and focuses the first invalid control, then binds
    ''' the three combos and the grid.
    ''' </summary>
    Protected Overrides Sub DataBind()
        Try
            '@ Display the appropriate data for the user
            If Not mBinderManager Is Nothing Then mBinderManager.Dispose()

            mBinderManager = New ActiveControlBinder.BinderManager(New ErrorProvider)
            With mBinderManager
                With .Add(mInvoice, True, Nothing)
                    ' Both save buttons follow the invoice's IsValid and IsSavable properties
                    ' rather than being set by hand.
                    .Add(Me.btnSave, "Enabled", "IsValid", "IsSavable")
                    .Add(Me.btnSaveClose, "Enabled", "IsValid", "IsSavable")

                    ' chkIsDirty sits off-screen and disabled; it exists only to carry the IsDirty
                    ' flag.
                    .Add("IsDirty", Me.chkIsDirty)
                    .Add("TxnDate", Me.dtpTxnDate)
                    .Add("RefNumber", Me.tbRefNumber, "", False)
                    .Add("ShipDate", Me.dtpShipDate)
                    .Add("BAddress1", Me.tbBAddress1, "", False)
                    .Add("BAddress2", Me.tbBAddress2, "", False)
                    .Add("BCity", Me.tbBCity, "", False)
                    .Add("BState", Me.tbBState, "", False)
                    .Add("BPostalCode", Me.tbBPostalCode, "", False)
                    .Add("SAddress1", Me.tbSAddress1, "", False)
                    .Add("SAddress2", Me.tbSAddress2, "", False)
                    .Add("SCity", Me.tbSCity, "", False)
                    .Add("SState", Me.tbSState, "", False)
                    .Add("SPostalCode", Me.tbSPostalCode, "", False)
                    .Add("TxnDate", Me.dtpTxnDate)
                    .Add("ShipDate", Me.dtpShipDate)
                    .Add("PO", Me.tbPO, "", False)
                    ' Format "c" shows the total as currency, e.g. 1234.5 becomes $1,234.50 under
                    ' a US culture.
                    .Add("Total", Me.tbTotal, "c", False)

                End With
                .DisplayErrors()
                .FocusInvalid()
            End With

            ' The combos bind through SelectedValue, so the invoice stores the list Key, not the
            ' displayed text.
            Util.BindField(Me.cboTerms, "SelectedValue", mInvoice, "TermsRef")
            Util.BindField(Me.cboShipMethod, "SelectedValue", mInvoice, "ShipMethodRef")
            Util.BindField(Me.cboSalesRep, "SelectedValue", mInvoice, "SalesRepRef")

            SetupGrid()
            MyBase.DataBind()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error binding fields")
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Me.ApplyEditSave()

    End Sub

    ''' <summary>
    ''' Me.Close below also runs OnClosing, which calls EndSessionCloseConnection as well.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        CancelEdit()
        Try
            QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error disconnecting from QB")
        End Try
        Me.Close()

    End Sub

    ''' <summary>
    ''' Ends the session on every close path, including Save &amp; Close and the window's close box.
    ''' A disconnect error is shown and closing still continues.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error disconnecting from QB")
        End Try

        MyBase.OnClosing(e)
    End Sub

    Private Sub SetupGrid()
        Try
            ' The value list is attached after SetDataBinding, because it goes on the band that
            ' the binding produces.
            Me.ug.SetDataBinding(mInvoice.LineItems, Nothing, True)
            Me.ug.DisplayLayout.Bands(0).Columns("ItemID").ValueList = Me.ug.DisplayLayout.ValueLists("Products")

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error in invoice items")
        End Try
    End Sub

    ''' <summary>
    ''' Closing runs OnClosing, which ends the session.
    ''' </summary>
    Private Sub btnSaveClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clears all state for a fresh invoice and points the grid at an empty invoice's line items.
    ''' It disables both save buttons and the shipping link until a customer is picked again.
    ''' </summary>
    Protected Overrides Sub ResetControls()
        MyBase.mBinderManager.Dispose()
        mInvoice = Nothing
        mCustomer = Nothing
        mModel = Nothing
        Dim ctl As Control

        For Each ctl In GroupBillTo.Controls
            If TypeOf (ctl) Is TextBox OrElse TypeOf (ctl) Is TextBox Then ctl.Text = ""
        Next
        For Each ctl In GroupShipTo.Controls
            If TypeOf (ctl) Is TextBox OrElse TypeOf (ctl) Is TextBox Then ctl.Text = ""
        Next
        dtpTxnDate.Checked = False
        ' This loop reaches only controls placed directly on the form; the children of the group
        ' boxes are cleared by the two loops above.
        For Each ctl In Controls
            If TypeOf (ctl) Is ComboBox OrElse TypeOf (ctl) Is TextBox Then ctl.Text = ""
        Next
        ug.DataSource = Invoice.NewInvoice.LineItems
        cboCustomerList.Text = ""
        btnSave.Enabled = False
        btnSaveClose.Enabled = False
        lnkShippingAddresses.Enabled = False
    End Sub

    ''' <summary>
    ''' Shows the address picker as a modal dialog for the current customer. If an address comes
    ''' back, all seven ship-to properties of the invoice are overwritten from it. A Nothing result
    ''' leaves them as they were.
    ''' </summary>
    Private Sub lnkShippingAddresses_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkShippingAddresses.LinkClicked
        If mCustomer Is Nothing Then Return
        Dim frm As New frmShippingAddressSelect()
        frm.Customer = mCustomer
        frm.ShowDialog(Me)
        frm.Dispose()
        If Not frm.Address Is Nothing Then  'Then assign values
            Dim a As Address = frm.Address
            mInvoice.SAddress1 = a.Address1
            mInvoice.SAddress2 = a.Address2
            mInvoice.SAddress3 = a.Address3
            mInvoice.SCity = a.City
            mInvoice.SState = a.State
            mInvoice.SPostalCode = a.PostalCode
            mInvoice.SCountry = a.Country
            a = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Creates and shows the form when none exists or the last one was disposed; otherwise it
    ''' brings the existing one forward. With IsDialog, ShowDialog blocks, so the form is returned
    ''' only after it has closed, and disposed, so the next call makes a new one.
    ''' </summary>
    Public Shared Function LoadForm(Optional ByVal IsDialog As Boolean = False, _
                      Optional ByVal Owner As System.Windows.Forms.IWin32Window = Nothing) As frmInvoice
        If mForm Is Nothing OrElse mForm.IsDisposed Then
            mForm = New frmInvoice
            If IsDialog = True Then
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

    Private Sub ug_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles ug.InitializeLayout
        ' A header click sorts by that one column only.
        e.Layout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortSingle
    End Sub

    Private Sub ug_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ug.Enter
        UltraGridHelper.activateFirstCell(ug, True)
    End Sub

    ''' <summary>
    ''' Opens the product list form through its own LoadForm and selects the chosen customer by the
    ''' combo's Value, its "ID" member. Nothing happens when no customer is chosen.
    ''' </summary>
    Private Sub btnSetupCustomer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetupCustomer.Click
        If Not Me.cboCustomerList.Value Is Nothing Then
            Dim frm As frmProductList = frmProductList.LoadForm(False, Nothing)
            frm.SelectCustomer(CStr(cboCustomerList.Value))
        End If

    End Sub
End Class
