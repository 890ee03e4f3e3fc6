Imports CustomerPricing

''' <summary>
''' Customer setup screen that binds the selected customer's price list and address list to two
''' grids, keeps a QuickBooks session open while it is shown, and saves both lists together.
''' </summary>
Public Class frmProductList

    Dim mProductList As ProductList = Globals.GProductList
    Dim mCustomerList As CustomerList = Globals.GCustomerList
    ''' <summary>
    ''' Starts as an empty new customer so the grids and Save always have an object before any
    ''' selection; ResetControls swaps in a fresh one after each save or clear.
    ''' </summary>
    Dim mCustomer As Customer = Customer.NewCustomer()

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub frmProductList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' A failed connection only shows a message and loading continues, so the customer list
            ' still appears.
            QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error connecting to QB")
        End Try
        Try
            ' The combo shows FullName and returns ID; its first column is hidden but is still the
            ' cell read in cboCustomerList_ValueChanged to load the customer. Clearing Text leaves
            ' nothing selected at start.
            With cboCustomerList
                .DisplayMember = "FullName"
                .ValueMember = "ID"
                .DataSource = Globals.GCustomerList
                .DisplayLayout.Bands(0).Columns(0).Hidden = True
                .Text = ""
            End With

            ' Maps each ProductID to its FullName so the Product column shows names and offers a
            ' drop-down; products with an empty ID are left out.
            ug.DisplayLayout.ValueLists.Add("Products")
            With ug.DisplayLayout.ValueLists("Products").ValueListItems
                Dim product As Structures.ProductInfo
                For Each product In mProductList
                    If product.ProductID <> "" Then
                        .Add(product.ProductID, product.FullName)
                    End If
                Next

            End With
            ug.DisplayLayout.Bands(0).Columns("ProductID").ValueList = ug.DisplayLayout.ValueLists("Products")

            ' Attached here rather than with Handles, so binding the DataSource and clearing Text
            ' above cannot run the handler and load a customer.
            AddHandler cboCustomerList.ValueChanged, AddressOf cboCustomerList_ValueChanged

        Catch ex As Exception
            MsgBox("Error loading customer list" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A non-empty value loads that customer, enables Import, Print and Save, and rebinds both
    ''' grids; an empty value returns the form to its blank state.
    ''' </summary>
    Private Sub cboCustomerList_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If cboCustomerList.Value IsNot Nothing Then
                mCustomer = Customer.GetCustomer(cboCustomerList.SelectedRow.Cells(0).Value)
                btnImport.Enabled = True
                btnPrint.Enabled = True
                btnOK.Enabled = True
                SetupGrid()
            Else
                ResetControls()
            End If
        Catch ex As Exception
            MsgBox("Error loading customer " & vbCrLf & ex.Message)
        End Try

    End Sub

    Private Sub SetupGrid()
        Try
            ' Passing True hides data columns that are not already in the designer layout, so only
            ' the columns set up in the designer show.
            ug.SetDataBinding(mCustomer.Products, Nothing, True)
            ugAddressList.SetDataBinding(mCustomer.Addresses, Nothing, True)
        Catch ex As Exception
            MsgBox("Error loading custom products" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' Save runs only when CSLA reports the customer savable; otherwise the click does
            ' nothing and the edits stay on screen.
            If mCustomer.IsSavable Then
                mCustomer.Save()
                MsgBox("Customer Updated")
                ResetControls()
            End If
        Catch ex As Exception
            MsgBox("Error saving customer" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox("Error disconnecting from QB" & vbCrLf & ex.Message)
        End Try
        Me.Close()
    End Sub
    ''' <summary>
    ''' Covers every way the form closes, including the title bar, so the QuickBooks session is
    ''' ended whenever the form goes away.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            MsgBox("Error disconnecting from QB" & vbCrLf & ex.Message)
        End Try
        MyBase.OnClosing(e)
    End Sub
    ''' <summary>
    ''' Leaves the form as the designer does at start: an unbound blank customer, an empty selection
    ''' and the three action buttons disabled.
    ''' </summary>
    Private Sub ResetControls()
        mCustomer = Customer.NewCustomer
        ug.DataSource = mCustomer.Products
        ugAddressList.DataSource = mCustomer.Addresses
        cboCustomerList.Text = ""
        cboCustomerList.Focus()
        btnImport.Enabled = False
        btnPrint.Enabled = False
        btnOK.Enabled = False
    End Sub
    Private Sub ug_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles ug.InitializeLayout
        e.Layout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti

    End Sub

    Private Sub ug_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ug.Enter
        UltraGridHelper.activateFirstCell(ug, True)
    End Sub
    Private Sub ugAddressList_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles ugAddressList.InitializeLayout
        e.Layout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
    End Sub

    Private Sub ugAddressList_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ugAddressList.Enter
        UltraGridHelper.activateFirstCell(ugAddressList, True)
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        ' The layout is cloned so that hiding headers and row selectors changes only the preview
        ' and not the grid on screen.
        Dim printLayout As Infragistics.Win.UltraWinGrid.UltraGridLayout = Me.ug.DisplayLayout.Bands(0).Layout.Clone()
        printLayout.Bands(0).ColHeadersVisible = False
        printLayout.Bands(0).Override.RowSelectors = Infragistics.Win.DefaultableBoolean.False
        Me.ug.PrintPreview(printLayout)
    End Sub

    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click


        Dim frmImport As New frmImportFromInvoices

        ' The options are tested in the order max, min, latest, so if several are checked the last
        ' one tested wins. The override check box is passed through unchanged.
        If frmImport.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim chkOverride As Boolean = False
            Dim importoption As CustomerProducts.DuplicateImportOptions
            chkOverride = frmImport.chkOverride.Checked


            If frmImport.radioMax.Checked = True Then
                importoption = CustomerProducts.DuplicateImportOptions.Maximum
            End If
            If frmImport.radioMin.Checked = True Then
                importoption = CustomerProducts.DuplicateImportOptions.Minimum
            End If
            If frmImport.RadioLatest.Checked = True Then
                importoption = CustomerProducts.DuplicateImportOptions.Latest
            End If
            Try
                mCustomer.Products.ResetProductsFromHistory(importoption, chkOverride)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Error importing customer price list")
            End Try

        End If
    End Sub


    Private Shared mForm As frmProductList
    ''' <summary>
    ''' Keeps a single instance: an open form is only activated, and a new one is made only when
    ''' none exists or the last was disposed. With IsDialog True the call returns only after the
    ''' dialog closes, and the closed dialog is disposed.
    ''' </summary>
    Public Shared Function LoadForm(Optional ByVal IsDialog As Boolean = False, Optional ByVal Owner As System.Windows.Forms.IWin32Window = Nothing) As frmProductList
        If mForm Is Nothing OrElse mForm.IsDisposed Then
            mForm = New frmProductList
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
    ''' Setting the value raises ValueChanged, which loads the customer. This works only after Load
    ''' has attached that handler.
    ''' </summary>
    Public Function SelectCustomer(ByVal ID As String)
        cboCustomerList.Value = ID
    End Function

End Class
