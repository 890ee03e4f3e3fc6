Imports Observer
Imports QBFC4Lib
Imports CSLA

#Region " Sales Receipt "

''' <summary>
''' Sales receipt that holds a customer's billing and shipping details and an observed list of line
''' items. Line-item changes come back through OnNotification, which fills in prices, may update the
''' customer's price list, and keeps subtotal lines and Total current. Update posts the receipt to
''' QuickBooks.
''' </summary>
<Serializable()> _
Public Class SalesReceipt
    Inherits CSLA.ActiveBusinessBase


#Region " Business Methods "
    ''' <summary>
    ''' Adds the Total of every line except subtotal lines, so subtotal amounts are not counted
    ''' twice. Example: lines of 10 and 5, a subtotal of 15 and a discount of -2 give 13, because
    ''' only the subtotal is skipped.
    ''' </summary>
    Public ReadOnly Property Total() As Double
        Get
            Dim ReceiptTotal As Double
            Dim LineItem As SalesReceiptItem
            For Each LineItem In mLineItems
                If LineItem.ItemType <> Structures.ProductType.Subtotal Then
                    ReceiptTotal += LineItem.Total
                End If
            Next
            Return ReceiptTotal
        End Get
    End Property

    ''' <summary>
    ''' Each setter below returns early when the value is unchanged, so PropertyChange is raised
    ''' only on a real change.
    ''' </summary>
    Private mTemplate As String = ""
    Public Property Template() As String
        Get
            Return mTemplate
        End Get
        Set(ByVal Value As String)
            If mTemplate = Value Then Exit Property
            mTemplate = Value
            PropertyChange("Template", mTemplate)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to the moment the receipt object is created; Update sends it as the transaction
    ''' date.
    ''' </summary>
    Private mTxnDate As DateTime = Now
    Public Property TxnDate() As DateTime
        Get
            Return mTxnDate
        End Get
        Set(ByVal Value As DateTime)
            If mTxnDate = Value Then Exit Property
            mTxnDate = Value
            PropertyChange("TxnDate", mTxnDate)
        End Set
    End Property
    Private mRefNumber As String = ""
    Public Property RefNumber() As String
        Get
            Return mRefNumber
        End Get
        Set(ByVal Value As String)
            If mRefNumber = Value Then Exit Property
            mRefNumber = Value
            PropertyChange("RefNumber", mRefNumber)
        End Set
    End Property
    Private mBAddress1 As String = ""
    Public Property BAddress1() As String
        Get
            Return mBAddress1
        End Get
        Set(ByVal Value As String)
            If mBAddress1 = Value Then Exit Property
            mBAddress1 = Value
            PropertyChange("BAddress1", mBAddress1)
        End Set
    End Property
    Private mBAddress2 As String = ""
    Public Property BAddress2() As String
        Get
            Return mBAddress2
        End Get
        Set(ByVal Value As String)
            If mBAddress2 = Value Then Exit Property
            mBAddress2 = Value
            PropertyChange("BAddress2", mBAddress2)
        End Set
    End Property
    Private mBAddress3 As String = ""
    Public Property BAddress3() As String
        Get
            Return mBAddress3
        End Get
        Set(ByVal Value As String)
            If mBAddress3 = Value Then Exit Property
            mBAddress3 = Value
            PropertyChange("BAddress3", mBAddress3)
        End Set
    End Property
    Private mBAddress4 As String = ""
    Public Property BAddress4() As String
        Get
            Return mBAddress4
        End Get
        Set(ByVal Value As String)
            If mBAddress4 = Value Then Exit Property
            mBAddress4 = Value
            PropertyChange("BAddress4", mBAddress4)
        End Set
    End Property
    Private mBCity As String = ""
    Public Property BCity() As String
        Get
            Return mBCity
        End Get
        Set(ByVal Value As String)
            If mBCity = Value Then Exit Property
            mBCity = Value
            PropertyChange("BCity", mBCity)
        End Set
    End Property
    Private mBState As String = ""
    Public Property BState() As String
        Get
            Return mBState
        End Get
        Set(ByVal Value As String)
            If mBState = Value Then Exit Property
            mBState = Value
            PropertyChange("BState", mBState)
        End Set
    End Property
    Private mBPostalCode As String = ""
    Public Property BPostalCode() As String
        Get
            Return mBPostalCode
        End Get
        Set(ByVal Value As String)
            If mBPostalCode = Value Then Exit Property
            mBPostalCode = Value
            PropertyChange("BPostalCode", mBPostalCode)
        End Set
    End Property
    Private mBCountry As String = ""
    Public Property BCountry() As String
        Get
            Return mBCountry
        End Get
        Set(ByVal Value As String)
            If mBCountry = Value Then Exit Property
            mBCountry = Value
            PropertyChange("BCountry", mBCountry)
        End Set
    End Property
    Private mSAddress1 As String = ""
    Public Property SAddress1() As String
        Get
            Return mSAddress1
        End Get
        Set(ByVal Value As String)
            If mSAddress1 = Value Then Exit Property
            mSAddress1 = Value
            PropertyChange("SAddress1", mSAddress1)
        End Set
    End Property
    Private mSAddress2 As String = ""
    Public Property SAddress2() As String
        Get
            Return mSAddress2
        End Get
        Set(ByVal Value As String)
            If mSAddress2 = Value Then Exit Property
            mSAddress2 = Value
            PropertyChange("SAddress2", mSAddress2)
        End Set
    End Property
    Private mSAddress3 As String = ""
    Public Property SAddress3() As String
        Get
            Return mSAddress3
        End Get
        Set(ByVal Value As String)
            If mSAddress3 = Value Then Exit Property
            mSAddress3 = Value
            PropertyChange("SAddress3", mSAddress3)
        End Set
    End Property
    Private mSAddress4 As String = ""
    Public Property SAddress4() As String
        Get
            Return mSAddress4
        End Get
        Set(ByVal Value As String)
            If mSAddress4 = Value Then Exit Property
            mSAddress4 = Value
            PropertyChange("SAddress4", mSAddress4)
        End Set
    End Property
    Private mSCity As String = ""
    Public Property SCity() As String
        Get
            Return mSCity
        End Get
        Set(ByVal Value As String)
            If mSCity = Value Then Exit Property
            mSCity = Value
            PropertyChange("SCity", mSCity)
        End Set
    End Property
    Private mSState As String = ""
    Public Property SState() As String
        Get
            Return mSState
        End Get
        Set(ByVal Value As String)
            If mSState = Value Then Exit Property
            mSState = Value
            PropertyChange("SState", mSState)
        End Set
    End Property
    Private mSPostalCode As String = ""
    Public Property SPostalCode() As String
        Get
            Return mSPostalCode
        End Get
        Set(ByVal Value As String)
            If mSPostalCode = Value Then Exit Property
            mSPostalCode = Value
            PropertyChange("SPostalCode", mSPostalCode)
        End Set
    End Property
    Private mSCountry As String = ""
    Public Property SCountry() As String
        Get
            Return mSCountry
        End Get
        Set(ByVal Value As String)
            If mSCountry = Value Then Exit Property
            mSCountry = Value
            PropertyChange("SCountry", mSCountry)
        End Set
    End Property
    Private mSalesRepRef As String = ""
    Public Property SalesRepRef() As String
        Get
            Return mSalesRepRef
        End Get
        Set(ByVal Value As String)
            If mSalesRepRef = Value Then Exit Property
            mSalesRepRef = Value
            PropertyChange("SalesRepRef", mSalesRepRef)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to creation time, so Update sends a ship date unless this is set to
    ''' DateTime.MinValue, which is what Nothing means for a date.
    ''' </summary>
    Private mShipDate As DateTime = Now
    Public Property ShipDate() As DateTime
        Get
            Return mShipDate
        End Get
        Set(ByVal Value As DateTime)
            If mShipDate = Value Then Exit Property
            mShipDate = Value
            PropertyChange("ShipDate", mShipDate)
        End Set
    End Property
    Private mShipMethodRef As String = ""
    Public Property ShipMethodRef() As String
        Get
            Return mShipMethodRef
        End Get
        Set(ByVal Value As String)
            If mShipMethodRef = Value Then Exit Property
            mShipMethodRef = Value
            PropertyChange("ShipMethodRef", mShipMethodRef)
        End Set
    End Property
    Private mCheckNumber As String = ""
    Public Property CheckNumber() As String
        Get
            Return mCheckNumber
        End Get
        Set(ByVal Value As String)
            If mCheckNumber = Value Then Exit Property
            mCheckNumber = Value
            PropertyChange("CheckNumber", Value)
        End Set
    End Property
    ''' <summary>
    ''' Holds a list ID that Update sends as the payment method reference only when it is not empty;
    ''' its change event uses the name PaymentMethod rather than the field's name.
    ''' </summary>
    Private mPaymentMethodRef As String = ""
    Public Property PaymentMethod() As String
        Get
            Return mPaymentMethodRef
        End Get
        Set(ByVal Value As String)
            If mPaymentMethodRef = Value Then Exit Property
            mPaymentMethodRef = Value
            PropertyChange("PaymentMethod", Value)
        End Set
    End Property
    ''' <summary>
    ''' Holds a list ID that Update sends as the deposit account reference only when it is not
    ''' empty.
    ''' </summary>
    Private mDepositToAccountRef As String = ""
    Public Property DepositToAccount() As String
        Get
            Return mDepositToAccountRef
        End Get
        Set(ByVal Value As String)
            If mDepositToAccountRef = Value Then Exit Property
            mDepositToAccountRef = Value
            PropertyChange("DepositToAccount", Value)
        End Set
    End Property
    Private mFOB As String = ""
    Public Property FOB() As String
        Get
            Return mFOB
        End Get
        Set(ByVal Value As String)
            If mFOB = Value Then Exit Property
            mFOB = Value
            PropertyChange("FOB", Value)
        End Set
    End Property

    Private mDataExt As New ArrayList

    ''' <summary>
    ''' Left out of CSLA undo snapshots; holds the customer price list that OnNotification reads and
    ''' updates.
    ''' </summary>
    <NotUndoable()> _
    Private mCustomer As Customer

    ''' <summary>
    ''' Line items whose events OnNotification handles, either from the collection as a whole or
    ''' from a single item.
    ''' </summary>
    <AutoDispose(), AutoObserve()> _
    Private mLineItems As SalesReceiptItems = SalesReceiptItems.NewSalesReceiptItems

    Public ReadOnly Property LineItems() As SalesReceiptItems
        Get
            Return mLineItems
        End Get
    End Property
#End Region

#Region " Validation "
    ''' <summary>
    ''' A receipt is valid only with at least one line item, and every line must be valid too.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso mLineItems.IsValid AndAlso mLineItems.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' A change to any line item makes the receipt dirty even when no header field changed.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse mLineItems.IsDirty
        End Get
    End Property

#End Region

#Region " ToString "
    ''' <summary>
    ''' Constant text, so every receipt shows the same label whatever its data.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "New SalesReceipt"
    End Function
#End Region

#Region " Equals / GetHashCode "

    ''' <summary>
    ''' Compares by RefNumber when both arguments are receipts; for any other pair the function
    ''' returns the default value False.
    ''' </summary>
    Public Overloads Shared Function Equals( _
                                          ByVal objA As Object, _
                                          ByVal objB As Object) As Boolean
        If TypeOf objA Is SalesReceipt AndAlso TypeOf objB Is SalesReceipt Then
            Return CType(objA, SalesReceipt).Equals(CType(objB, SalesReceipt))
        End If
    End Function

    ''' <summary>
    ''' Arguments that are not receipts fall through to the default value False.
    ''' </summary>
    Public Overrides Function Equals(ByVal SalesReceipt As Object) As Boolean
        If TypeOf SalesReceipt Is SalesReceipt Then
            Return [Equals](CType(SalesReceipt, SalesReceipt))
        End If
    End Function

    ''' <summary>
    ''' Identity rests on RefNumber alone, so two receipts that both have an empty reference number
    ''' are equal.
    ''' </summary>
    Public Overloads Function Equals( _
                                      ByVal SalesReceipt As SalesReceipt) As Boolean
        Return mRefNumber.Equals(SalesReceipt.RefNumber)
    End Function

    ''' <summary>
    ''' Uses the same RefNumber as Equals so that equal receipts hash alike; changing RefNumber
    ''' changes the hash, so a receipt should not be renumbered while it is held in a hashed
    ''' collection.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return mRefNumber.GetHashCode()
    End Function
