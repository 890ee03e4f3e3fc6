Imports CSLA.Data
Imports CSLA

''' <summary>
''' A customer whose ListID, full name and address parts come from one QuickBooks customer
''' query, with its price list and stored addresses read from the local database. It also holds
''' one current invoice, sales order and sales receipt. Saving the customer first stamps
''' purchase dates onto matching price list entries, then saves each child that has changes.
''' </summary>
<Serializable()> _
Public Class Customer
Inherits ActiveBusinessBase

#Region " Inner Classes "


''' <summary>
''' Carries the customer ListID into Fetch, which uses it both to query QuickBooks and to read
''' the price list from the database.
''' </summary>
<Serializable()> _
Private Class Criteria

    Public ID As String


    Public Sub New(ByVal ID As String)

        Me.ID = ID

    End Sub

End Class


#End Region

#Region " Member Variables "

'Primary Keys
Private mID As String = ""


'Other Properties
Private mFullName As String = ""

''' <summary>
''' The mB fields are filled in Fetch from the QuickBooks bill address, one field per part; a
''' part QuickBooks leaves out keeps its empty-string default.
''' </summary>
Private mBAddress1 As String = ""
Private mBAddress2 As String = ""
Private mBAddress3 As String = ""
Private mBAddress4 As String = ""
Private mBCity As String = ""
Private mBState As String = ""
Private mBPostalCode As String = ""
Private mBCountry As String = ""

''' <summary>
''' The mS fields are filled in Fetch from the QuickBooks ship address in the same way, and also
''' keep their empty defaults for missing parts.
''' </summary>
Private mSAddress1 As String = ""
Private mSAddress2 As String = ""
Private mSAddress3 As String = ""
Private mSAddress4 As String = ""
Private mSCity As String = ""
Private mSState As String = ""
Private mSPostalCode As String = ""
Private mSCountry As String = ""


'Child Properties
Private mProducts As CustomerProducts
''' <summary>
''' Replaced in Fetch by the collection read through the GetCustomerAddresses stored procedure.
''' </summary>
Private mAddresses As CustomerAddresses
''' <summary>
''' Created by the constructor through the parameterless factory and replaced by NewInvoice,
''' which builds the document with this customer; the sales order and sales receipt fields below
''' follow the same pattern.
''' </summary>
Private mInvoice As Invoice
Private mSalesOrder As SalesOrder
Private mSalesReceipt As SalesReceipt

#End Region

#Region " Public Properties "

''' <summary>
''' Set only by Fetch, from the ListID QuickBooks returns; it stays empty for a customer made by
''' NewCustomer, which keeps the ID rule broken.
''' </summary>
Public ReadOnly Property ID() As String
    Get
        ID = mID
    End Get
End Property

