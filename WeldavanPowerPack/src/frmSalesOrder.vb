Imports CustomerPricing.Structures

''' <summary>
''' Runs a single sales-order entry window that holds a QuickBooks session open for as long as the
''' window is open. Load opens the session and fills the customer, ship method, terms, sales rep and
''' product lists. Picking a customer loads that customer, creates a new sales order from it, begins
''' an edit and binds every control and the line-item grid to that order. Closing always ends the
''' session, and LoadForm reuses one shared instance. ResetControls clears the order, the customer
''' and the screen back to an empty state.
''' </summary>
Public Class frmSalesOrder

    Inherits EditForm

#Region " Members "
    ''' <summary>
    ''' Shared single instance that LoadForm hands out until it is disposed.
    ''' </summary>
    Private Shared mForm As frmSalesOrder
    Private mBinder As ActiveControlBinder.ControlBinder
    ''' <summary>
    ''' Customer picked in the combo; the shipping-address link needs it, and ResetControls clears
    ''' it.
    ''' </summary>
    Private mCustomer As CustomerPricing.Customer
    Private cboProducts As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Sales order that the binder, the three combos and the grid all point at; it is replaced each
    ''' time the customer changes.
    ''' </summary>
    Private WithEvents mSalesOrder As CustomerPricing.SalesOrder
#End Region

#Region " Form Events "
    ''' <summary>
    ''' The customer ValueChanged handler is attached only at the end, so setting the DataSource and
    ''' clearing the text here does not start loading a customer.
    ''' </summary>
    Private Sub frmSalesOrder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Open the QB connection and session
        Try
            ' If the session cannot be opened, the error is shown and the form is closed.
            CustomerPricing.QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error connecting to QB")
            Me.Close()
            Exit Sub
        End Try

        'Load the customer list into the combo
        Try

            'Set up the customer list
            With cboCustomerList
                .DisplayMember = "FullName"
                .ValueMember = "ID"
                .DataSource = Globals.GCustomerList
                ' This hidden first column is the cell that cboCustomerList_ValueChanged passes to
                ' GetCustomer.
                .DisplayLayout.Bands(0).Columns(0).Hidden = True

                'Clear the text
                .Text = ""
            End With


            'Set up the shipmethod list
            With Globals.GShipMethodList
                cboShipMethod.DisplayMember = "Value"
                cboShipMethod.ValueMember = "Key"
                cboShipMethod.DataSource = .BindableList
            End With


            'Set up the terms list
            With Globals.GTermsList
                cboTerms.DisplayMember = "Value"
                cboTerms.ValueMember = "Key"
                cboTerms.DataSource = .BindableList
            End With


            'Set up the sales rep list
            With Globals.GSalesRepList
                cboSalesRep.DisplayMember = "Value"
                cboSalesRep.ValueMember = "Key"
                cboSalesRep.DataSource = .BindableList
            End With


            'Add the products list into a value list
            ug.DisplayLayout.ValueLists.Add("Products")

            ' Maps each product ID to its full name, so ItemID cells store the ID but show the
            ' name. Products with an empty ID are left out and cannot be chosen.
            With ug.DisplayLayout.ValueLists("Products").ValueListItems

                'Add each product
                Dim ProdInfo As ProductInfo
                For Each ProdInfo In Globals.GProductList
                    If ProdInfo.ProductID <> "" Then
                        .Add(ProdInfo.ProductID, ProdInfo.FullName)
                    End If
                Next
            End With

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error loading one of the lists")
        End Try


        'Now add an event for the combo list
        AddHandler cboCustomerList.ValueChanged, AddressOf cboCustomerList_ValueChanged
    End Sub
#End Region

    ''' <summary>
    ''' Loads the chosen customer through SetModel, creates the new sales order from it, enables the
    ''' shipping-address link, then starts an edit session and binds the screen to the new order.
    ''' </summary>
    Private Sub cboCustomerList_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        'This would be called when the customer in the combo changes
        If cboCustomerList.Value IsNot Nothing Then

            'Get the customer model
            Try
                SetModel(CustomerPricing.Customer.GetCustomer(CStr(cboCustomerList.SelectedRow.Cells(0).Value)))

                'That's all for now.  Leave if there's no customer.
                If mModel Is Nothing Then Exit Sub

                'Cast the model into a Customer object
                mCustomer = mModel

                'And create a new sales order object
                mSalesOrder = mCustomer.NewSalesOrder
                Me.lnkShippingAddresses.Enabled = True

            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try

            'Enter an edit session
            BeginEdit()

            'Bind the screen
            DataBind()
        End If
    End Sub


    ''' <summary>
    ''' Builds a fresh BinderManager for the current mSalesOrder, then binds the combos and the
    ''' grid, then lets the base form bind.
    ''' </summary>
    Protected Overrides Sub DataBind()

        'Bind the ui controls
        Try

            'Get rid of the binder if we have one
            If mBinderManager IsNot Nothing Then
                ' Disposing the old manager detaches the controls from the previous customer's
                ' order before they are bound again.
                mBinderManager.Dispose()
            End If

            mBinderManager = New ActiveControlBinder.BinderManager(New ErrorProvider)

            'Add the handler to bind fields
            With mBinderManager

                With .Add(mSalesOrder, True, Nothing)

                    'Add fields
                    .Add(Me.btnSave, "Enabled", "IsValid", "IsSavable")
                    .Add(Me.btnSaveClose, "Enabled", "IsValid", "IsSavable")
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
                    ' Total is shown with the "c" currency format.
                    .Add("Total", Me.tbTotal, "c", False)

                End With

                ' Broken rules are shown and the first invalid control is focused as soon as
                ' binding finishes, not only on save.
                .DisplayErrors()
                .FocusInvalid()

            End With

            'Bind the combos
            Util.BindField(cboTerms, "SelectedValue", mSalesOrder, "TermsRef")
            Util.BindField(cboShipMethod, "SelectedValue", mSalesOrder, "ShipMethodRef")
            Util.BindField(cboSalesRep, "SelectedValue", mSalesOrder, "SalesRepRef")

            SetupGrid()

            'Bind the base objects
            MyBase.DataBind()

        Catch ex As Exception
            MsgBox("Error binding field" & ControlChars.NewLine & ex.Message)
        End Try

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        'Save
        MyBase.ApplyEditSave()
    End Sub


    ''' <summary>
    ''' CancelEdit discards the pending edits before the session is ended. Me.Close then runs
    ''' OnClosing, which calls EndSessionCloseConnection again.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        'Just cancel and close
        CancelEdit()

        'End the QB session
        Try
            CustomerPricing.QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox("Error disconnecting from QB" & ControlChars.NewLine & ex.Message)
        End Try

        'Close
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every way of closing passes through here, so the QuickBooks session is ended whether the
    ''' user cancels, uses Save &amp; Close or the window's close box. A failure to disconnect is
    ''' only reported and does not stop the close.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        'End the QB session
        Try
            CustomerPricing.QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox("Error disconnecting from QB" & ControlChars.NewLine & ex.Message)
        End Try

        MyBase.OnClosing(e)
    End Sub


    ''' <summary>
    ''' Binds the grid to the order's line items, then attaches the Products value list so the
    ''' ItemID column shows product names.
    ''' </summary>
    Private Sub SetupGrid()

        'This routine will set up the grid
        Try
            'Bind the grid to the line items
            ug.SetDataBinding(mSalesOrder.LineItems, Nothing, True)

            'Attach the products value list to the items column
            ug.DisplayLayout.Bands(0).Columns("ItemID").ValueList = ug.DisplayLayout.ValueLists("Products")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error in invoice items")
        End Try

    End Sub

    ''' <summary>
    ''' Closing the window triggers OnClosing, which ends the QuickBooks session.
    ''' </summary>
    Private Sub btnSaveClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the form to its empty state. The binder is disposed first so that clearing the text
    ''' boxes is not written back into the order.
    ''' </summary>
    Protected Overrides Sub ResetControls()

        'Get rid of the binder
        mBinderManager.Dispose()
        mSalesOrder = Nothing
        mCustomer = Nothing
        mModel = Nothing

        ' Me.Controls holds only top-level controls, so the text boxes nested in the two address
        ' groups are cleared here instead.
        For Each c As Control In Me.GroupBillTo.Controls
            If TypeOf c Is TextBox OrElse TypeOf c Is TextBox Then
                c.Text = ""
            End If
        Next

        For Each c As Control In Me.GroupShipTo.Controls
            If TypeOf c Is TextBox OrElse TypeOf c Is TextBox Then
                c.Text = ""
            End If
        Next

        'Reset the ui controls
        dtpTxnDate.Checked = False

        For Each c As Control In Me.Controls
            If TypeOf c Is ComboBox OrElse TypeOf c Is TextBox Then
                c.Text = ""
            End If
        Next

        'Clear the grid
        ug.DataSource = CustomerPricing.SalesOrder.NewSalesOrder.LineItems

        'Set the customer combo
        cboCustomerList.Text = ""

        'Disable the save controls
        btnSave.Enabled = False
        btnSaveClose.Enabled = False
        ' The link stays disabled until another customer is picked and a new mCustomer exists.
        Me.lnkShippingAddresses.Enabled = False

    End Sub

    ''' <summary>
    ''' Opens the address picker for the current customer. If an address comes back, it is copied
    ''' into the order, and the bound ship-to text boxes update from it. SAddress3 and SCountry are
    ''' set on the order even though no text box is bound to them.
    ''' </summary>
    Private Sub lnkShippingAddresses_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkShippingAddresses.LinkClicked
        'This routine will show the list of shipping addresses
        If mCustomer Is Nothing Then Exit Sub

        Dim frm As New frmShippingAddressSelect
        frm.Customer = mCustomer

        frm.ShowDialog(Me)
        frm.Dispose()

        ' Address remains Nothing when the dialog closes without a selection, and then the order
        ' is left unchanged.
        If frm.Address IsNot Nothing Then
            'Set the shipping address
            With frm.Address
                mSalesOrder.SAddress1 = .Address1
                mSalesOrder.SAddress2 = .Address2
                mSalesOrder.SAddress3 = .Address3
                mSalesOrder.SCity = .City
                mSalesOrder.SState = .State
                mSalesOrder.SPostalCode = .PostalCode
                mSalesOrder.SCountry = .Country
            End With
        End If
    End Sub