#End Region

#Region " Validation "
    ''' <summary>
    ''' No field-specific rules; validity comes from the base class and the line items, as combined
    ''' in IsValid.
    ''' </summary>
    Protected Overrides Sub OnCheckSpecialRules( _
                                                ByVal PropertyName As String)
    End Sub

    Protected Overrides Sub OnCheckRules( _
                                         Optional ByVal RuleName As String = "")
    End Sub

    Protected Overrides Sub AddBusinessRules()
    End Sub
#End Region

#Region " Factory "

    ''' <summary>
    ''' Creates a receipt with no customer and no copied addresses.
    ''' </summary>
    Public Shared Function NewSalesReceipt() As SalesReceipt
        Return New SalesReceipt
    End Function

    ''' <summary>
    ''' Creates a receipt pre-filled from the customer's addresses and linked to that customer's
    ''' price list.
    ''' </summary>
    Public Shared Function NewSalesReceipt(ByVal Customer As Customer) As SalesReceipt
        Return New SalesReceipt(Customer)
    End Function

    ''' <summary>
    ''' Marks the object as a child held by a parent and as already existing rather than new.
    ''' </summary>
    Private Sub New()
        MarkAsChild()
        MarkOld()
    End Sub

    ''' <summary>
    ''' Copies the customer's billing and shipping addresses once. Later edits to the customer do
    ''' not reach this receipt, and edits made here do not reach the customer.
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
        ' Replaces the list created by the field initializer with a fresh, empty one.
        mLineItems = SalesReceiptItems.NewSalesReceiptItems
        MarkAsChild()
        MarkOld()
        RegisterToObjects()

    End Sub

#End Region

#Region " Datasource support "


    ''' <summary>
    ''' Posts the receipt as one add request. If the reported version allows it, a second request
    ''' then asks QuickBooks to display the new transaction. A failure while building or sending the
    ''' add request closes the session and rethrows; a failure in the display step only shows a
    ''' message box.
    ''' </summary>
    Public Sub Update(ByVal Customer As Customer)
        ' Opens the connection and session before the first request; both exit paths below end
        ' with EndSessionCloseConnection.
        QBUtil.OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        QBUtil.BeginNewQBRequest()
        Dim ReceiptID As String
        Try
            Dim salesReceiptAdd As ISalesReceiptAdd
            salesReceiptAdd = QBUtil.msgSetRequest.AppendSalesReceiptAddRq()
            ' Uses the ID of the Customer argument, not of the customer the receipt was built
            ' from.
            salesReceiptAdd.CustomerRef.ListID.SetValue(Customer.ID())
            ' Converts the date to text and parses it back, which uses the current culture and
            ' drops fractions of a second.
            salesReceiptAdd.TxnDate.SetValue( _
            CType(mTxnDate.ToString, Date))
            ' Optional references are set only when they are not empty, which leaves those
            ' elements out of the request; the address fields below are always set, even when
            ' empty, except the fourth lines, which are sent only when filled.
            If mRefNumber <> "" Then _
                salesReceiptAdd.RefNumber.SetValue(mRefNumber)
            salesReceiptAdd.BillAddress.Addr1.SetValue(BAddress1)
            salesReceiptAdd.BillAddress.Addr2.SetValue(BAddress2)
            salesReceiptAdd.BillAddress.Addr3.SetValue(BAddress3)
            If BAddress4 <> "" Then salesReceiptAdd.BillAddress.Addr4.SetValue(BAddress4)
            salesReceiptAdd.BillAddress.City.SetValue(BCity)
            salesReceiptAdd.BillAddress.State.SetValue(BState)
            salesReceiptAdd.BillAddress.PostalCode.SetValue(BPostalCode)
            salesReceiptAdd.BillAddress.Country.SetValue(BCountry)
            salesReceiptAdd.ShipAddress.Addr1.SetValue(SAddress1)
            salesReceiptAdd.ShipAddress.Addr2.SetValue(SAddress2)
            salesReceiptAdd.ShipAddress.Addr3.SetValue(SAddress3)
            If SAddress4 <> "" Then salesReceiptAdd.ShipAddress.Addr4.SetValue(SAddress4)
            salesReceiptAdd.ShipAddress.City.SetValue(SCity)
            salesReceiptAdd.ShipAddress.State.SetValue(SState)
            salesReceiptAdd.ShipAddress.PostalCode.SetValue(SPostalCode)
            salesReceiptAdd.ShipAddress.Country.SetValue(SCountry)
            salesReceiptAdd.CheckNumber.SetValue(mCheckNumber)
            salesReceiptAdd.FOB.SetValue(mFOB)
            If mPaymentMethodRef <> "" Then _
                salesReceiptAdd.PaymentMethodRef.ListID.SetValue(mPaymentMethodRef)
            If mDepositToAccountRef <> "" Then _
                salesReceiptAdd.DepositToAccountRef.ListID.SetValue(mDepositToAccountRef)
            If mSalesRepRef <> "" Then _
                salesReceiptAdd.SalesRepRef.ListID.SetValue(mSalesRepRef)
            ' A DateTime compared with Nothing is compared with DateTime.MinValue, so the
            ' creation-time default is always sent.
            If ShipDate <> Nothing Then _
                salesReceiptAdd.ShipDate.SetValue(ShipDate)
            If mShipMethodRef <> "" Then _
                salesReceiptAdd.ShipMethodRef.ListID.SetValue(mShipMethodRef)

            Dim VItem As SalesReceiptItem
            For Each VItem In mLineItems
                ' Skips lines with an empty item ID; only lines that name an item become receipt
                ' lines.
                If VItem.ItemID > "" Then

                    Dim SalesReceiptLineAdd As ISalesReceiptLineAdd
                    SalesReceiptLineAdd = salesReceiptAdd. _
                        ORSalesReceiptLineAddList.Append.SalesReceiptLineAdd
                    SalesReceiptLineAdd.ItemRef.ListID.SetValue(VItem.ItemID)
                    ' Subtotal lines send only the item reference and description, with no amount
                    ' or quantity.
                    If VItem.ItemType <> Structures.ProductType.Subtotal Then
                        SalesReceiptLineAdd.Amount.SetValue(VItem.Total)
                    End If
                    If VItem.ItemType <> Structures.ProductType.Subtotal Then
                        SalesReceiptLineAdd.Quantity.SetValue(VItem.Qty)
                    End If
                    SalesReceiptLineAdd.Desc.SetValue(VItem.Description)
                End If
            Next
            Dim response As IResponse
            ' Reads the first response in the request set; Detail holds the added receipt when the
            ' add succeeded.
            response = QBUtil.GetQBResponse(0)
            If Not response Is Nothing AndAlso _
                Not response.Detail Is Nothing Then
                Dim SalesReceipt As ISalesReceiptRet = CType( _
                response.Detail, ISalesReceiptRet)
                ' Marks the receipt as saved once QuickBooks returns the added receipt.
                MarkOld()
                If Not SalesReceipt.TxnID Is Nothing Then _
                    ReceiptID = SalesReceipt.TxnID.GetValue()

                ' Starts a new request set so the display request is not sent again with the add
                ' request already processed.
                QBUtil.BeginNewQBRequest()
                ' The display request is built only when the reported version is 3.0 or higher;
                ' with older versions this step is skipped.
                If QBUtil.VersionSupported() >= 3.0 Then
                    Try
                        ' Build the request XML
                        Dim request As ITxnDisplayMod
                        request = QBUtil.msgSetRequest.AppendTxnDisplayModRq()
                        request.TxnDisplayModType.SetValue( _
                        ENTxnDisplayModType.tdtSalesReceipt)
                        request.TxnID.SetValue(ReceiptID)

                        response = QBUtil.GetQBResponse(0)
                    Catch displayError As Exception
                        MsgBox(displayError.Message)
                    End Try
                End If
            End If
            QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            QBUtil.EndSessionCloseConnection()
            Throw ex
        End Try

    End Sub
#End Region

#Region " PricingOnTheFly Support "
    ''' <summary>
    ''' With Nothing, rewrites every subtotal line; with a changed item, rewrites only the subtotal
    ''' that item affects. A subtotal covers the non-subtotal lines after the previous subtotal, or
    ''' from the top of the list. Example: lines A=10, B=5, S1, C=3, S2 give S1=15 and S2=3.
    ''' </summary>
    Private Sub RecalculateSubtotal(ByVal changedItem As SalesReceiptItem)
        'Adjust subtotals
        Dim counter, impact As Integer
        Dim subtotal As Double = 0
        Dim it As SalesReceiptItem
        ' Position of the changed item, used to split the lines before it from those after it.
        If Not changedItem Is Nothing Then impact = mLineItems.IndexOf(changedItem)

        If changedItem Is Nothing Then
            For counter = 0 To mLineItems.Count - 1
                it = mLineItems(counter)
                If it.ItemType = Structures.ProductType.Subtotal Then 'Has a sub total
                    it.Amount = subtotal
                    subtotal = 0
                Else 'Not a subtotal
                    subtotal += it.Total
                End If
            Next
        Else 'Recalculate subtotals with new
            ' A changed subtotal line gets the sum of the lines between the previous subtotal and
            ' itself. Example: in A=10, S1, B=4, C=6, S2, a change to S2 sums B and C and gives
            ' 10.
            If changedItem.ItemType = Structures.ProductType.Subtotal Then
                'Modifications over this line
                For counter = 0 To impact - 1
                    it = mLineItems(counter)
                    If it.ItemType = Structures.ProductType.Subtotal Then 'Has sub total
                        subtotal = 0
                    Else 'Not a subtotal
                        subtotal += it.Total
                    End If
                Next

                changedItem.Amount = subtotal  'Injection 
                ' Refreshes the subtotal's description from the product list entry for its item
                ' ID.
                changedItem.Description = LookupLists.ProductList(False)(changedItem.ItemID).Description
            Else
                ' For an ordinary line, sums from the start and restarts at each subtotal above
                ' the changed line. It writes the sum into the first subtotal below the changed
                ' line and stops, so later subtotals are untouched, and nothing is written when no
                ' subtotal follows. Example: in A=10, S1, B=4 (changed), C=6, S2, S1 resets the
                ' sum, B and C add up to 10, and S2 gets 10.
                For counter = 0 To mLineItems.Count - 1
                    it = mLineItems(counter)
                    If it.ItemType = Structures.ProductType.Subtotal _
                    And counter < impact Then 'Has a subtotal
                        subtotal = 0
                    ElseIf it.ItemType = Structures.ProductType.Subtotal _
                    And counter > impact Then 'Has subtotal
                        it.Amount = subtotal
                        Exit For
                    Else 'Not a subtotal
                        subtotal += it.Total
                    End If
                Next

            End If
        End If

    End Sub

    'Pricing on the fly

    Protected Overrides Sub OnNotification(ByVal Evt As EventBase)
        ' Events from a single line item drive the pricing logic; events from the whole
        ' collection, such as lines being added or removed, trigger a full subtotal recalculation.
        Dim e As ObserverEvent = Evt
        If TypeOf e.Source Is SalesReceiptItem Then
            Dim receiptItem As SalesReceiptItem = e.Source
            ' When a non-subtotal line gets a new item ID, its type is taken from the product list
            ' and its price from the customer's own price if there is one, otherwise from the list
            ' price. The subtotal check uses the type held before it is replaced. Because the
            ' filled-in price equals the customer or list price, the Amount check below finds no
            ' difference for it.
            If e.Name = "ItemID" And Not receiptItem.ItemType = Structures.ProductType.Subtotal Then
                'Autofill description and price
                Dim product As CustomerProduct = mCustomer.Products(e.Value)
                receiptItem.ItemType = LookupLists.ProductList(False)(e.Value).ProductType
                If Not product Is Nothing Then
                    receiptItem.Amount = product.Price
                    receiptItem.Description = CStr(LookupLists.ProductList(False)(e.Value).Description)
                Else
                    receiptItem.Amount = CDbl(LookupLists.ProductList(False)(e.Value).Price)
                    receiptItem.Description = CStr(LookupLists.ProductList(False)(e.Value).Description)
                End If
            End If
            ' An edited amount is compared with the customer's last price when the customer has
            ' one, otherwise with the list price; a difference may be saved to the customer's
            ' price list.
            If e.Name = "Amount" And Not receiptItem.ItemType = Structures.ProductType.Subtotal Then
                'Pricing on the fly
                Dim prcLast As CustomerProduct
                Dim addnewItem As Boolean
                If mCustomer.Products.Contains(receiptItem.ItemID) Then prcLast = mCustomer.Products.Item(receiptItem.ItemID) 'Get last customer price
                'Price differs from the customer's price, or the item is new to the customer and differs from the list price
                If (mCustomer.Products.Contains(receiptItem.ItemID) AndAlso prcLast.Price <> receiptItem.Amount) _
                OrElse (Not mCustomer.Products.Contains(receiptItem.ItemID) _
                AndAlso Not LookupLists.ProductList(False).Item(receiptItem.ItemID).Price = receiptItem.Amount) Then
                    ' Stays False for any detection option other than Automatic, and under Prompt
                    ' unless the user answers Yes, so the price list is then left alone.
                    addnewItem = False

                    'User config to determine to add or to prompt
                    Select Case Configuration.PricingDetection

                        Case Configuration.DetectionOption.Automatic
                            addnewItem = True

                        Case Configuration.DetectionOption.Prompt
                            If MsgBox("Do you want to add this price to the customer price list?", MsgBoxStyle.YesNo, "QB Customer Price List") = MsgBoxResult.Yes Then
                                addnewItem = True
                            End If

                    End Select

                    ' An existing entry gets the new price; otherwise a new entry is created with
                    ' this price and the receipt date as the last purchase date.
                    If addnewItem Then
                        'Add or modify customer's products
                        If mCustomer.Products.Contains(receiptItem.ItemID) Then
                            If prcLast.Price <> receiptItem.Amount Then prcLast.Price = receiptItem.Amount
                        Else
                            prcLast = CustomerProduct.NewCustomerProduct
                            prcLast.ProductID = receiptItem.ItemID
                            prcLast.Price = CDbl(receiptItem.Amount)
                            ' The ToShortDateString round trip strips the time of day from the
                            ' receipt date.
                            prcLast.SetLastPurchased(CDate(TxnDate.ToShortDateString))
                            mCustomer.Products.DoAdd(prcLast)
                        End If
                    End If
                End If
            End If
            ' Runs for every event from a line item, not only for item or amount changes, so
            ' subtotals and the Total event follow any edit.
            RecalculateSubtotal(receiptItem)
            NotifyEvent("Total", Me.Total)
        End If

        ' Changes at collection level can move lines between subtotals, so every subtotal is
        ' recalculated.
        If TypeOf e.Source Is SalesReceiptItems Then
            RecalculateSubtotal(Nothing)
            NotifyEvent("Total", Me.Total)
        End If

    End Sub