''' <summary>
''' Set only by Fetch from the QuickBooks full name, and returned by ToString for display.
''' </summary>
Public ReadOnly Property FullName() As String
    Get
        FullName = mFullName
    End Get
End Property

Public Property BAddress1() As String
    Get
        BAddress1 = mBAddress1
    End Get
    Set(ByVal value As String)
        ' Returning early on an unchanged value means PropertyChange runs only for real edits,
        ' so assigning the same text raises no change notification.
        If mBAddress1 = value Then Exit Property
        mBAddress1 = value
        PropertyChange("BAddress1", mBAddress1)
    End Set
End Property

Public Property BAddress2() As String
    Get
        BAddress2 = mBAddress2
    End Get
    Set(ByVal value As String)
        If mBAddress2 = value Then Exit Property
        mBAddress2 = value
        PropertyChange("BAddress2", mBAddress2)
    End Set
End Property

Public Property BAddress3() As String
    Get
        BAddress3 = mBAddress3
    End Get
    Set(ByVal value As String)
        If mBAddress3 = value Then Exit Property
        mBAddress3 = value
        PropertyChange("BAddress3", mBAddress3)
    End Set
End Property

Public Property BAddress4() As String
    Get
        BAddress4 = mBAddress4
    End Get
    Set(ByVal value As String)
        If mBAddress4 = value Then Exit Property
        mBAddress4 = value
        PropertyChange("BAddress4", mBAddress4)
    End Set
End Property

Public Property BCity() As String
    Get
        BCity = mBCity
    End Get
    Set(ByVal value As String)
        If mBCity = value Then Exit Property
        mBCity = value
        PropertyChange("BCity", mBCity)
    End Set
End Property

Public Property BState() As String
    Get
        BState = mBState
    End Get
    Set(ByVal value As String)
        If mBState = value Then Exit Property
        mBState = value
        PropertyChange("BState", mBState)
    End Set
End Property

Public Property BPostalCode() As String
    Get
        BPostalCode = mBPostalCode
    End Get
    Set(ByVal value As String)
        If mBPostalCode = value Then Exit Property
        mBPostalCode = value
        PropertyChange("BPostalCode", mBPostalCode)
    End Set
End Property

Public Property BCountry() As String
    Get
        BCountry = mBCountry
    End Get
    Set(ByVal value As String)
        If mBCountry = value Then Exit Property
        mBCountry = value
        PropertyChange("BCountry", mBCountry)
    End Set
End Property

Public Property SAddress1() As String
    Get
        SAddress1 = mSAddress1
    End Get
    Set(ByVal value As String)
        ' Same early return as the bill address setters: PropertyChange runs only when the
        ' value differs.
        If mSAddress1 = value Then Exit Property
        mSAddress1 = value
        PropertyChange("SAddress1", mSAddress1)
    End Set
End Property

Public Property SAddress2() As String
    Get
        SAddress2 = mSAddress2
    End Get
    Set(ByVal value As String)
        If mSAddress2 = value Then Exit Property
        mSAddress2 = value
        PropertyChange("SAddress2", mSAddress2)
    End Set
End Property

Public Property SAddress3() As String
    Get
        SAddress3 = mSAddress3
    End Get
    Set(ByVal value As String)
        If mSAddress3 = value Then Exit Property
        mSAddress3 = value
        PropertyChange("SAddress3", mSAddress3)
    End Set
End Property

Public Property SAddress4() As String
    Get
        SAddress4 = mSAddress4
    End Get
    Set(ByVal value As String)
        If mSAddress4 = value Then Exit Property
        mSAddress4 = value
        PropertyChange("SAddress4", mSAddress4)
    End Set
End Property

Public Property SCity() As String
    Get
        SCity = mSCity
    End Get
    Set(ByVal value As String)
        If mSCity = value Then Exit Property
        mSCity = value
        PropertyChange("SCity", mSCity)
    End Set
End Property

Public Property SState() As String
    Get
        SState = mSState
    End Get
    Set(ByVal value As String)
        If mSState = value Then Exit Property
        mSState = value
        PropertyChange("SState", mSState)
    End Set
End Property

Public Property SPostalCode() As String
    Get
        SPostalCode = mSPostalCode
    End Get
    Set(ByVal value As String)
        If mSPostalCode = value Then Exit Property
        mSPostalCode = value
        PropertyChange("SPostalCode", mSPostalCode)
    End Set
End Property

Public Property SCountry() As String
    Get
        SCountry = mSCountry
    End Get
    Set(ByVal value As String)
        If mSCountry = value Then Exit Property
        mSCountry = value
        PropertyChange("SCountry", mSCountry)
    End Set
End Property

''' <summary>
''' UpdateLastPurchasedList and UpdateCustomerPricing read and change entries in place through
''' this property.
''' </summary>
Public ReadOnly Property Products() As CustomerProducts
    Get
        Products = mProducts
    End Get
End Property

Public ReadOnly Property Addresses() As CustomerAddresses
    Get
        Addresses = mAddresses
    End Get
End Property

Public ReadOnly Property Invoice() As Invoice
    Get
        Invoice = mInvoice
    End Get
End Property

Public ReadOnly Property SalesOrder() As SalesOrder
    Get
        SalesOrder = mSalesOrder
    End Get
End Property

Public ReadOnly Property SalesReceipt() As SalesReceipt
    Get
        SalesReceipt = mSalesReceipt
    End Get
End Property

''' <summary>
''' Disposes any previous invoice before replacing it, so the customer holds one invoice at a
''' time; passing Me ties the new document to this customer.
''' </summary>
Public Function NewInvoice() As Invoice
    If Not mInvoice Is Nothing Then mInvoice.Dispose()
    mInvoice = Invoice.NewInvoice(Me)
    Return mInvoice
End Function


''' <summary>
''' Same dispose-and-replace pattern as NewInvoice, for the sales order; NewSalesReceipt below
''' does the same for the receipt.
''' </summary>
Public Function NewSalesOrder() As SalesOrder
    If Not mSalesOrder Is Nothing Then mSalesOrder.Dispose()
    mSalesOrder = SalesOrder.NewSalesOrder(Me)
    Return mSalesOrder
End Function

Public Function NewSalesReceipt() As SalesReceipt
    If Not mSalesReceipt Is Nothing Then mSalesReceipt.Dispose()
    mSalesReceipt = SalesReceipt.NewSalesReceipt(Me)
    Return mSalesReceipt
End Function

#End Region

#Region " Shared Methods "


#End Region

#Region " Common Methods "

''' <summary>
''' Not binds before AndAlso, and AndAlso before OrElse, so the customer is invalid if its own
''' rules are broken or if any child is both invalid and dirty. For example, an invoice that is
''' invalid but untouched does not block saving, while the same invoice after an edit does.
''' Every child is dereferenced, which relies on the constructor creating all five.
''' </summary>
Public Overrides ReadOnly Property IsValid() As Boolean
    Get
        'You dont need to go through all the children as they maintain their own IsDirty status already
        If Not MyBase.IsValid OrElse _
         Not mProducts.IsValid AndAlso mProducts.IsDirty OrElse _
         Not mInvoice.IsValid AndAlso mInvoice.IsDirty OrElse _
         Not mSalesOrder.IsValid AndAlso mSalesOrder.IsDirty OrElse _
         Not mAddresses.IsValid AndAlso mAddresses.IsDirty OrElse _
         Not mSalesReceipt.IsValid AndAlso mSalesReceipt.IsDirty Then
            Return False
        Else
            Return True
        End If

    End Get
End Property

''' <summary>
''' Dirty if the customer itself or any one of the five children has unsaved changes;
''' DataPortal_Update then saves only the parts that need it.
''' </summary>
Public Overrides ReadOnly Property IsDirty() As Boolean
    Get
        'You dont need to go through all the children as they maintain their own IsDirty status already
        If Not MyBase.IsDirty AndAlso _
          Not mProducts.IsDirty AndAlso _
          Not mInvoice.IsDirty AndAlso _
          Not mSalesOrder.IsDirty AndAlso _
          Not mAddresses.IsDirty AndAlso _
          Not mSalesReceipt.IsDirty Then
            Return False
        Else
            Return True
        End If

    End Get
End Property

Public Overrides Function ToString() As String

    Return mFullName

End Function

'Shared Equals Function 
Public Shared Overloads Function Equals(ByVal objA As Object, _
 ByVal objB As Object) As Boolean

    ' Both arguments must be Customer instances, so Nothing or another type gives False rather
    ' than an exception; the comparison then falls to the typed overload.
    Return TypeOf objA Is Customer AndAlso _
      TypeOf objB Is Customer AndAlso _
      CType(objA, Customer).Equals(CType(objB, Customer))
End Function

'Override Equals function 
Public Overrides Overloads Function Equals( _
     ByVal Customer As Object) As Boolean

    ' TypeOf is False for Nothing, so a null argument returns False here without reaching the
    ' typed overload.
    Return TypeOf Customer Is Customer AndAlso Me.Equals(CType(Customer, Customer))
End Function

'Overload Equals function 
Public Overloads Function Equals( _
     ByVal Customer As Customer) As Boolean


    ' Identity is the QuickBooks ListID alone; names and addresses are ignored, so two copies
    ' of one customer with different edits compare equal.
    Return mID.Equals(Customer.ID)
End Function

Public Overrides Function GetHashCode() As Integer

    ' Hashes the same ID that Equals compares, so equal customers land in the same hashtable
    ' bucket.
    Return mID.GetHashCode()

End Function

#End Region

#Region "Validation rules"

Protected Overrides Sub OnCheckSpecialRules(ByVal PropertyName As String)


End Sub

Protected Overrides Sub OnCheckRules(Optional ByVal RuleName As String = "")

    ' An empty RuleName means check everything; since ID is the only rule, both cases assert
    ' the same thing.
    Select Case RuleName
        Case "ID", ""
            ' Marks IDRequired broken while ID is empty, as for an object from NewCustomer,
            ' and clears it once Fetch has set the ListID.
            BrokenRules.Assert("IDRequired", "ID is required", "ID", (ID.Length = 0))

    End Select


End Sub

#End Region

''' <summary>
''' The target object is set before AddRule so the Required handler reads ID from this customer;
''' CheckRules then runs at construction, while ID is still empty.
''' </summary>
Protected Overrides Sub AddBusinessRules()

    With BrokenRules
        .SetTargetObject(Me)
        .AddRule(New CSLA.BrokenRules.RuleHandler(AddressOf ActiveRules.Required), "ID", New RequiredRuleArgs("ID", "ID is required"))
        .CheckRules()
    End With

End Sub

#Region " Special Methods "

Public Shared Function NewCustomer() As Customer

    ' Returns an unfetched customer with an empty ID and no QuickBooks data, so its ID rule
    ' starts broken.
    Return New Customer

End Function

''' <summary>
''' Builds the customer and loads it directly through Fetch rather than through a data portal
''' call. Fetch runs with CloseConnection at its default of False, so the QuickBooks session it
''' begins is not ended here.
''' </summary>
Public Shared Function GetCustomer(ByVal ID As String) As Customer

    Dim Criteria As Criteria
    Dim Customer As Customer

    Customer = New Customer
    Criteria = New Criteria(ID)

    Customer.Fetch(Criteria)

    Return Customer

