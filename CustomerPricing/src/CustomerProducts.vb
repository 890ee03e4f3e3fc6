Imports CSLA.Data
Imports System.Data.SqlClient
Imports System.Data
Imports QBFC4Lib
Imports CSLA


''' <summary>
''' Child collection of CustomerProduct objects owned by one Customer. It is marked as a child in
''' both constructors, so it is loaded through GetCustomerProducts and saved only through the owner
''' calling Update. ResetProductsFromHistory merges prices found in QuickBooks transactions into the
''' same list the indexers and Contains overloads search.
''' </summary>
<Serializable()> _
Public Class CustomerProducts
    Inherits ActiveBusinessCollectionBase

    ''' <summary>
    ''' Owning customer. Its ID is the entity filter for every QuickBooks query in
    ''' ResetProductsFromHistory. NotUndoable keeps this reference out of CSLA's undo snapshots, so
    ''' cancelling an edit never swaps or clears it.
    ''' </summary>
    <NotUndoable()> Private mCustomer As Customer

    ''' <summary>
    ''' Rule for choosing a price when the same product appears on several transaction lines:
    ''' Minimum keeps the lowest price, Maximum the highest, and Latest the line with the most
    ''' recent transaction date.
    ''' </summary>
    Public Enum DuplicateImportOptions
        Minimum
        Maximum
        Latest
    End Enum


    ''' <summary>
    ''' Positional access into the underlying list. An index outside 0 to Count - 1 fails in the
    ''' list itself rather than returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As CustomerProduct
        Get
            Return CType(List.Item(Index), CustomerProduct)
        End Get
    End Property

    ''' <summary>
    ''' Linear search by ProductID. It returns the first match, or Nothing when no child has that
    ''' ID, so callers must check the result before using it.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ProductID As String) As CustomerProduct
        Get
            For Each CP As CustomerProduct In List
                If CP.ProductID = ProductID Then
                    Return CP
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Adds only when Contains reports no equal child. When a match exists, a non-empty ProductID
    ''' raises an exception, while an empty ProductID leaves the list unchanged without raising.
    ''' </summary>
    Public Sub DoAdd(ByVal CP As CustomerProduct)
        If Not Contains(CP) Then
            List.Add(CP)
        ElseIf CP.ProductID <> "" Then
            Throw New Exception("Customer has already this product")
        End If
    End Sub

    ''' <summary>
    ''' Called when a bound grid asks for a new row. The fresh CustomerProduct goes through DoAdd,
    ''' so the duplicate rules apply, and it is returned whether or not DoAdd added it.
    ''' </summary>
    Protected Overrides Function OnAddNew() As Object
        Dim CP As CustomerProduct = CustomerProduct.NewCustomerProduct()
        DoAdd(CP)
        Return CP
    End Function

    ''' <summary>
    ''' Removes by object reference or equality through the underlying list. Nothing happens when
    ''' the object is not present.
    ''' </summary>
    Public Sub Remove(ByVal CP As CustomerProduct)
        List.Remove(CP)
    End Sub

    ''' <summary>
    ''' Removes the first child with this ProductID. Nothing happens when no child has it.
    ''' </summary>
    Public Sub Remove(ByVal ProductID As String)
        Dim CP As CustomerProduct
        For Each CP In List
            If CP.ProductID = ProductID Then
                Remove(CP)
                ' Leaving right after the removal matters, because changing List inside its own
                ' For Each would invalidate the enumerator on the next step.
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Working record for one priced transaction line while the history is gathered, holding the
    ''' item's ListID, the chosen price and the transaction date.
    ''' </summary>
    Public Structure QBTxnProduct
        Public ProductID As String
        Public Price As Double
        Public TxnDate As Date

        ''' <summary>
        ''' Equality looks at ProductID only. Two lines for the same item with different prices or
        ''' dates count as equal, which lets ArrayList.Contains detect repeats and ArrayList.Remove
        ''' find the earlier entry.
        ''' </summary>
        Public Overloads Function Equals( _
             ByVal o As QBTxnProduct) As Boolean

            Return o.ProductID = ProductID
        End Function

        ''' <summary>
        ''' ArrayList.Contains and ArrayList.Remove call this override. Boxed values of any other
        ''' type are never equal.
        ''' </summary>
        Public Overloads Overrides Function Equals( _
            ByVal o As Object) As Boolean

            If TypeOf o Is QBTxnProduct Then
                Return Me.Equals(CType(o, QBTxnProduct))
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Compares only when both arguments are QBTxnProduct. Otherwise no Return runs, so the
        ''' function yields the default False.
        ''' </summary>
        Public Overloads Shared Function Equals( _
            ByVal objA As Object, _
            ByVal ObjB As Object) As Boolean

            If TypeOf objA Is QBTxnProduct _
                And TypeOf ObjB Is QBTxnProduct Then

                Return CType(objA, QBTxnProduct) _
                    .Equals(CType(ObjB, QBTxnProduct))

            End If
        End Function

    End Structure

    ''' <summary>
    ''' Queries invoices, then sales orders (only when the session's version is at least 2.1), then
    ''' sales receipts for the customer. It keeps one entry per catalogued item, settles repeats by
    ''' DuplicateOption, and merges the results into this collection. With Override the imported
    ''' price replaces an existing child, and without it only the last-purchased date is copied.
    ''' Products already in the collection but absent from the history stay untouched. Any failure
    ''' is rethrown with the transaction and line being read, and the QuickBooks session is always
    ''' ended on exit.
    ''' </summary>
    Public Sub ResetProductsFromHistory(ByVal DuplicateOption As DuplicateImportOptions, ByVal [Override] As Boolean)
        Dim dateX As Date
        Dim CurrentObjectType As String
        ' Holds QBTxnProduct values, and at most one per ProductID, because every Add is guarded
        ' by Contains, which compares ProductID only.
        Dim QuickBookCustomerProducts As New ArrayList
        Dim prevQBTxnProduct As QBTxnProduct
        Dim NewQBTxnProduct As QBTxnProduct
        Dim CurrentLineItemIndex As Integer
        Dim QBtransactionName As String
        ' Index into QuickBookCustomerProducts in the duplicate loops. Being Short, it bounds how
        ' many distinct products those loops can walk.
        Dim ctr As Short
        Dim CurrentObjectName As String
        CurrentObjectType = ""
        QBtransactionName = ""
        ' A value of -1 means no line item is being read, so the error message built in the Catch
        ' leaves out the line number.
        CurrentLineItemIndex = -1
        CurrentObjectName = ""
        ' A session is opened only if none is running, but the Finally block ends it in every
        ' case, so a session the caller had open does not survive this call.
        If QBUtil.SessionBegun = False Then
            QBUtil.OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        End If
        ' Starts an empty request set, so the invoice query appended next is the only request and
        ' its reply is response 0.
        QBUtil.BeginNewQBRequest()
        Try
            Dim reqIR As IInvoiceQuery

            ' Set before each query is built, so an exception raised while building or reading
            ' that query is reported under the matching transaction type.
            CurrentObjectType = "Invoice"
            reqIR = QBUtil.msgSetRequest.AppendInvoiceQueryRq
            reqIR.IncludeLineItems.SetValue(True)
            ' ListIDWithChildren selects transactions for the customer and for every entity under
            ' it in the customer hierarchy.
            reqIR.ORInvoiceQuery.InvoiceFilter.EntityFilter.OREntityFilter _
               .ListIDWithChildren.SetValue(mCustomer.ID)

            Dim resp As IResponse
            ' Sends the request set and takes its first response. Nothing skips the whole invoice
            ' section without an error.
            resp = QBUtil.GetQBResponse(0)

            If Not resp Is Nothing Then
                Dim LineItemRetCounter As Integer
                Dim CurrentLineItemRet As IORInvoiceLineRet
                Dim CurrentInvoice As IInvoiceRet
                Dim ResponseItem As Integer

                Dim typeDetail As ENResponseType
                typeDetail = resp.Type.GetValue()
                Dim type As ENObjectType
                type = resp.Detail.Type.GetValue
                ' Detail is cast to an invoice list only after both the response type and the
                ' detail object type confirm invoices. Any other reply is skipped silently.
                If (typeDetail = ENResponseType.rtInvoiceQueryRs) And (type = ENObjectType.otInvoiceRetList) Then

                    Dim CurrentInvoiceList As IInvoiceRetList
                    CurrentInvoiceList = resp.Detail
                    For ResponseItem = 0 To CurrentInvoiceList.Count - 1
                        CurrentInvoice = CurrentInvoiceList.GetAt(ResponseItem)

                        If Not CurrentInvoice Is Nothing Then
                            If Not CurrentInvoice.ORInvoiceLineRetList Is Nothing Then
                                ' The transaction date is read once per invoice and stamped on
                                ' every line, so all lines of one invoice share the same TxnDate
                                ' for the Latest comparison.
                                dateX = QBUtil.GetSafeDate(CurrentInvoice.TxnDate)

                                ' Text such as the date followed by " | RefNmber: 1001" is kept
                                ' only for the error message in the Catch and is overwritten by
                                ' each new transaction.
                                QBtransactionName = dateX.ToString & " | "

                                QBtransactionName &= "RefNmber: " & _
                                    QBUtil.GetSafeString(CurrentInvoice.RefNumber)

                                Dim LineItemRetList As IORInvoiceLineRetList
                                LineItemRetList = CurrentInvoice.ORInvoiceLineRetList
                                For LineItemRetCounter = 0 To LineItemRetList.Count - 1
                                    CurrentLineItemRet = LineItemRetList.GetAt(LineItemRetCounter)
                                    ' A fresh value for each line resets ProductID, Price and
                                    ' TxnDate, so nothing leaks from the previous line.
                                    NewQBTxnProduct = New QBTxnProduct
                                    With NewQBTxnProduct
                                        .TxnDate = dateX
                                        If Not CurrentLineItemRet Is Nothing AndAlso _
                                            Not CurrentLineItemRet.InvoiceLineRet Is Nothing Then
                                            ' Records the line position for error reporting. It is
                                            ' reset at skipItem after each line, whether the line
                                            ' was kept or skipped.
                                            CurrentLineItemIndex = LineItemRetCounter
                                            With CurrentLineItemRet.InvoiceLineRet
                                                If Not .ItemRef Is Nothing Then
                                                    If Not .ORRate Is Nothing Then
                                                        ' Only lines whose item ListID is in the cached
                                                        ' product list are imported. Lines with no item, no
                                                        ' rate, or an uncatalogued item jump to skipItem and
                                                        ' never reach the duplicate handling.
                                                        If LookupLists.ProductList(False).Contains(.ItemRef.ListID.GetValue) Then
                                                            NewQBTxnProduct.ProductID = QBUtil.GetSafeID(CurrentLineItemRet.InvoiceLineRet.ItemRef.ListID)
                                                            ' A fixed rate and a percentage rate both end up in
                                                            ' Price with nothing to tell them apart. Any other
                                                            ' ortype leaves Price at its initial zero.
                                                            Select Case CurrentLineItemRet.InvoiceLineRet.ORRate.ortype
                                                                Case ENORRate.orrRate
                                                                    NewQBTxnProduct.Price = QBUtil.GetSafeDouble(CurrentLineItemRet.InvoiceLineRet.ORRate.Rate)
                                                                Case ENORRate.orrRatePercent
                                                                    NewQBTxnProduct.Price = QBUtil.GetSafePercent(CurrentLineItemRet.InvoiceLineRet.ORRate.RatePercent)
                                                            End Select
                                                        Else
                                                            GoTo skipItem
                                                        End If
                                                    Else
                                                        GoTo skipItem
                                                    End If
                                                Else
                                                    GoTo skipItem
                                                End If
                                            End With
                                        Else
                                            GoTo skipItem
                                        End If
                                    End With
                                    ' Contains matches on ProductID alone. The first line for an
                                    ' item is appended, and later lines for that item are merged
                                    ' into its entry by DuplicateOption.
                                    If Not QuickBookCustomerProducts.Contains(NewQBTxnProduct) Then
                                        QuickBookCustomerProducts.Add(NewQBTxnProduct)
                                    Else
                                        Select Case DuplicateOption
                                            Case DuplicateImportOptions.Minimum
                                                ' The loop finds the single entry with this
                                                ' ProductID and replaces it only when the new price
                                                ' is lower. With an entry at price 12 and a new line
                                                ' at 10, the entry becomes 10. A new line at 15
                                                ' leaves it at 12, and its date is not touched.
                                                For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                    prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                    If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                        AndAlso prevQBTxnProduct.Price > NewQBTxnProduct.Price Then
                                                        ' When the new price wins, the entry keeps the later
                                                        ' of the two dates. A lower price from an older
                                                        ' invoice therefore still carries the most recent
                                                        ' date seen so far.
                                                        If prevQBTxnProduct.TxnDate.CompareTo(NewQBTxnProduct.TxnDate) > 0 Then
                                                            NewQBTxnProduct.TxnDate = prevQBTxnProduct.TxnDate
                                                        End If
                                                        ' Remove finds the entry by ProductID equality, and
                                                        ' Insert puts the new value at the same index, so
                                                        ' the list order and the one-per-product rule both
                                                        ' hold.
                                                        QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                        QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                    End If
                                                Next
                                            ' Mirror of the Minimum case. It replaces only when
                                            ' the new price is strictly higher, and again keeps
                                            ' the later date. Equal prices leave the earlier entry
                                            ' as it was.
                                            Case DuplicateImportOptions.Maximum
                                                For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                    prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                    If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                        AndAlso NewQBTxnProduct.Price > prevQBTxnProduct.Price Then
                                                        If prevQBTxnProduct.TxnDate.CompareTo(NewQBTxnProduct.TxnDate) > 0 Then
                                                            NewQBTxnProduct.TxnDate = prevQBTxnProduct.TxnDate
                                                        End If
                                                        QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                        QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                    End If
                                                Next
                                            ' Replaces only when the new date is strictly later,
                                            ' taking that line's price and date together. On a
                                            ' date tie, the line met first in query order
                                            ' (invoices, sales orders, receipts) is kept.
                                            Case DuplicateImportOptions.Latest
                                                For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                    prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                    If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                        AndAlso NewQBTxnProduct.TxnDate.CompareTo(prevQBTxnProduct.TxnDate) > 0 Then
                                                        QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                        QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                    End If
                                                Next
                                        End Select
                                    End If
' Every skipped or handled line ends here, so CurrentLineItemIndex is back at -1 before the next
' line or transaction.
skipItem:
                                    CurrentLineItemIndex = -1
                                Next
                            End If
                        End If
                    Next
                End If
            End If

            ' Sales orders are queried only when the session reports a version of 2.1 or higher.
            ' Below that, the history comes from invoices and receipts alone.
            If QBUtil.VersionSupported() >= 2.1 Then
                Dim reqSOR As ISalesOrderQuery

                CurrentObjectType = "SalesOrder"
                ' A new request set is needed here so the sales order query is again response 0,
                ' rather than being appended after the invoice query.
                QBUtil.BeginNewQBRequest()
                reqSOR = QBUtil.msgSetRequest.AppendSalesOrderQueryRq
                reqSOR.IncludeLineItems.SetValue(True)
                reqSOR.ORTxnNoAccountQuery.TxnFilterNoAccount.EntityFilter _
                            .OREntityFilter.ListIDWithChildren.SetValue(mCustomer.ID)

                Dim LineItemRetCounter As Integer
                Dim CurrentLineItemRet As IORSalesOrderLineRet
                Dim CurrentSalesOrder As ISalesOrderRet


                'Set Responses
                Dim ResponseItem As Integer
                ' The response variable from the invoice section is reused. It now holds the sales
                ' order reply.
                resp = QBUtil.GetQBResponse(0)

                If Not resp Is Nothing Then
                    Dim typeDetail As ENResponseType
                    typeDetail = resp.Type.GetValue()
                    Dim type As ENObjectType
                    type = resp.Detail.Type.GetValue
                    If (typeDetail = ENResponseType.rtSalesOrderQueryRs) And (type = ENObjectType.otSalesOrderRetList) Then

                        Dim CurrentSalesOrderList As ISalesOrderRetList
                        CurrentSalesOrderList = resp.Detail
                        For ResponseItem = 0 To CurrentSalesOrderList.Count - 1
                            CurrentSalesOrder = CurrentSalesOrderList.GetAt(ResponseItem)

                            If Not CurrentSalesOrder Is Nothing Then
                                If Not CurrentSalesOrder.ORSalesOrderLineRetList Is Nothing Then
                                    dateX = QBUtil.GetSafeDate(CurrentSalesOrder.TxnDate)

                                    ' Unlike the invoice section, the date for this name comes
                                    ' straight from TxnDate.GetValue rather than the safe helper
                                    ' used for dateX.
                                    QBtransactionName = CurrentSalesOrder.TxnDate.GetValue.ToString & " | "

                                    QBtransactionName &= "RefNmber: " & _
                                        QBUtil.GetSafeString(CurrentSalesOrder.RefNumber)

                                    Dim LineItemRetList As IORSalesOrderLineRetList
                                    LineItemRetList = CurrentSalesOrder.ORSalesOrderLineRetList
                                    For LineItemRetCounter = 0 To LineItemRetList.Count - 1
                                        CurrentLineItemRet = LineItemRetList.GetAt(LineItemRetCounter)
                                        NewQBTxnProduct = New QBTxnProduct
                                        With NewQBTxnProduct
                                            .TxnDate = dateX
                                            If Not CurrentLineItemRet Is Nothing AndAlso _
                                                Not CurrentLineItemRet.SalesOrderLineRet Is Nothing Then
                                                CurrentLineItemIndex = LineItemRetCounter
                                                With CurrentLineItemRet.SalesOrderLineRet
                                                    If Not .ItemRef Is Nothing Then
                                                        If Not .ORRate Is Nothing Then
                                                            ' The catalogue test here uses the safe ID helper.
                                                            ' The filtering and price rules match the invoice
                                                            ' section, with repeats merged against entries
                                                            ' already gathered from invoices.
                                                            If LookupLists.ProductList(False).Contains(QBUtil.GetSafeID(.ItemRef.ListID)) Then
                                                                NewQBTxnProduct.ProductID = QBUtil.GetSafeID(CurrentLineItemRet.SalesOrderLineRet.ItemRef.ListID)
                                                                Select Case CurrentLineItemRet.SalesOrderLineRet.ORRate.ortype
                                                                    Case ENORRate.orrRate
                                                                        NewQBTxnProduct.Price = QBUtil.GetSafeDouble(CurrentLineItemRet.SalesOrderLineRet.ORRate.Rate)
                                                                    Case ENORRate.orrRatePercent
                                                                        NewQBTxnProduct.Price = QBUtil.GetSafePercent(CurrentLineItemRet.SalesOrderLineRet.ORRate.RatePercent)
                                                                End Select
                                                            Else
                                                                GoTo skipItem2
                                                            End If
                                                        Else
                                                            GoTo skipItem2
                                                        End If
                                                    Else
                                                        GoTo skipItem2
                                                    End If
                                                End With
                                            Else
                                                GoTo skipItem2
                                            End If
                                        End With
                                        ' Duplicates are settled against everything gathered so
                                        ' far, including invoice entries, with the same Minimum,
                                        ' Maximum and Latest rules.
                                        If Not QuickBookCustomerProducts.Contains(NewQBTxnProduct) Then
                                            QuickBookCustomerProducts.Add(NewQBTxnProduct)
                                        Else
                                            Select Case DuplicateOption
                                                Case DuplicateImportOptions.Minimum
                                                    For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                        prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                        If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                            AndAlso prevQBTxnProduct.Price > NewQBTxnProduct.Price Then
                                                            If prevQBTxnProduct.TxnDate.CompareTo(NewQBTxnProduct.TxnDate) > 0 Then
                                                                NewQBTxnProduct.TxnDate = prevQBTxnProduct.TxnDate
                                                            End If
                                                            QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                            QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                        End If
                                                    Next
                                                Case DuplicateImportOptions.Maximum
                                                    For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                        prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                        If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                            AndAlso NewQBTxnProduct.Price > prevQBTxnProduct.Price Then
                                                            If prevQBTxnProduct.TxnDate.CompareTo(NewQBTxnProduct.TxnDate) > 0 Then
                                                                NewQBTxnProduct.TxnDate = prevQBTxnProduct.TxnDate
                                                            End If
                                                            QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                            QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                        End If
                                                    Next
                                                Case DuplicateImportOptions.Latest
                                                    For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                        prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                        If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                            AndAlso NewQBTxnProduct.TxnDate.CompareTo(prevQBTxnProduct.TxnDate) > 0 Then
                                                            QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                            QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                        End If
                                                    Next
                                            End Select
                                        End If
' Same role as skipItem: it clears the line position before the next sales order line.
skipItem2:
                                        CurrentLineItemIndex = -1
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' Sales receipts are always queried, whatever the version, and are the last source
            ' merged into the working list.
            Dim reqSR As ISalesReceiptQuery

            CurrentObjectType = "SalesReceipt"
            QBUtil.BeginNewQBRequest()
            reqSR = QBUtil.msgSetRequest.AppendSalesReceiptQueryRq
            reqSR.IncludeLineItems.SetValue(True)

            reqSR.ORTxnQuery.TxnFilter.EntityFilter _
             .OREntityFilter.ListIDWithChildren.SetValue(mCustomer.ID)


            'Set Responses
            resp = QBUtil.GetQBResponse(0)

            If Not resp Is Nothing Then
                Dim typeDetail As ENResponseType
                typeDetail = resp.Type.GetValue()
                Dim type As ENObjectType
                type = resp.Detail.Type.GetValue
                If (typeDetail = ENResponseType.rtSalesReceiptQueryRs) And (type = ENObjectType.otSalesReceiptRetList) Then

                    Dim ResponseItem As Integer
                    Dim LineItemRetCounter As Integer
                    Dim CurrentLineItemRet As IORSalesReceiptLineRet
                    Dim CurrentSalesReceipt As ISalesReceiptRet


                    Dim CurrentSalesReceiptList As ISalesReceiptRetList
                    CurrentSalesReceiptList = resp.Detail
                    For ResponseItem = 0 To CurrentSalesReceiptList.Count - 1

                        CurrentSalesReceipt = CurrentSalesReceiptList.GetAt(ResponseItem)

                        ' dateX changes only when the receipt has a TxnDate. Otherwise it keeps
                        ' the date of the previous transaction processed.
                        If Not CurrentSalesReceipt.TxnDate Is Nothing Then
                            dateX = CurrentSalesReceipt.TxnDate.GetValue
                        End If


                        QBtransactionName = CurrentSalesReceipt.TxnDate.GetValue.ToString & " | "

                        If Not CurrentSalesReceipt.RefNumber Is Nothing Then
                            QBtransactionName &= "RefNmber: " _
                                & CurrentSalesReceipt.RefNumber.GetValue
                        End If


                        If Not CurrentSalesReceipt Is Nothing Then
                            If Not CurrentSalesReceipt.ORSalesReceiptLineRetList Is Nothing Then

                                Dim LineItemRetList As IORSalesReceiptLineRetList
                                LineItemRetList = CurrentSalesReceipt.ORSalesReceiptLineRetList
                                For LineItemRetCounter = 0 To LineItemRetList.Count - 1
                                    CurrentLineItemRet = LineItemRetList.GetAt(LineItemRetCounter)
                                    NewQBTxnProduct = New QBTxnProduct
                                    With NewQBTxnProduct
                                        .TxnDate = dateX
                                        If Not CurrentLineItemRet Is Nothing AndAlso _
                                            Not CurrentLineItemRet.SalesReceiptLineRet Is Nothing Then
                                            CurrentLineItemIndex = LineItemRetCounter
                                            With CurrentLineItemRet.SalesReceiptLineRet
                                                If Not .ItemRef Is Nothing Then
                                                    If Not .ORRate Is Nothing Then
                                                        ' This section reads ListID, Rate and RatePercent
                                                        ' with GetValue directly rather than the safe
                                                        ' helpers, while keeping the same catalogue filter
                                                        ' and rate-type choice.
                                                        If LookupLists.ProductList(False).Contains(.ItemRef.ListID.GetValue) Then
                                                            NewQBTxnProduct.ProductID = .ItemRef.ListID.GetValue
                                                            Select Case .ORRate.ortype
                                                                Case ENORRate.orrRate
                                                                    NewQBTxnProduct.Price = .ORRate.Rate.GetValue
                                                                Case ENORRate.orrRatePercent
                                                                    NewQBTxnProduct.Price = .ORRate.RatePercent.GetValue
                                                            End Select
                                                        Else
                                                            GoTo skipItem3
                                                        End If
                                                    Else
                                                        GoTo skipItem3
                                                    End If
                                                Else
                                                    GoTo skipItem3
                                                End If
                                            End With
                                        Else
                                            GoTo skipItem3
                                        End If
                                    End With
                                    ' Receipt lines are merged under the same duplicate rules, so
                                    ' a receipt can replace a price chosen from an invoice or
                                    ' sales order.
                                    If Not QuickBookCustomerProducts.Contains(NewQBTxnProduct) Then
                                        QuickBookCustomerProducts.Add(NewQBTxnProduct)
                                    Else
                                        Select Case DuplicateOption
                                            Case DuplicateImportOptions.Minimum
                                                For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                    prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                    If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                        AndAlso prevQBTxnProduct.Price > NewQBTxnProduct.Price Then
                                                        If prevQBTxnProduct.TxnDate.CompareTo(NewQBTxnProduct.TxnDate) > 0 Then
                                                            NewQBTxnProduct.TxnDate = prevQBTxnProduct.TxnDate
                                                        End If
                                                        QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                        QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                    End If
                                                Next
                                            Case DuplicateImportOptions.Maximum
                                                For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                    prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                    If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                        AndAlso NewQBTxnProduct.Price > prevQBTxnProduct.Price Then
                                                        If prevQBTxnProduct.TxnDate.CompareTo(NewQBTxnProduct.TxnDate) > 0 Then
                                                            NewQBTxnProduct.TxnDate = prevQBTxnProduct.TxnDate
                                                        End If
                                                        QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                        QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                    End If
                                                Next
                                            Case DuplicateImportOptions.Latest
                                                For ctr = 0 To QuickBookCustomerProducts.Count - 1
                                                    prevQBTxnProduct = CType(QuickBookCustomerProducts.Item(ctr), QBTxnProduct)
                                                    If prevQBTxnProduct.ProductID = NewQBTxnProduct.ProductID _
                                                        AndAlso NewQBTxnProduct.TxnDate.CompareTo(prevQBTxnProduct.TxnDate) > 0 Then
                                                        QuickBookCustomerProducts.Remove(prevQBTxnProduct)
                                                        QuickBookCustomerProducts.Insert(ctr, NewQBTxnProduct)
                                                    End If
                                                Next
                                        End Select
                                    End If
' Clears the line position after each receipt line.
skipItem3:
                                    CurrentLineItemIndex = -1
                                Next
                            End If
                        End If
                    Next

                End If
            End If
            ' Merge step: each surviving history entry becomes a new CustomerProduct carrying the
            ' item, price and date, and is matched against existing children by ProductID.
            Dim CP As CustomerProduct

            For Each QProduct As QBTxnProduct In QuickBookCustomerProducts
                CP = CustomerProduct.NewCustomerProduct()
                CP.ProductID = QProduct.ProductID
                CP.Price = QProduct.Price
                CP.mLastPurchased.Date = QProduct.TxnDate

                ' Products not yet in the collection are appended directly, bypassing DoAdd and
                ' its exception.
                If Contains(QProduct.ProductID) = False Then
                    List.Add(CP)
                Else
                    ' With Override, the existing child is removed and the imported one appended
                    ' at the end. The old child's price and other settings are replaced entirely.
                    If [Override] Then
                        List.Remove(Item(QProduct.ProductID))
                        List.Add(CP)
                    Else
                        ' Without Override, the existing child keeps its price and takes only the
                        ' last-purchased date from history.
                        Item(QProduct.ProductID).SetLastPurchased(QProduct.TxnDate)
                    End If
                End If

            Next
            ' The working list is local to this call. Clearing it here only drops the references
            ' before returning.
            QuickBookCustomerProducts.Clear()

        Catch ex As Exception

            ' Wraps the failure in an ApplicationException whose message names the section, the
            ' transaction and, when a line was being read, its index. An example is "Error loading
            ' Invoice … RefNmber: 1001 Line Item 3", followed by the original message on a new
            ' line.
            If CurrentObjectType > "" Then
                Dim msg As New System.Text.StringBuilder
                msg.Append("Error loading ")
                msg.Append(CurrentObjectType)
                msg.Append(" ")
                msg.Append(QBtransactionName)
                If CurrentLineItemIndex > -1 Then
                    msg.Append(" Line Item ")
                    msg.Append(CurrentLineItemIndex)
                End If
                msg.Append(vbCrLf)

                msg.Append(ex.Message)

                Throw New ApplicationException(msg.ToString)
            Else
                ' Without a section name, the original exception is rethrown unchanged.
                Throw ex
            End If
        Finally
            ' Runs on success and on failure, so the QuickBooks connection never stays open after
            ' this method, even when an exception propagates.
            QBUtil.EndSessionCloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Uses CustomerProduct.Equals, so what counts as the same child is decided by that class,
    ''' unlike the ProductID overload below.
    ''' </summary>
    Function Contains(ByVal CP As CustomerProduct) As Boolean
        For Each CProduct As CustomerProduct In List
            If CProduct.Equals(CP) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same test as Contains, but over children already removed and waiting in deletedList for the
    ''' next Update.
    ''' </summary>
    Function ContainsDeleted(ByVal CP As CustomerProduct) As Boolean
        For Each CProduct As CustomerProduct In deletedList
            If CProduct.Equals(CP) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' ProductID-only lookup over the current children. ResetProductsFromHistory relies on it to
    ''' choose between append, replace and date-only update.
    ''' </summary>
    Function Contains(ByVal ProductID As String) As Boolean
        For Each CP As CustomerProduct In List
            If CP.ProductID = ProductID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' ProductID-only lookup over removed children, leaving the current list out.
    ''' </summary>
    Function ContainsDeleted(ByVal ProductID As String) As Boolean
        For Each CP As CustomerProduct In deletedList
            If CP.ProductID = ProductID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Fixed label shown wherever the collection is displayed as text. It reveals nothing of the
    ''' contents.
    ''' </summary>
    Public Overrides Function toString() As String
        Return "Products"
    End Function

#Region " Factory Methods "

    ''' <summary>
    ''' Empty collection for a new customer, with editing allowed and child status set by the
    ''' constructor.
    ''' </summary>
    Friend Shared Function NewCustomerProducts(ByVal Customer As Customer) As CustomerProducts
        Return New CustomerProducts(Customer)
    End Function

    ''' <summary>
    ''' Builds the collection from rows already selected for this customer. The reader must actually
    ''' be a SafeDataReader, because Fetch takes that type and the IDataReader is converted on the
    ''' call.
    ''' </summary>
    Friend Shared Function GetCustomerProducts(ByVal Customer As Customer, ByVal dr As System.Data.IDataReader) As CustomerProducts
        Dim cl As CustomerProducts
        cl = New CustomerProducts(Customer)
        cl.Fetch(dr)
        Return cl
    End Function

#End Region ' Factory Methods 

#Region " Constructor "

    ''' <summary>
    ''' Enables sorting, adding, editing and removing for binding, and marks the collection as a
    ''' child so it is saved only through the owner.
    ''' </summary>
    Private Sub New(ByVal Customer As Customer)
        AllowSort = True
        AllowNew = True
        AllowEdit = True
        AllowRemove = True
        MarkAsChild()
        mCustomer = Customer
    End Sub

    ''' <summary>
    ''' Marks the collection as a child only. The binding flags keep their defaults and mCustomer
    ''' stays Nothing, so ResetProductsFromHistory cannot be used on an instance built this way.
    ''' </summary>
    Private Sub New()
        MarkAsChild()
    End Sub

#End Region ' Constructor

#Region " Data Access "

    ''' <summary>
    ''' Reads until the reader is exhausted, creating one child per row in row order. An empty
    ''' reader leaves the collection empty.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        Dim CP As CustomerProduct
        While dr.Read
            CP = CustomerProduct.GetCustomerProduct(dr)
            List.Add(CP)
        End While
    End Sub

    ''' <summary>
    ''' Saves children on behalf of the owning customer, which is passed to every child so each can
    ''' write its own row.
    ''' </summary>
    Friend Sub Update(ByVal Customer As Customer)
        ' Removed children are sent first, each handling its own deletion.
        For Each CP As CustomerProduct In deletedList
            CP.Update(Customer)
        Next
        ' Cleared after the deletions so the same children are not sent again on the next save.
        deletedList.Clear()
        For Each CP As CustomerProduct In List
            CP.Update(Customer)
        Next
    End Sub

#End Region ' Data Access

End Class