#End Region

End Class

#End Region

#Region " Sales Order Items "

''' <summary>
''' Collection of SalesOrderItem that lets data binding add, edit, remove and sort rows, and passes
''' its observer events on.
''' </summary>
<Serializable()> _
Public Class SalesOrderItems
    Inherits CSLA.ActiveBusinessCollectionBase


#Region " Business Methods "
    Private mCustomer As Customer
    Private mTotal As Double = 0
    ''' <summary>
    ''' Zero-based position in the list.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As SalesOrderItem
        Get
            Return CType(List(Index), SalesOrderItem)
        End Get
    End Property
    Private Sub DoAdd(ByVal SalesOrderItem As SalesOrderItem)
        List.Add(SalesOrderItem)
    End Sub
    ''' <summary>
    ''' Passes the number of rows added so far, live or removed, so the first row gets 0, the next
    ''' gets 1, and a row added after a removal never repeats a number still in use.
    ''' </summary>
    Protected Overrides Function OnAddNew() As Object
        Dim SalesOrderItem As SalesOrderItem = _
            SalesOrderItem.NewSalesOrderItem(Count + deletedList.Count)
        DoAdd(SalesOrderItem)
        Return SalesOrderItem
    End Function
    Public Sub Remove(ByVal SalesOrderItem As SalesOrderItem)
        List.Remove(SalesOrderItem)
    End Sub
    ''' <summary>
    ''' Matches using each item's Equals, not by reference, so an equal but separate object counts
    ''' as present.
    ''' </summary>
    Public Function Contains(ByVal SalesOrderItem As SalesOrderItem) As Boolean
        For Each c As SalesOrderItem In List
            If c.Equals(SalesOrderItem) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Searches the items removed from the list, which CSLA keeps in deletedList.
    ''' </summary>
    Public Function ContainsDeleted(ByVal SalesOrderItem As SalesOrderItem) As Boolean
        For Each c As SalesOrderItem In deletedList
            If c.Equals(SalesOrderItem) Then Return True
        Next
        Return False
    End Function
    Public Function IndexOf(ByVal SalesOrderItem As SalesOrderItem) As Integer
        Return List.IndexOf(SalesOrderItem)
    End Function

#End Region

#Region " ToString "
    Public Overloads Overrides Function ToString() As String
        Return "SalesOrder Items"
    End Function
#End Region

#Region " Factory Methods "
    Friend Shared Function NewSalesOrderItems() As SalesOrderItems
        Return New SalesOrderItems
    End Function
    ''' <summary>
    ''' These flags let a bound grid add, edit, remove and sort rows.
    ''' </summary>
    Private Sub New()
        AllowSort = True
        AllowNew = True
        AllowEdit = True
        AllowRemove = True

        MarkAsChild() 'As a child object, most of CSLA is disabled 
        RegisterToObjects()
    End Sub