End Function

Private Sub New()
    'Everything is done via Shared methods, so New is marked Private

    'Must create child objects when parent is created 
    mProducts = CustomerProducts.NewCustomerProducts(Me)
    ' All five children exist before IsValid or IsDirty can be read, since both properties
    ' dereference each one without a Nothing check.
    mAddresses = CustomerAddresses.NewCustomerAddresses()
    mInvoice = Invoice.NewInvoice
    mSalesOrder = SalesOrder.NewSalesOrder
    mSalesReceipt = SalesReceipt.NewSalesReceipt

    ' Registers the product list created here as an observer of this customer through the base
    ' class.
    Register(DirectCast(mProducts, Observer.IObserver))

    ' Rules are added last, once the children exist.
    AddBusinessRules()

End Sub


''' <summary>
''' Loads in two stages: a QuickBooks customer query for the ID, name and addresses, then two
''' stored procedures for the price list and stored addresses. Errors from either stage are
''' rethrown to the caller.
''' </summary>
Private Overloads Sub Fetch(ByVal Criteria As Object, Optional ByVal CloseConnection As Boolean = False)

    'Cast the Criteria to Customer Criteria
    Dim CustomerCriteria As Criteria = CType(Criteria, Criteria)
    ' The criteria ID drives the QuickBooks query and the product procedure; the address
    ' procedure uses mID as read back from QuickBooks.
    Dim ID As String = CustomerCriteria.ID

    Dim cn As OleDb.OleDbConnection
    Dim cm As OleDb.OleDbCommand
    Dim sql As String


    'First to do is open the Connection and begin the Session
    QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
    ' A new request is begun on QBUtil before the customer query is appended to
    ' QBUtil.msgSetRequest.
    QBUtil.BeginNewQBRequest()

    Try

        'QB Items for Request message
        Dim ReqListID As QBFC4Lib.IListID

        'Create QB Item Query Request (CRUD - Read)
        Dim QBCustomerQuery As QBFC4Lib.ICustomerQuery

        ' Filters the query by ListID, with the single requested ID as the only entry in the
        ' list.
        QBCustomerQuery = QBUtil.msgSetRequest.AppendCustomerQueryRq()
        ReqListID = QBCustomerQuery.ORCustomerListQuery.ListIDList
        ReqListID.Add(ID)

        'Execute QuickBooks Query and process response
        Dim QBResponse As QBFC4Lib.IResponse
        Dim QBResponseType As QBFC4Lib.ENResponseType
        Dim QBObjectType As QBFC4Lib.ENObjectType

        ' Only the first response in the set is read, matching the single query appended
        ' above.
        QBResponse = QBUtil.GetQBResponse(0)
        QBResponseType = CType(QBResponse.Type.GetValue, QBFC4Lib.ENResponseType)
        QBObjectType = CType(QBResponse.Detail.Type.GetValue, QBFC4Lib.ENObjectType)

        'Get the returned Customer List object
        Dim CustomerRetList As QBFC4Lib.ICustomerRetList
        ' When the response type and detail type are not the expected pair, the method returns
        ' here: nothing is loaded, the object is not marked old and its rules are not
        ' rechecked.
        If QBResponseType = QBFC4Lib.ENResponseType.rtCustomerQueryRs And QBObjectType = QBFC4Lib.ENObjectType.otCustomerRetList Then
            CustomerRetList = CType(QBResponse.Detail, QBFC4Lib.ICustomerRetList)
        Else
            Exit Sub
        End If

        Dim QBCustomer As QBFC4Lib.ICustomerRet
        ' Only the first customer in the returned list is used.
        QBCustomer = CustomerRetList.GetAt(0)

        ' ListID and FullName must both be present before anything is loaded, since they fill
        ' the ID and the display name.
        If Not QBCustomer Is Nothing And Not QBCustomer.FullName Is Nothing And Not QBCustomer.ListID Is Nothing Then

            'Load Customer Properties
            mID = QBCustomer.ListID.GetValue
            mFullName = QBCustomer.FullName.GetValue

            'Load Customer Addresses
            'The Full address may not be filled, so we check to make sure the items exist. 
            If Not QBCustomer.BillAddress Is Nothing Then
                If Not QBCustomer.BillAddress.Addr1 Is Nothing Then mBAddress1 = QBCustomer.BillAddress.Addr1.GetValue
                If Not QBCustomer.BillAddress.Addr2 Is Nothing Then mBAddress2 = QBCustomer.BillAddress.Addr2.GetValue
                If Not QBCustomer.BillAddress.Addr3 Is Nothing Then mBAddress3 = QBCustomer.BillAddress.Addr3.GetValue
                If Not QBCustomer.BillAddress.Addr4 Is Nothing Then mBAddress4 = QBCustomer.BillAddress.Addr4.GetValue

                If Not QBCustomer.BillAddress.City Is Nothing Then mBCity = QBCustomer.BillAddress.City.GetValue
                If Not QBCustomer.BillAddress.State Is Nothing Then mBState = QBCustomer.BillAddress.State.GetValue
                If Not QBCustomer.BillAddress.PostalCode Is Nothing Then mBPostalCode = QBCustomer.BillAddress.PostalCode.GetValue
                If Not QBCustomer.BillAddress.Country Is Nothing Then mBCountry = QBCustomer.BillAddress.Country.GetValue
            End If

            If Not QBCustomer.ShipAddress Is Nothing Then
                If Not QBCustomer.ShipAddress.Addr1 Is Nothing Then mSAddress1 = QBCustomer.ShipAddress.Addr1.GetValue
                If Not QBCustomer.ShipAddress.Addr2 Is Nothing Then mSAddress2 = QBCustomer.ShipAddress.Addr2.GetValue
                If Not QBCustomer.ShipAddress.Addr3 Is Nothing Then mSAddress3 = QBCustomer.ShipAddress.Addr3.GetValue
                If Not QBCustomer.ShipAddress.Addr4 Is Nothing Then mSAddress4 = QBCustomer.ShipAddress.Addr4.GetValue

                If Not QBCustomer.ShipAddress.City Is Nothing Then mSCity = QBCustomer.ShipAddress.City.GetValue
                If Not QBCustomer.ShipAddress.State Is Nothing Then mSState = QBCustomer.ShipAddress.State.GetValue
                If Not QBCustomer.ShipAddress.PostalCode Is Nothing Then mSPostalCode = QBCustomer.ShipAddress.PostalCode.GetValue
                If Not QBCustomer.ShipAddress.Country Is Nothing Then mSCountry = QBCustomer.ShipAddress.Country.GetValue
            End If

        End If

        ' The QuickBooks session is ended only when the caller asked for it and a session is
        ' actually open.
        If CloseConnection AndAlso QBUtil.SessionBegun Then QBUtil.EndSessionCloseConnection()

        ' Marking old after the QuickBooks load means the customer counts as existing and
        ' clean before the database children are read.
        MyBase.MarkOld()

        Dim dr As CSLA.Data.SafeDataReader

        'First do the Data Retrieval
        sql = DataUtil.GetDataConnectionString
        cn = New OleDb.OleDbConnection(sql)
        cm = New OleDb.OleDbCommand

        cn.Open()

        Try


            With cm
                .Connection = cn
                .CommandType = CommandType.StoredProcedure
                .CommandText = "GetCustomerProducts"
                ' The procedure takes the requested ID, and GetCustomerProducts receives Me
                ' along with the reader.
                .Parameters.Add("CustomerID", ID)
                dr = New CSLA.Data.SafeDataReader(.ExecuteReader)
                mProducts = CustomerProducts.GetCustomerProducts(Me, dr)
                ' Each reader is closed before the next ExecuteReader, since an OleDb
                ' connection serves one open reader at a time.
                dr.Close()

                ' The command is reused, so the product parameter is cleared before the
                ' address parameter is added.
                .Parameters.Clear()
                .CommandText = "GetCustomerAddresses"
                .Parameters.Add("@ID", mID)
                dr = New CSLA.Data.SafeDataReader(.ExecuteReader)
                mAddresses = CustomerAddresses.GetCustomerAddresses(dr)
                dr.Close()

            End With

        Catch ex As Exception

            Throw (ex)

        Finally

            ' Runs whether or not a procedure failed, releasing the connection and command.
            cn.Close()
            cn.Dispose()
            cm.Dispose()

        End Try

        ' Rechecks the rules now that mID holds the QuickBooks ListID, clearing the broken ID
        ' rule.
        CheckRulesNotify()

    Catch ex As Exception

        Throw (ex)

    End Try

End Sub


''' <summary>
''' Order matters: purchase dates are stamped first so changed price list entries are dirty when
''' the products check runs. Products and addresses save only when dirty and valid, and each
''' document only when IsSavable; all receive Me as parent. Afterwards the customer is marked
''' old and its rules are rechecked.
''' </summary>
Protected Overrides Sub DataPortal_Update()


    'Since we may have items for price detection/update, this operation has a large amount of redundant code. 

    'Update various collections based on Invoice Item
    UpdateLastPurchasedList()

    If mProducts.IsDirty AndAlso mProducts.IsValid Then
        mProducts.Update(Me)
    End If

    If mAddresses.IsDirty AndAlso mAddresses.IsValid Then
        mAddresses.Update(Me)
    End If

    If mInvoice.IsSavable Then mInvoice.Update(Me)
    If mSalesOrder.IsSavable Then mSalesOrder.Update(Me)
    If mSalesReceipt.IsSavable Then mSalesReceipt.Update(Me)

    MyBase.MarkOld()

    CheckRulesNotify()

End Sub

''' <summary>
''' For each line item on the three documents whose product is in the price list, the entry's
''' last purchased date moves forward to the document date. Entries only move later, never
''' earlier, and products missing from the list are skipped.
''' </summary>
Private Sub UpdateLastPurchasedList()

    For Each InvoiceLine As InvoiceItem In mInvoice.LineItems


        ' Compares the full TxnDate with the date part of the stored value, and the round trip
        ' through ToShortDateString stores the date with its time cut off. For example, stored
        ' 3 March and an invoice dated 5 March 10:30 gives 5 March at midnight; an earlier
        ' invoice leaves it unchanged.
        If Me.Products.Contains(InvoiceLine.ItemID) AndAlso mInvoice.TxnDate > Me.Products.Item(InvoiceLine.ItemID).mLastPurchased.Date Then
            Me.Products.Item(InvoiceLine.ItemID).SetLastPurchased(CDate(mInvoice.TxnDate.ToShortDateString))
        End If
    Next

    ' Same rule for sales order lines; when several documents share a product, the latest of
    ' their dates ends up stored.
    For Each OrderLine As SalesOrderItem In mSalesOrder.LineItems

        If Me.Products.Contains(OrderLine.ItemID) AndAlso mSalesOrder.TxnDate > Me.Products.Item(OrderLine.ItemID).mLastPurchased.Date Then
            Me.Products.Item(OrderLine.ItemID).SetLastPurchased(CDate(mSalesOrder.TxnDate.ToShortDateString))
        End If
    Next

    ' Same rule again for sales receipt lines.
    For Each ReceiptLine As SalesReceiptItem In mSalesReceipt.LineItems
        If Me.Products.Contains(ReceiptLine.ItemID) AndAlso mSalesReceipt.TxnDate > Me.Products.Item(ReceiptLine.ItemID).mLastPurchased.Date Then
            Me.Products.Item(ReceiptLine.ItemID).SetLastPurchased(CDate(mSalesReceipt.TxnDate.ToShortDateString))
        End If
    Next