#Region " Grid Events"
    Private Sub ug_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles ug.InitializeLayout

        'This would customize the grid when we show it

        'Set the header clickaction
        e.Layout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti

    End Sub

    ''' <summary>
    ''' Entering the grid puts the user directly into its first cell.
    ''' </summary>
    Private Sub ug_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ug.Enter

        'Activate the first cell in the grid
        UltraGridHelper.activateFirstCell(ug, True)

    End Sub
#End Region


#Region " Methods "

    ''' <summary>
    ''' Creates and shows a new form only when none exists or the old one has been disposed. With
    ''' IsDialog set, ShowDialog blocks until the form closes, and the closed form is disposed.
    ''' Otherwise the existing window is just
    ''' activated, and IsDialog and Owner are ignored.
    ''' </summary>
    Public Shared Function LoadForm(Optional ByVal IsDialog As Boolean = False, Optional ByVal Owner As IWin32Window = Nothing) As frmSalesOrder

        'Check for null or the object has been destroyed
        If mForm Is Nothing OrElse mForm.IsDisposed Then
            mForm = New frmSalesOrder

            'Display it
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

#End Region

    ''' <summary>
    ''' Opens the product list form and selects the chosen customer there, passing the combo's Value
    ''' as a string. Nothing happens if no customer is chosen.
    ''' </summary>
    Private Sub btnSetupCustomer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetupCustomer.Click
        If cboCustomerList.Value IsNot Nothing Then
            Dim frm As frmProductList = frmProductList.LoadForm(False, Nothing)
            frm.SelectCustomer(CStr(cboCustomerList.Value))
        End If
    End Sub

End Class