#End Region

#Region " Observer Support "

    ''' <summary>
    ''' Passes each event on unchanged to this collection's observers, so the event keeps its
    ''' original source.
    ''' </summary>
    Protected Overrides Sub OnNotification(ByVal Evt As EventBase)
        NotifyObservers(Evt)
    End Sub


#End Region

End Class

#End Region

#Region " Sales Order "

''' <summary>
''' Sales order built like Invoice: header fields copied from the customer, an observed list of
''' SalesOrderItems whose changes OnNotification prices and totals, and Update, which posts the
''' order to QuickBooks as one SalesOrderAdd request.
''' </summary>
<Serializable()> _
Public Class SalesOrder
    Inherits CSLA.ActiveBusinessBase

    Private mTxnDate As Date = Now
    Private mRefNumber As String = ""
    Private mBAddress1 As String = ""
    Private mBAddress2 As String = ""
    Private mBAddress3 As String = ""
    Private mBCity As String = ""
    Private mBState As String = ""
    Private mBPostalCode As String = ""
    Private mBCountry As String = ""
    Private mSAddress1 As String = ""
    Private mSAddress2 As String = ""
    Private mSAddress3 As String = ""
    Private mSCity As String = ""
    Private mSState As String = ""
    Private mSPostalCode As String = ""
    Private mSCountry As String = ""
    Private mTermsRef As String = ""
    Private mSalesRepRef As String = ""
    Private mShipDate As Date = Now
    Private mShipMethodRef As String = ""
    Private mPO As String = ""
    <NotUndoable()> Private mCustomer As Customer
    <AutoObserve(), AutoDispose()> _
    Private mLineItems As SalesOrderItems = SalesOrderItems.NewSalesOrderItems

#Region " Business Methods "

    ''' <summary>
    ''' Sum of the line Totals, leaving out subtotal lines as Invoice does.
    ''' </summary>
    Public ReadOnly Property Total() As Double
        Get
            Dim dTotal As Double
            For Each item As SalesOrderItem In mLineItems
                If item.ItemType <> Structures.ProductType.Subtotal Then
                    dTotal += item.Total
                End If
            Next
            Return dTotal
        End Get
    End Property

    ''' <summary>
    ''' Every setter stores the value and raises PropertyChange only when it differs.
    ''' </summary>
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
    ''' TermsRef, SalesRepRef and ShipMethodRef hold ListIDs; Update sends each only when set.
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
    Public ReadOnly Property LineItems() As SalesOrderItems
        Get
            Return mLineItems
        End Get
    End Property