End Sub

''' <summary>
''' Brings the price list in line with the prices charged on the three documents, subject to the
''' PricingDetection setting. Nothing happens unless the price list already has changes.
''' </summary>
Private Sub UpdateCustomerPricing()

    'Only do anything if we have new data in the Customer Pricelist
    If Not Me.Products.IsDirty Then Exit Sub

    Dim DoIt As Boolean = False

    Select Case Configuration.PricingDetection
        Case Configuration.DetectionOption.Automatic
            DoIt = True
        Case Configuration.DetectionOption.Prompt
            ' The question is asked once for the whole batch, not per line; any answer other
            ' than Yes leaves DoIt False.
            If MsgBox("Do you want to add this price to the customer price list?", MsgBoxStyle.YesNo, "QB Customer Price List") = MsgBoxResult.Yes Then DoIt = True
        ' Off leaves DoIt False, so the method returns without changes.
        Case Configuration.DetectionOption.Off

    End Select

    If Not DoIt Then Exit Sub

    'For each product in the invoice, check if it exists in the customer Price List
    'If so SetPrice() of Price List Item to the price from the Invoice Line Item
    'If Not, Create a new Item in the Customer Price List, and add it to colection
    For Each InvoiceLine As InvoiceItem In mInvoice.LineItems


        ' A product not in the price list gets an entry only when the amount differs from its
        ' general product list price: with a list price of 10, a line at 10 adds nothing,
        ' while a line at 9 adds an entry priced 9.
        If Me.Products.Contains(InvoiceLine.ItemID) Then
            ' An existing entry is only assigned when the charged amount differs from its
            ' stored price.
            If InvoiceLine.Amount <> Me.Products.Item(InvoiceLine.ItemID).Price Then Me.Products.Item(InvoiceLine.ItemID).Price = InvoiceLine.Amount
        ElseIf InvoiceLine.Amount <> LookupLists.ProductList(False).Item(InvoiceLine.ItemID).Price Then
            'New Item for Customer Price List
            Dim CustomerProduct As CustomerProduct = CustomerProduct.NewCustomerProduct
            CustomerProduct.ProductID = InvoiceLine.ItemID
            CustomerProduct.Price = InvoiceLine.Amount
            ' The new entry takes the document date, with its time removed, as its last
            ' purchase.
            CustomerProduct.SetLastPurchased(CDate(mInvoice.TxnDate.ToShortDateString))
            Me.Products.DoAdd(CustomerProduct)
        End If


    Next

    'For each product in the invoice, check if it exists in the customer Price List
    'If so SetPrice() of Price List Item to the price from the Sales Order Line Item
    'If Not, Create a new Item in the Customer Price List, and add it to colection
    For Each OrderLine As SalesOrderItem In mSalesOrder.LineItems

        ' Same update-or-add rule as the invoice loop, using the sales order's amounts and
        ' date.
        If Me.Products.Contains(OrderLine.ItemID) Then
            If OrderLine.Amount <> Me.Products.Item(OrderLine.ItemID).Price Then Me.Products.Item(OrderLine.ItemID).Price = OrderLine.Amount
        ElseIf OrderLine.Amount <> LookupLists.ProductList(False).Item(OrderLine.ItemID).Price Then
            'New Item for Customer Price List
            Dim CustomerProduct As CustomerProduct = CustomerProduct.NewCustomerProduct
            CustomerProduct.ProductID = OrderLine.ItemID
            CustomerProduct.Price = OrderLine.Amount
            CustomerProduct.SetLastPurchased(CDate(mSalesOrder.TxnDate.ToShortDateString))
            Me.Products.DoAdd(CustomerProduct)
        End If


    Next

    'For each product in the invoice, check if it exists in the customer Price List
    'If so SetPrice() of Price List Item to the price from the Sales Receipt Line Item
    'If Not, Create a new Item in the Customer Price List, and add it to colection
    For Each ReceiptLine As SalesReceiptItem In mSalesReceipt.LineItems
        ' Same update-or-add rule, using the sales receipt's amounts and date.
        If Me.Products.Contains(ReceiptLine.ItemID) Then
            If ReceiptLine.Amount <> Me.Products.Item(ReceiptLine.ItemID).Price Then Me.Products.Item(ReceiptLine.ItemID).Price = ReceiptLine.Amount
        ElseIf ReceiptLine.Amount <> LookupLists.ProductList(False).Item(ReceiptLine.ItemID).Price Then
            'New Item for Customer Price List
            Dim CustomerProduct As CustomerProduct = CustomerProduct.NewCustomerProduct
            CustomerProduct.ProductID = ReceiptLine.ItemID
            CustomerProduct.Price = ReceiptLine.Amount
            CustomerProduct.SetLastPurchased(CDate(mSalesReceipt.TxnDate.ToShortDateString))
            Me.Products.DoAdd(CustomerProduct)
        End If
    Next

