Imports Observer
Imports System

'Contains a snapshot of an invoice downloaded from QB including pricing at time of order
<Serializable()> _
Public Class Invoice
    Inherits CSLA.ActiveBusinessBase

    ''' <summary>
    ''' Keeps one customer invoice: header fields, billing and shipping addresses, and an
    ''' InvoiceItems collection of lines. When built from a Customer, it copies that customer's
    ''' addresses and registers for notifications. From then on, OnNotification handles line
    ''' changes: it fills in price and description from the customer's price list or the product
    ''' list, can add a changed price to the customer's price list, calls RecalculateSubtotal
    ''' and raises a Total change. Update turns the fields and lines into one QBFC InvoiceAdd
    ''' request, sends it and, when the accounting system supports it, follows with a forced
    ''' display update of the new transaction. Equality and hashing both rest on RefNumber.
    ''' </summary>
    Private mTemplate As String = ""
    ''' <summary>
    ''' Defaults to the moment of creation; Update sends it, and it becomes the last-purchased
    ''' date of any price-list entry this invoice creates.
    ''' </summary>
    Private mTxnDate As Date = Now
    Private mRefNumber As String = ""
    Private mBAddress1 As String = ""
    Private mBAddress2 As String = ""
    Private mBAddress3 As String = ""
    Private mBAddress4 As String = ""
    Private mBCity As String = ""
    Private mBState As String = ""
    Private mBPostalCode As String = ""
    Private mBCountry As String = ""
    Private mSAddress1 As String = ""
    Private mSAddress2 As String = ""
    Private mSAddress3 As String = ""
    Private mSAddress4 As String = ""
    Private mSCity As String = ""
    Private mSState As String = ""
    Private mSPostalCode As String = ""
    Private mSCountry As String = ""
    Private mTermsRef As String = ""
    Private mSalesRepRef As String = ""
    ''' <summary>
    ''' Also defaults to the moment of creation, so Update's check against the empty Date passes
    ''' unless this value is cleared.
    ''' </summary>
    Private mShipDate As Date = Now
    Private mShipMethodRef As String = ""
    Private mPO As String = ""
    Private mDataExt As New ArrayList
    ''' <summary>
    ''' Excluded from CSLA undo snapshots, so undoing edits never swaps the customer; it is set
    ''' only by the Customer constructor, and OnNotification reads its Products list for every
    ''' price lookup.
    ''' </summary>
    <CSLA.NotUndoable()> Private mCustomer As Customer
    ' The backing field for LineItems collection
    <CSLA.AutoObserve(), CSLA.AutoDispose()> _
     Private mLineItems As InvoiceItems = InvoiceItems.NewInvoiceItems()


#Region "Public Properties"

    '***************************************************************************************
    ' InvoiceLine Only Properites
    '***************************************************************************************

    Public ReadOnly Property Total() As Double
        Get
            Dim dTotal As Double
            Dim invitem As InvoiceItem
            For Each invitem In mLineItems
                ' Subtotal lines are skipped because their Amount repeats the lines above
                ' them, and counting them would double the sum; Payment and Discount lines
                ' count, as Update sends them, so a 2 x 10 product line, a subtotal of 20 and a
                ' discount of -5 give a Total of 15.
                If invitem.ItemType <> Structures.ProductType.Subtotal Then
                    dTotal += invitem.Total
                End If
            Next
            Return dTotal
        End Get
    End Property

    ''' <summary>
    ''' Every header property below follows one pattern: store the value and raise
    ''' PropertyChange with the new value only when it differs, so assigning the same value
    ''' raises nothing.
    ''' </summary>
    Public Property Template() As String
        Get
            Return mTemplate
        End Get
        Set(ByVal Value As String)
            If mTemplate <> Value Then
                mTemplate = Value
                PropertyChange("Template", mTemplate)
            End If
        End Set
    End Property
    Public Property TxnDate() As Date
        Get
            Return mTxnDate
        End Get
        Set(ByVal Value As Date)
            If mTxnDate <> Value Then
                mTxnDate = Value
                PropertyChange("TxnDate", mTxnDate)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Also the identity used by Equals and GetHashCode, so changing it changes which invoices
    ''' this one equals; Update leaves it out of the request when it is blank.
    ''' </summary>
    Public Property RefNumber() As String
        Get
            Return mRefNumber
        End Get
        Set(ByVal Value As String)
            If mRefNumber <> Value Then
                mRefNumber = Value
                PropertyChange("RefNumber", mRefNumber)
            End If
        End Set
    End Property

    '***************************************************************************************
    ' Invoice Only Properites
    '***************************************************************************************

    Public Property BAddress1() As String
        Get
            Return mBAddress1
        End Get
        Set(ByVal Value As String)
            If mBAddress1 <> Value Then
                mBAddress1 = Value
                PropertyChange("BAddress1", mBAddress1)
            End If
        End Set
    End Property
    Public Property BAddress2() As String
        Get
            Return mBAddress2
        End Get
        Set(ByVal Value As String)
            If mBAddress2 <> Value Then
                mBAddress2 = Value
                PropertyChange("BAddress2", mBAddress2)
            End If
        End Set
    End Property
    Public Property BAddress3() As String
        Get
            Return mBAddress3
        End Get
        Set(ByVal Value As String)
            If mBAddress3 <> Value Then
                mBAddress3 = Value
                PropertyChange("BAddress3", mBAddress3)
            End If
        End Set
    End Property
    Public Property BAddress4() As String
        Get
            Return mBAddress4
        End Get
        Set(ByVal Value As String)
            If mBAddress4 <> Value Then
                mBAddress4 = Value
                PropertyChange("BAddress4", mBAddress4)
            End If
        End Set
    End Property
    Public Property BCity() As String
        Get
            Return mBCity
        End Get
        Set(ByVal Value As String)
            If mBCity <> Value Then
                mBCity = Value
                PropertyChange("BCity", mBCity)
            End If
        End Set
    End Property
    Public Property BState() As String
        Get
            Return mBState
        End Get
        Set(ByVal Value As String)
            If mBState <> Value Then
                mBState = Value
                PropertyChange("BState", mBState)
            End If
        End Set
    End Property
    Public Property BPostalCode() As String
        Get
            Return mBPostalCode
        End Get
        Set(ByVal Value As String)
            If mBPostalCode <> Value Then
                mBPostalCode = Value
                PropertyChange("BPostalCode", mBPostalCode)
            End If
        End Set
    End Property
    Public Property BCountry() As String
        Get
            Return mBCountry
        End Get
        Set(ByVal Value As String)
            If mBCountry <> Value Then
                mBCountry = Value
                PropertyChange("BCountry", mBCountry)
            End If
        End Set
    End Property
    Public Property SAddress1() As String
        Get
            Return mSAddress1
        End Get
        Set(ByVal Value As String)
            If mSAddress1 <> Value Then
                mSAddress1 = Value
                PropertyChange("SAddress1", mSAddress1)
            End If
        End Set
    End Property
    Public Property SAddress2() As String
        Get
            Return mSAddress2
        End Get
        Set(ByVal Value As String)
            If mSAddress2 <> Value Then
                mSAddress2 = Value
                PropertyChange("SAddress2", mSAddress2)
            End If
        End Set
    End Property
    Public Property SAddress3() As String
        Get
            Return mSAddress3
        End Get
        Set(ByVal Value As String)
            If mSAddress3 <> Value Then
                mSAddress3 = Value
                PropertyChange("SAddress3", mSAddress3)
            End If
        End Set
    End Property
    Public Property SAddress4() As String
        Get
            Return mSAddress4
        End Get
        Set(ByVal Value As String)
            If mSAddress4 <> Value Then
                mSAddress4 = Value
                PropertyChange("SAddress4", mSAddress4)
            End If
        End Set
    End Property
    Public Property SCity() As String
        Get
            Return mSCity
        End Get
        Set(ByVal Value As String)
            If mSCity <> Value Then
                mSCity = Value
                PropertyChange("SCity", mSCity)
            End If
        End Set
    End Property
    Public Property SState() As String
        Get
            Return mSState
        End Get
        Set(ByVal Value As String)
            If mSState <> Value Then
                mSState = Value
                PropertyChange("SState", mSState)
            End If
        End Set
    End Property
    Public Property SPostalCode() As String
        Get
            Return mSPostalCode
        End Get
        Set(ByVal Value As String)
            If mSPostalCode <> Value Then
                mSPostalCode = Value
                PropertyChange("SPostalCode", mSPostalCode)
            End If
        End Set
    End Property
    Public Property SCountry() As String
        Get
            Return mSCountry
        End Get
        Set(ByVal Value As String)
            If mSCountry <> Value Then
                mSCountry = Value
                PropertyChange("SCountry", mSCountry)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds a ListID rather than a name; Update sends it only when it is not blank, and the
    ''' same holds for SalesRepRef and ShipMethodRef.
    ''' </summary>
    Public Property TermsRef() As String
        Get
            Return mTermsRef
        End Get
        Set(ByVal Value As String)
            If mTermsRef <> Value Then
                mTermsRef = Value
                PropertyChange("TermsRef", mTermsRef)
            End If
        End Set
    End Property
    Public Property SalesRepRef() As String
        Get
            Return mSalesRepRef
        End Get
        Set(ByVal Value As String)
            If mSalesRepRef <> Value Then
                mSalesRepRef = Value
                PropertyChange("SalesRepRef", mSalesRepRef)
            End If
        End Set
    End Property
    Public Property ShipDate() As Date
        Get
            Return mShipDate
        End Get
        Set(ByVal Value As Date)
            If mShipDate <> Value Then
                mShipDate = Value
                PropertyChange("ShipDate", mShipDate)
            End If
        End Set
    End Property
    Public Property ShipMethodRef() As String
        Get
            Return mShipMethodRef
        End Get
        Set(ByVal Value As String)
            If mShipMethodRef <> Value Then
                mShipMethodRef = Value
                PropertyChange("ShipMethodRef", mShipMethodRef)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike the reference fields, Update always sends this, even when it is blank.
    ''' </summary>
    Public Property PO() As String
        Get
            Return mPO
        End Get
        Set(ByVal Value As String)
            If mPO <> Value Then
                mPO = Value
                PropertyChange("PO", mPO)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only: callers change lines through this collection and never replace it, and
    ''' changes to the collection or its lines come back to this invoice through OnNotification.
    ''' </summary>
    Public ReadOnly Property LineItems() As InvoiceItems
        Get
            Return mLineItems
        End Get
    End Property

    Overrides ReadOnly Property IsValid() As Boolean
        Get
            ' An invoice with no lines is never valid, even when the base rules and every line
            ' pass.
            Return MyBase.IsValid AndAlso mLineItems.IsValid AndAlso mLineItems.Count > 0
        End Get
    End Property
    Overrides ReadOnly Property IsDirty() As Boolean
        Get
            ' Changing any line or the collection marks the invoice dirty, even when none of
            ' its own fields changed.
            Return MyBase.IsDirty OrElse mLineItems.IsDirty
        End Get
    End Property


#End Region

#Region "Must Override Methods"
    Overrides Function ToString() As String
        ' The same text for every instance, whatever its RefNumber.
        Return "New Invoice"
    End Function

    Overloads Shared Function Equals(ByVal objA As Object, ByVal objB As Object) As Boolean
        ' Check if object types are correct and then call actual equals routine
        Return (TypeOf objA Is Invoice) AndAlso (TypeOf objB Is Invoice) AndAlso DirectCast(objA, Invoice).Equals(DirectCast(objB, Invoice))
    End Function
    Overloads Overrides Function Equals(ByVal Invoice As Object) As Boolean
        ' Check if object types are correct and then call actual equals routine
        Return (TypeOf (Invoice) Is Invoice AndAlso Me.Equals(DirectCast(Invoice, Invoice)))
    End Function
    ''' <summary>
    ''' String.Equals is ordinal and case-sensitive, so "INV1" and "inv1" differ, while two
    ''' invoices whose RefNumber is still blank count as equal.
    ''' </summary>
    Overloads Function Equals(ByVal Invoice As Invoice) As Boolean
        ' Return True if RefNumber is the same
        Return mRefNumber.Equals(Invoice.RefNumber)
    End Function
    Overrides Function GetHashCode() As Integer
        Return mRefNumber.GetHashCode
    End Function
#End Region

#Region "Overridable Validation"

    ' Overridable Rules Check Property for Objects Derived from This One
    Protected Overrides Sub OnCheckSpecialRules(ByVal PropertyName As String)
        Select Case propertyName
        End Select
    End Sub
    ' Overridable Rules check for Objects Derived From This One
    Protected Overrides Sub OnCheckRules(Optional ByVal RuleName As String = "")
    End Sub
    ''' <summary>
    ''' No business rules are added, so validity comes only from the base class, the line
    ''' collection and the line count checked in IsValid.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
    End Sub