#End Region

#Region " Validation "
    ''' <summary>
    ''' An order needs at least one line, and every line must be valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso mLineItems.IsValid AndAlso mLineItems.Count > 0
        End Get
    End Property
    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse mLineItems.IsDirty
        End Get
    End Property
#End Region

#Region " Factory "
    ''' <summary>
    ''' An order with no customer, used for an empty grid.
    ''' </summary>
    Public Shared Function NewSalesOrder() As SalesOrder
        Return New SalesOrder
    End Function
    Public Shared Function NewSalesOrder(ByVal Customer As Customer) As SalesOrder
        Return New SalesOrder(Customer)
    End Function
    Private Sub New()
        MarkAsChild()
        MarkOld()
    End Sub
    ''' <summary>
    ''' Copies the customer's addresses into the fields, so no events fire while it is built.
    ''' </summary>
    Private Sub New(ByVal Customer As Customer)
        mCustomer = Customer
        mBAddress1 = Customer.BAddress1
        mBAddress2 = Customer.BAddress2
        mBAddress3 = Customer.BAddress3
        mBCity = Customer.BCity
        mBState = Customer.BState
        mBCountry = Customer.BCountry
        mBPostalCode = Customer.BPostalCode
        mSAddress1 = Customer.SAddress1
        mSAddress2 = Customer.SAddress2
        mSAddress3 = Customer.SAddress3
        mSCity = Customer.SCity
        mSState = Customer.SState
        mSCountry = Customer.SCountry
        mSPostalCode = Customer.SPostalCode
        mLineItems = SalesOrderItems.NewSalesOrderItems
        MarkAsChild()
        MarkOld()
        RegisterToObjects()
    End Sub