End Sub
#End Region

End Class


''' <summary>
''' Reads and writes the PricingDetection application setting that UpdateCustomerPricing consults.
''' </summary>
Public Class Configuration

Public Shared Property PricingDetection() As DetectionOption
    Get
        ' The setting is stored as the member name, such as Prompt, and parsed back on every
        ' read; Enum.Parse throws ArgumentException when the stored text is not a member name.
        Return CType([Enum].Parse(GetType(DetectionOption), _
          AppSettingsManager.GetManager.GetValue("PricingDetection")), _
          Configuration.DetectionOption)
    End Get
    Set(ByVal value As DetectionOption)
        ' The current text is read first because Replace takes both the old and the new value;
        ' Save then persists the change.
        Dim oldValue As String = _
          AppSettingsManager.GetManager.GetValue("PricingDetection")
        Dim newValue As String = [Enum].GetName(GetType(DetectionOption), value)
        AppSettingsManager.GetManager.Replace("PricingDetection", oldValue, newValue)
        AppSettingsManager.GetManager.Save()
    End Set
End Property

''' <summary>
''' Values are saved by name, not number, so reordering these members does not change which
''' option a saved setting selects.
''' </summary>
Public Enum DetectionOption
    Automatic
    Prompt
    Off
End Enum

End Class