#End Region

#Region "Display Interfaces" 'All PCLs must impliment Following Interfaces

#Region "Factory Method"
    Public Overloads Shared Function NewInvoice() As Invoice
        ' Without a customer there are no copied addresses and no registration for
        ' notifications, so this form suits only use that never reaches the customer price
        ' lookups.
        Return New Invoice()
    End Function
    Public Overloads Shared Function NewInvoice(ByVal Customer As Customer) As Invoice
        Return New Invoice(Customer)
    End Function
    Private Sub New()
        MarkAsChild()  ' Ensure that all objects know they are to be used as a childs
        MarkOld()
    End Sub
    ''' <summary>
    ''' Addresses are copied into the fields directly rather than through the properties, so no
    ''' PropertyChange events fire while the object is being built, and later edits to the
    ''' customer do not reach this invoice.
    ''' </summary>
    Private Sub New(ByVal Customer As Customer)
        mCustomer = Customer
        mBAddress1 = Customer.BAddress1
        mBAddress2 = Customer.BAddress2
        mBAddress3 = Customer.BAddress3
        mBAddress4 = Customer.BAddress4
        mBCity = Customer.BCity
        mBState = Customer.BState
        mBCountry = Customer.BCountry
        mBPostalCode = Customer.BPostalCode
        mSAddress1 = Customer.SAddress1
        mSAddress2 = Customer.SAddress2
        mSAddress3 = Customer.SAddress3
        mSAddress4 = Customer.SAddress4
        mSCity = Customer.SCity
        mSState = Customer.SState
        mSCountry = Customer.SCountry
        mSPostalCode = Customer.SPostalCode
        ' Replaces the collection made by the field initializer, so this invoice starts with
        ' an empty set of lines.
        mLineItems = InvoiceItems.NewInvoiceItems()

        ' Ensure that all objects know they are to be used as a childs
        MarkAsChild()
        ' MarkOld clears CSLA's new and dirty flags, so an invoice just built from a customer
        ' does not count as changed.
        MarkOld()

        'Get Related objects
        RegisterToObjects()
    End Sub

#End Region

#Region "Database Interface"
    ' DATA ACCESS

    ' UPDATE
    ' Insert or Create Object From the Parent Object
    Public Sub Update(ByVal Customer As Customer)
        ' Sends the invoice as one new transaction; the session stays open through both
        ' requests and is closed on success and on any exception caught below.
        Dim TxnID As String
        Dim ItemLine As QBFC4Lib.IInvoiceLineAdd

        QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)

        'Prepare Request
        QBUtil.BeginNewQBRequest()

        Try

            Dim InvoiceAddRq As QBFC4Lib.IInvoiceAdd
            ' The Add request is appended to the message set that BeginNewQBRequest just
            ' prepared; GetQBResponse(0) later reads the first response in that set, which is
            ' this request's response.
            InvoiceAddRq = QBUtil.msgSetRequest.AppendInvoiceAddRq

            'Set field values
            InvoiceAddRq.CustomerRef.ListID.SetValue(Customer.ID)
            InvoiceAddRq.TxnDate.SetValue(mTxnDate.ToString)
            ' A blank RefNumber is left out of the request instead of being sent as an empty
            ' value.
            If mRefNumber <> "" Then InvoiceAddRq.RefNumber.SetValue(mRefNumber)
            InvoiceAddRq.BillAddress.Addr1.SetValue(BAddress1)
            InvoiceAddRq.BillAddress.Addr2.SetValue(BAddress2)
            InvoiceAddRq.BillAddress.Addr3.SetValue(BAddress3)
            If BAddress4 <> "" Then InvoiceAddRq.BillAddress.Addr4.SetValue(BAddress4)
            InvoiceAddRq.BillAddress.City.SetValue(BCity)
            InvoiceAddRq.BillAddress.State.SetValue(BState)
            InvoiceAddRq.BillAddress.PostalCode.SetValue(BPostalCode)
            InvoiceAddRq.BillAddress.Country.SetValue(BCountry)

            InvoiceAddRq.ShipAddress.Addr1.SetValue(SAddress1)
            InvoiceAddRq.ShipAddress.Addr2.SetValue(SAddress2)
            InvoiceAddRq.ShipAddress.Addr3.SetValue(SAddress3)
            If SAddress4 <> "" Then InvoiceAddRq.ShipAddress.Addr4.SetValue(SAddress4)
            InvoiceAddRq.ShipAddress.City.SetValue(SCity)
            InvoiceAddRq.ShipAddress.State.SetValue(SState)
            InvoiceAddRq.ShipAddress.PostalCode.SetValue(SPostalCode)
            InvoiceAddRq.ShipAddress.Country.SetValue(SCountry)
            InvoiceAddRq.PONumber.SetValue(PO)
            If mTermsRef <> "" Then InvoiceAddRq.TermsRef.ListID.SetValue(mTermsRef)
            If mSalesRepRef <> "" Then InvoiceAddRq.SalesRepRef.ListID.SetValue(mSalesRepRef)
            ' CDate(Nothing) is the default Date value, so ShipDate is sent only when it has
            ' been set to some other date.
            If ShipDate <> CDate(Nothing) Then InvoiceAddRq.ShipDate.SetValue(ShipDate)
            If mShipMethodRef <> "" Then InvoiceAddRq.ShipMethodRef.ListID.SetValue(mShipMethodRef)

            ' Get Each InvoiceLine and append to request
            Dim item As InvoiceItem

            For Each item In mLineItems
                ' A line with a blank ItemID is one whose ID was never set, because the setter
                ' rejects blanks; such lines are left out of the request.
                If item.ItemID > "" Then
                    'Value not Blank so Add to request
                    ItemLine = InvoiceAddRq.ORInvoiceLineAddList.Append.InvoiceLineAdd
                    ItemLine.ItemRef.ListID.SetValue(item.ItemID)
                    ' Subtotal lines send only the item reference and description; other lines
                    ' send the line Total, not the unit price, so Qty 3 at 2.5 goes out as
                    ' Amount 7.5 with Quantity 3.
                    If item.ItemType <> Structures.ProductType.Subtotal Then ItemLine.Amount.SetValue(item.Total)
                    If item.ItemType <> Structures.ProductType.Subtotal Then ItemLine.Quantity.SetValue(item.Qty)
                    ItemLine.Desc.SetValue(item.Description)
                End If
            Next

            Dim Response As QBFC4Lib.IResponse
            Response = QBUtil.GetQBResponse(0)

            ' If there is no response or no detail, the invoice is not marked old and no
            ' display request is sent, yet no error is raised and the session is still closed.
            If Not Response Is Nothing Then
                If Not Response.Detail Is Nothing Then
                    Dim resInvoiceAddRet As QBFC4Lib.IInvoiceRet
                    resInvoiceAddRet = CType(Response.Detail, QBFC4Lib.IInvoiceRet)

                    ' Mark Object as Old Since it is Added
                    MarkOld()

                    If Not resInvoiceAddRet.TxnID Is Nothing Then
                        TxnID = resInvoiceAddRet.TxnID.GetValue
                    End If

                    'Prepare Request
                    QBUtil.BeginNewQBRequest()
                    ' The forced display update is sent only when VersionSupported is 3 or
                    ' higher; on lower versions the method ends after the Add request.
                    If QBUtil.VersionSupported >= 3 Then
                        Try
                            Dim TxnDisplayModRq As QBFC4Lib.ITxnDisplayMod
                            TxnDisplayModRq = QBUtil.msgSetRequest.AppendTxnDisplayModRq()

                            'Set field value for TxnDisplayType
                            ' Available in QB 2004 and higher releases
                            TxnDisplayModRq.TxnDisplayModType.SetValue(QBFC4Lib.ENTxnDisplayModType.tdmtForceUpdateTxn)

                            ' Uses the TxnID returned by the Add request to point this second
                            ' request at the invoice just created.
                            TxnDisplayModRq.TxnID.SetValue(TxnID)

                            ' The second response replaces the first one in Response, and
                            ' nothing further reads it.
                            Response = QBUtil.GetQBResponse(0)
                        Catch ex As Exception
                            ' Rethrown to the outer Catch, which closes the session before
                            ' throwing again.
                            Throw ex
                        End Try
                    End If
                End If
            End If

            ' Closed on the success path here and on the failure path in the Catch below, so
            ' every path that reaches the Try ends the session.
            QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            QBUtil.EndSessionCloseConnection()
            Throw ex
        End Try



    End Sub


#End Region

#Region "MaDLL"
    ''' <summary>
    ''' Receives change events from the line items and the line collection; every event from a
    ''' line ends with RecalculateSubtotal and a Total notification, whatever its name.
    ''' </summary>
    Protected Overrides Sub OnNotification(ByVal Evt As Observer.EventBase)
        ' A Property Was Changed In an Object this one is Registered to
        ' Evt.Value is the new Value of the Property and evt.Name is the Property Changed

        Dim _Evt As ObserverEvent = DirectCast(Evt, ObserverEvent)


        If TypeOf _Evt.Source Is InvoiceItem Then
            Dim invoiceitem As InvoiceItem = CType(_Evt.Source, InvoiceItem)
            'Check if ItemID matches an item from Price List and if its different then add the item.
            If _Evt.Name = "ItemID" And invoiceitem.ItemType <> Structures.ProductType.Subtotal Then

                ' Looks up the customer's own price for the new ItemID; the item type always
                ' comes from the product list, whether or not the customer has an entry.
                Dim invpricelistitem As CustomerProduct = mCustomer.Products.Item(_Evt.Value)
                invoiceitem.ItemType = LookupLists.ProductList(False).Item(_Evt.Value).ProductType
                ' The customer's price is preferred over the product-list price, for example 8
                ' instead of 10, while the description always comes from the product list;
                ' because this Amount equals its source price, the Amount check below finds no
                ' difference for it.
                If Not invpricelistitem Is Nothing Then
                    invoiceitem.Amount = invpricelistitem.Price
                    invoiceitem.Description = LookupLists.ProductList(False).Item(_Evt.Value).Description
                Else
                    invoiceitem.Amount = LookupLists.ProductList(False).Item(_Evt.Value).Price
                    invoiceitem.Description = LookupLists.ProductList(False).Item(_Evt.Value).Description
                End If
            End If

            ' Subtotal lines are skipped, because their Amount is written by
            ' RecalculateSubtotal and not entered as a price.
            If _Evt.Name = "Amount" And invoiceitem.ItemType <> Structures.ProductType.Subtotal Then

                Dim invpricelistitem As CustomerProduct
                If mCustomer.Products.Contains(invoiceitem.ItemID) Then invpricelistitem = mCustomer.Products.Item(invoiceitem.ItemID)

                'Check if PriceList Item is different than Invoice item and if so add the item.

                If (mCustomer.Products.Contains(invoiceitem.ItemID) = False OrElse invpricelistitem.Price = invoiceitem.Amount) AndAlso (mCustomer.Products.Contains(invoiceitem.ItemID) = True OrElse LookupLists.ProductList(False).Item(invoiceitem.ItemID).Price = invoiceitem.Amount) Then GoTo exit_if1
                ' The GoTo above skips to the recalculation when the amount matches the
                ' customer's price for an item on their list, or the product-list price for an
                ' item that is not; with no customer entry and a list price of 10, an amount
                ' of 12 gets here and 10 does not.
                Dim bAdd As Boolean = False
                ' Automatic adds the price without asking, Prompt asks with a modal Yes/No
                ' box, and any other setting leaves bAdd False, so nothing is added.
                Select Case Configuration.PricingDetection
                    Case Configuration.DetectionOption.Automatic
                        bAdd = True
                    Case Configuration.DetectionOption.Prompt
                        If MsgBox("Do you want to add this price to the customer price list?", MsgBoxStyle.YesNo, "QB Customer Price List") = MsgBoxResult.Yes Then
                            bAdd = True
                        End If
                End Select
                If bAdd Then

                    ' An existing customer entry gets its price updated in place; otherwise a
                    ' new entry is made with this amount and the invoice's TxnDate as its
                    ' last-purchased date.
                    If mCustomer.Products.Contains(invoiceitem.ItemID) = True Then
                        If invpricelistitem.Price <> invoiceitem.Amount Then invpricelistitem.Price = invoiceitem.Amount
                    Else
                        invpricelistitem = CustomerProduct.NewCustomerProduct()
                        invpricelistitem.ProductID = invoiceitem.ItemID
                        invpricelistitem.Price = invoiceitem.Amount
                        invpricelistitem.SetLastPurchased(Me.TxnDate.ToShortDateString)
                        mCustomer.Products.DoAdd(invpricelistitem)
                    End If
                End If
            End If
exit_if1:
            ' Runs after any price change above, so the subtotals see the line's final Amount
            ' before the new Total is announced.
            RecalculateSubtotal(invoiceitem)
            NotifyEvent("Total", Total)
        End If

        ' A collection event does not say which line was added or removed, so every subtotal
        ' is rebuilt by passing Nothing.
        If TypeOf _Evt.Source Is InvoiceItems Then
            RecalculateSubtotal(Nothing)
            NotifyEvent("Total", Total)
        End If

    End Sub

#Region "Subtotal item manipulation"

    ''' <summary>
    ''' Keeps each Subtotal line's Amount equal to the sum of line Totals since the previous
    ''' Subtotal or the start of the list; Payment and Discount lines count here, as in
    ''' Total. Passing Nothing rebuilds every subtotal, passing a subtotal recomputes only that
    ''' one, and passing any other line updates only the first subtotal after it.
    ''' </summary>
    Private Sub RecalculateSubtotal(ByVal invoiceitem As InvoiceItem)
        Dim iItemIndex As Integer
        Dim iFirstItemIndex As Integer
        Dim item As InvoiceItem
        Dim runningtotal As Double = 0

        'This block assumes that the first item in the list is a subtotal
        'and always works correctly in that case.
        If Not invoiceitem Is Nothing Then
            iFirstItemIndex = mLineItems.IndexOf(invoiceitem)
        End If

        If invoiceitem Is Nothing Then
            'We apparently just added an element and we need to see
            'whether or not it needs to be added to a subtotal.
            'We don't know which element was added though, so we just
            'have to cycle through to find it and figure out what to do.
            For iItemIndex = 0 To mLineItems.Count - 1
                item = mLineItems.Item(iItemIndex)
                If item.ItemType = Structures.ProductType.Subtotal Then
                    item.Amount = runningtotal
                    runningtotal = 0
                Else
                    runningtotal += item.Total
                End If
            Next

        ElseIf invoiceitem.ItemType = Structures.ProductType.Subtotal Then
            'We recalculate if its a subtotal
            For iItemIndex = 0 To iFirstItemIndex - 1
                item = mLineItems.Item(iItemIndex)
                If item.ItemType = Structures.ProductType.Subtotal Then
                    runningtotal = 0
                Else
                    runningtotal += item.Total
                End If
            Next

            invoiceitem.Amount = runningtotal
            ' The description is also refreshed from the product list, so a subtotal line
            ' always shows the product's text.
            invoiceitem.Description = LookupLists.ProductList(False).Item(invoiceitem.ItemID).Description
        Else
            For iItemIndex = 0 To mLineItems.Count - 1
                item = mLineItems.Item(iItemIndex)
                ' Resets at subtotals before the changed line, then adds up its section,
                ' including the changed line and any lines after it, and writes the first
                ' subtotal that follows; with 10 (changed), 3 and then S1, S1 becomes 13, and
                ' if no subtotal follows, nothing is written.
                If item.ItemType = Structures.ProductType.Subtotal And iItemIndex < iFirstItemIndex Then
                    runningtotal = 0
                ElseIf item.ItemType = Structures.ProductType.Subtotal And iItemIndex > iFirstItemIndex Then
                    item.Amount = runningtotal
                    Exit For
                Else
                    runningtotal += item.Total
                End If
            Next
        End If

    End Sub

#End Region

#End Region

#End Region



End Class