#End Region

#Region " Datasource support "
    ''' <summary>
    ''' Posts the order as one SalesOrderAdd request with the same fields and lines as
    ''' Invoice.Update, marks it old when QuickBooks returns it, then asks QuickBooks to show it
    ''' when the version allows. The session is closed on both paths.
    ''' </summary>
    Public Sub Update(ByVal Customer As Customer)
        QBUtil.OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        QBUtil.BeginNewQBRequest()
        Try
            Dim OrderAdd As ISalesOrderAdd = QBUtil.msgSetRequest.AppendSalesOrderAddRq
            OrderAdd.CustomerRef.ListID.SetValue(Customer.ID)
            OrderAdd.TxnDate.SetValue(mTxnDate)
            If mRefNumber <> "" Then OrderAdd.RefNumber.SetValue(mRefNumber)
            OrderAdd.BillAddress.Addr1.SetValue(mBAddress1)
            OrderAdd.BillAddress.Addr2.SetValue(mBAddress2)
            OrderAdd.BillAddress.Addr3.SetValue(mBAddress3)
            OrderAdd.BillAddress.City.SetValue(mBCity)
            OrderAdd.BillAddress.State.SetValue(mBState)
            OrderAdd.BillAddress.PostalCode.SetValue(mBPostalCode)
            OrderAdd.BillAddress.Country.SetValue(mBCountry)
            OrderAdd.ShipAddress.Addr1.SetValue(mSAddress1)
            OrderAdd.ShipAddress.Addr2.SetValue(mSAddress2)
            OrderAdd.ShipAddress.Addr3.SetValue(mSAddress3)
            OrderAdd.ShipAddress.City.SetValue(mSCity)
            OrderAdd.ShipAddress.State.SetValue(mSState)
            OrderAdd.ShipAddress.PostalCode.SetValue(mSPostalCode)
            OrderAdd.ShipAddress.Country.SetValue(mSCountry)
            OrderAdd.PONumber.SetValue(mPO)
            If mTermsRef <> "" Then OrderAdd.TermsRef.ListID.SetValue(mTermsRef)
            If mSalesRepRef <> "" Then OrderAdd.SalesRepRef.ListID.SetValue(mSalesRepRef)
            If mShipDate <> CDate(Nothing) Then OrderAdd.ShipDate.SetValue(mShipDate)
            If mShipMethodRef <> "" Then OrderAdd.ShipMethodRef.ListID.SetValue(mShipMethodRef)

            For Each item As SalesOrderItem In mLineItems
                ' Lines whose ItemID was never set are left out; subtotal lines send no amount
                ' or quantity, other lines send the line Total as Amount.
                If item.ItemID > "" Then
                    Dim ItemLine As ISalesOrderLineAdd = OrderAdd.ORSalesOrderLineAddList.Append.SalesOrderLineAdd
                    ItemLine.ItemRef.ListID.SetValue(item.ItemID)
                    If item.ItemType <> Structures.ProductType.Subtotal Then
                        ItemLine.Amount.SetValue(item.Total)
                        ItemLine.Quantity.SetValue(item.Qty)
                    End If
                    ItemLine.Desc.SetValue(item.Description)
                End If
            Next

            Dim Response As IResponse = QBUtil.GetQBResponse(0)
            If Not Response Is Nothing AndAlso Not Response.Detail Is Nothing Then
                Dim OrderRet As ISalesOrderRet = CType(Response.Detail, ISalesOrderRet)
                MarkOld()
                QBUtil.BeginNewQBRequest()
                If QBUtil.VersionSupported >= 3 AndAlso Not OrderRet.TxnID Is Nothing Then
                    Dim DisplayRq As ITxnDisplayMod = QBUtil.msgSetRequest.AppendTxnDisplayModRq()
                    DisplayRq.TxnDisplayModType.SetValue(ENTxnDisplayModType.tdmtSalesOrder)
                    DisplayRq.TxnID.SetValue(OrderRet.TxnID.GetValue)
                    Response = QBUtil.GetQBResponse(0)
                End If
            End If
            QBUtil.EndSessionCloseConnection()
        Catch ex As Exception
            QBUtil.EndSessionCloseConnection()
            Throw ex
        End Try
    End Sub
#End Region

#Region " PricingOnTheFly Support "
    ''' <summary>
    ''' As in Invoice: a new ItemID fills type, price (customer's, else list) and description; a
    ''' changed Amount may add or update the customer's price per PricingDetection; then the
    ''' subtotals and Total follow.
    ''' </summary>
    Protected Overrides Sub OnNotification(ByVal Evt As EventBase)
        Dim e As ObserverEvent = DirectCast(Evt, ObserverEvent)
        If TypeOf e.Source Is SalesOrderItem Then
            Dim orderItem As SalesOrderItem = CType(e.Source, SalesOrderItem)
            If e.Name = "ItemID" And orderItem.ItemType <> Structures.ProductType.Subtotal Then
                Dim product As CustomerProduct = mCustomer.Products.Item(e.Value)
                orderItem.ItemType = LookupLists.ProductList(False).Item(e.Value).ProductType
                If Not product Is Nothing Then
                    orderItem.Amount = product.Price
                Else
                    orderItem.Amount = LookupLists.ProductList(False).Item(e.Value).Price
                End If
                orderItem.Description = LookupLists.ProductList(False).Item(e.Value).Description
            End If
            If e.Name = "Amount" And orderItem.ItemType <> Structures.ProductType.Subtotal Then
                Dim prcLast As CustomerProduct
                If mCustomer.Products.Contains(orderItem.ItemID) Then prcLast = mCustomer.Products.Item(orderItem.ItemID)
                If (Not prcLast Is Nothing AndAlso prcLast.Price <> orderItem.Amount) _
                OrElse (prcLast Is Nothing AndAlso LookupLists.ProductList(False).Item(orderItem.ItemID).Price <> orderItem.Amount) Then
                    Dim bAdd As Boolean = False
                    Select Case Configuration.PricingDetection
                        Case Configuration.DetectionOption.Automatic
                            bAdd = True
                        Case Configuration.DetectionOption.Prompt
                            If MsgBox("Do you want to add this price to the customer price list?", MsgBoxStyle.YesNo, "QB Customer Price List") = MsgBoxResult.Yes Then
                                bAdd = True
                            End If
                    End Select
                    If bAdd Then
                        If Not prcLast Is Nothing Then
                            prcLast.Price = orderItem.Amount
                        Else
                            prcLast = CustomerProduct.NewCustomerProduct()
                            prcLast.ProductID = orderItem.ItemID
                            prcLast.Price = orderItem.Amount
                            prcLast.SetLastPurchased(CDate(TxnDate.ToShortDateString))
                            mCustomer.Products.DoAdd(prcLast)
                        End If
                    End If
                End If
            End If
            RecalculateSubtotal(orderItem)
            NotifyEvent("Total", Total)
        End If

        ' A collection event does not say which line changed, so every subtotal is rebuilt.
        If TypeOf e.Source Is SalesOrderItems Then
            RecalculateSubtotal(Nothing)
            NotifyEvent("Total", Total)
        End If
    End Sub

    ''' <summary>
    ''' As in Invoice: Nothing rebuilds every subtotal, a subtotal line recomputes itself, any
    ''' other line updates the first subtotal after it.
    ''' </summary>
    Private Sub RecalculateSubtotal(ByVal changedItem As SalesOrderItem)
        Dim counter, impact As Integer
        Dim subtotal As Double = 0
        Dim it As SalesOrderItem
        If Not changedItem Is Nothing Then impact = mLineItems.IndexOf(changedItem)

        If changedItem Is Nothing Then
            For counter = 0 To mLineItems.Count - 1
                it = mLineItems(counter)
                If it.ItemType = Structures.ProductType.Subtotal Then
                    it.Amount = subtotal
                    subtotal = 0
                Else
                    subtotal += it.Total
                End If
            Next
        ElseIf changedItem.ItemType = Structures.ProductType.Subtotal Then
            For counter = 0 To impact - 1
                it = mLineItems(counter)
                If it.ItemType = Structures.ProductType.Subtotal Then
                    subtotal = 0
                Else
                    subtotal += it.Total
                End If
            Next
            changedItem.Amount = subtotal
            changedItem.Description = LookupLists.ProductList(False).Item(changedItem.ItemID).Description
        Else
            For counter = 0 To mLineItems.Count - 1
                it = mLineItems(counter)
                If it.ItemType = Structures.ProductType.Subtotal And counter < impact Then
                    subtotal = 0
                ElseIf it.ItemType = Structures.ProductType.Subtotal And counter > impact Then
                    it.Amount = subtotal
                    Exit For
                Else
                    subtotal += it.Total
                End If
            Next
        End If
    End Sub
#End Region

End Class

#End Region
