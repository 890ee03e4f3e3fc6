Imports CSLA
Imports CustomerPricing.Structures
Imports QBFC4Lib

''' <summary>
''' Read-only, sortable list of every active item that can go on an invoice. Five queries, run one
''' after another on one session, build it, and the indexers return ProductInfo copies, so changing
''' a returned value never changes the list.
''' </summary>
Public Class ProductList
    Inherits ActiveReadOnlyCollectionBase


#Region " Fields and Properties "

    Private mFiltered As Boolean = False
    Public ReadOnly Property Filtered() As Boolean
        Get
            Return mFiltered
        End Get
    End Property
#End Region

#Region " Collection Handling "

    ''' <summary>
    ''' In load order the blank entry comes first, followed by non-inventory, inventory, service,
    ''' other-charge and subtotal items.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As ProductInfo
        Get
            Return CType(List(Index), ProductInfo)
        End Get
    End Property

    ''' <summary>
    ''' Scans the list in order and returns the first entry whose ProductID matches. If nothing
    ''' matches, the getter ends without a Return, so VB yields a default ProductInfo with Nothing
    ''' strings and a Price of 0. An ItemID of "" returns the blank entry.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ItemID As String) As Structures.ProductInfo

        Get
            Dim _itemInfo As Structures.ProductInfo


            ' Each boxed element is unboxed into _itemInfo as a copy.
            For Each _itemInfo In List
                If _itemInfo.ProductID = ItemID Then
                    Return _itemInfo
                End If
            Next

        End Get

    End Property

    ''' <summary>
    ''' Structure Equals compares every field. A match therefore needs the same ID, name,
    ''' description, price and type; an entry that differs only in price is not found.
    ''' </summary>
    Public Overloads Function Contains(ByVal item As ProductInfo) As Boolean

        For Each Product As ProductInfo In List
            If Product.Equals(item) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Compares IDs only, with case-sensitive ordinal string equality. "abc" does not match "ABC",
    ''' and passing Nothing returns False.
    ''' </summary>
    Public Overloads Function Contains(ByVal ProductID As String) As Boolean

        For Each Product As ProductInfo In List
            If Product.ProductID.Equals(ProductID) Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region " Business and Support Methods "

    Public Overloads Overrides Function ToString() As String

        ' The label depends only on the Filtered flag.
        If Filtered Then
            Return "Product list (filtered)"
        Else
            Return "Product list"
        End If

    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Each call builds and fills a new list. Fetch runs without CloseConnection, so the session it
    ''' opens or reuses is still open when the list is returned.
    ''' </summary>
    Public Overloads Shared Function GetProductList() As ProductList

        Dim ProductList As ProductList
        ProductList = New ProductList

        ProductList.Fetch()

        Return ProductList

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' These are data-binding flags: bound controls may sort the list but may not add, edit or
    ''' remove entries.
    ''' </summary>
    Private Sub New()
        ' Assign default authorization
        AllowSort = True
        AllowNew = False
        AllowEdit = False
        AllowRemove = False
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Runs five queries in a fixed order on one session. BeginNewQBRequest comes before each
    ''' query, so each message set holds a single query and GetQBResponse(0) is read straight after
    ''' that query is appended. A missing reply or an unexpected reply type skips that item type,
    ''' and the next query still runs.
    ''' </summary>
    Private Sub Fetch(Optional ByVal CloseConnection As Boolean = False)


        If Not SessionBegun Then
            OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        End If
        BeginNewQBRequest()

        Dim _itemInventoryQuery As IItemInventoryQuery
        Dim _itemOtherChargeQuery As IItemOtherChargeQuery
        Dim _itemNonInventoryQuery As IItemNonInventoryQuery
        Dim _itemServiceQuery As IItemServiceQuery
        Dim _itemSubtotalQuery As IItemSubtotalQuery

        Try

            Dim _response As QBFC4Lib.IResponse
            Dim _responseType As ENResponseType
            Dim _objectType As ENObjectType

            Dim _itemNonInventoryRetList As IItemNonInventoryRetList
            Dim _itemNonInventoryRet As IItemNonInventoryRet


            Dim _itemInventoryRetList As IItemInventoryRetList
            Dim _itemInventoryRet As IItemInventoryRet
            Dim _itemServiceRetList As IItemServiceRetList
            Dim _itemServiceRet As IItemServiceRet
            Dim _itemOtherChargeRetList As IItemOtherChargeRetList
            Dim _itemOtherChargeRet As IItemOtherChargeRet
            Dim _itemSubtotalRetList As IItemSubtotalRetList
            Dim _itemSubtotalRet As IItemSubtotalRet

            Dim i, ctr As Short

            _itemNonInventoryQuery = msgSetRequest.AppendItemNonInventoryQueryRq()
            ' Inactive items are filtered out by the accounting system, so they never appear in
            ' any part of the list.
            _itemNonInventoryQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                ' The blank entry is added only inside this branch. If the non-inventory reply is
                ' missing or of another type, the list has no blank entry and starts with
                ' inventory items.
                If _responseType = ENResponseType.rtItemNonInventoryQueryRs And _
                _objectType = ENObjectType.otItemNonInventoryRetList Then

                    ' Handle the response
                    _itemNonInventoryRetList = _response.Detail
                    ctr = _itemNonInventoryRetList.Count
                    ' A single structure serves the blank entry and every non-inventory item.
                    ' List.Add boxes a copy, so entries already added are unaffected by later
                    ' changes, but each pass must reset every field.
                    Dim ItemInfo As New Structures.ProductInfo
                    ItemInfo.ProductID = ""
                    ItemInfo.FullName = ""

                    ' Add a blank record
                    Locked = False
                    ' Goes in before any item, so it sits at index 0. Its Description stays
                    ' Nothing and its Price 0.
                    List.Add(ItemInfo)
                    ' Locked is lifted only around each add and restored at once, so the
                    ' collection is never writable to callers.
                    Locked = True

                    For i = 0 To ctr - 1
                        _itemNonInventoryRet = _itemNonInventoryRetList.GetAt(i)
                        If Not _itemNonInventoryRet Is Nothing And _
                            Not _itemNonInventoryRet.FullName Is Nothing And _
                            Not _itemNonInventoryRet.ListID Is Nothing Then

                            ' Fill the ItemInfo structure with the values from QB
                            ItemInfo.ProductID = _itemNonInventoryRet.ListID.GetValue
                            ItemInfo.FullName = _itemNonInventoryRet.FullName.GetValue
                            ' These resets are needed because ItemInfo is reused. Without them, an
                            ' item lacking a description or price would carry over the previous
                            ' item's values.
                            ItemInfo.Description = ""
                            ItemInfo.Price = 0.0
                            ItemInfo.ProductType = ProductType.NoneInventory

                            ' A non-inventory item carries either a SalesOrPurchase block (Desc
                            ' and ORPrice) or a SalesAndPurchase block (SalesDesc and SalesPrice),
                            ' and both are checked. The SalesAndPurchase values are read last, so
                            ' they would win if both blocks were present.
                            If Not _itemNonInventoryRet.ORSalesPurchase.SalesOrPurchase Is Nothing Then
                                If Not _itemNonInventoryRet.ORSalesPurchase.SalesOrPurchase.Desc Is Nothing Then
                                    ItemInfo.Description = _itemNonInventoryRet.ORSalesPurchase.SalesOrPurchase.Desc.GetValue
                                End If
                            End If

                            If Not _itemNonInventoryRet.ORSalesPurchase.SalesOrPurchase Is Nothing Then
                                ' When ORPrice holds no Price value, Price keeps the 0 set above.
                                If Not _itemNonInventoryRet.ORSalesPurchase.SalesOrPurchase.ORPrice Is Nothing Then
                                    If Not _itemNonInventoryRet.ORSalesPurchase.SalesOrPurchase.ORPrice.Price Is Nothing Then
                                        ItemInfo.Price = _itemNonInventoryRet.ORSalesPurchase.SalesOrPurchase.ORPrice.Price.GetValue
                                    End If
                                End If
                            End If

                            If Not _itemNonInventoryRet.ORSalesPurchase.SalesAndPurchase Is Nothing Then
                                If Not _itemNonInventoryRet.ORSalesPurchase.SalesAndPurchase.SalesDesc Is Nothing Then
                                    ItemInfo.Description = _itemNonInventoryRet.ORSalesPurchase.SalesAndPurchase.SalesDesc.GetValue
                                End If
                            End If

                            If Not _itemNonInventoryRet.ORSalesPurchase.SalesAndPurchase Is Nothing Then
                                If Not _itemNonInventoryRet.ORSalesPurchase.SalesAndPurchase.SalesPrice Is Nothing Then
                                    ItemInfo.Price = _itemNonInventoryRet.ORSalesPurchase.SalesAndPurchase.SalesPrice.GetValue
                                End If
                            End If

                            ' Add the item to the collection
                            Locked = False
                            List.Add(ItemInfo)
                            Locked = True


                        End If
                    Next

                End If
            End If

            ''''''''''''''''''''''''''' INVENTORY RETLIST ''''''''''''''''''''''''''''
            BeginNewQBRequest()
            ' A new request was just begun, so this message set holds only the inventory query.
            _itemInventoryQuery = msgSetRequest.AppendItemInventoryQueryRq()
            _itemInventoryQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                If _responseType = ENResponseType.rtItemInventoryQueryRs And _
                _objectType = ENObjectType.otItemInventoryRetList Then

                    ' Handle the response
                    _itemInventoryRetList = _response.Detail
                    ctr = _itemInventoryRetList.Count

                    For i = 0 To ctr - 1
                        _itemInventoryRet = _itemInventoryRetList.GetAt(i)
                        If Not _itemInventoryRet Is Nothing And _
                            Not _itemInventoryRet.FullName Is Nothing And _
                            Not _itemInventoryRet.ListID Is Nothing Then

                            ' Fill the ItemInfo structure with the values from QB
                            Dim ItemInfo As New Structures.ProductInfo
                            ' Here a new structure is made for each item. Fields not set below
                            ' keep their defaults, so a missing description is Nothing rather than
                            ' "" and a missing price is 0.
                            ItemInfo.ProductID = _itemInventoryRet.ListID.GetValue
                            ItemInfo.FullName = _itemInventoryRet.FullName.GetValue

                            ' Inventory items expose SalesDesc and SalesPrice directly, without
                            ' the OR blocks used by the other item types.
                            If Not _itemInventoryRet.SalesDesc Is Nothing Then
                                ItemInfo.Description = _itemInventoryRet.SalesDesc.GetValue
                            End If

                            If Not _itemInventoryRet.SalesPrice Is Nothing Then
                                ItemInfo.Price = _itemInventoryRet.SalesPrice.GetValue
                            End If

                            ' The type lets callers tell inventory items apart from the other
                            ' kinds after the lists are merged.
                            ItemInfo.ProductType = ProductType.Inventory
                            Locked = False
                            List.Add(ItemInfo)
                            Locked = True

                        End If
                    Next

                End If
            End If

            ''''''''''''''''''''''''' SERVICE RETLIST ''''''''''''''''''''''''''''
            BeginNewQBRequest()
            ' Service items are read exactly like non-inventory ones. For example, an item with
            ' only a SalesAndPurchase block, SalesDesc "Install" and SalesPrice 75, ends up with
            ' Description "Install" and Price 75.
            _itemServiceQuery = msgSetRequest.AppendItemServiceQueryRq()
            _itemServiceQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                If _responseType = ENResponseType.rtItemServiceQueryRs And _
                _objectType = ENObjectType.otItemServiceRetList Then

                    ' Handle the response
                    _itemServiceRetList = _response.Detail
                    ctr = _itemServiceRetList.Count

                    For i = 0 To ctr - 1
                        _itemServiceRet = _itemServiceRetList.GetAt(i)
                        If Not _itemServiceRet Is Nothing And _
                            Not _itemServiceRet.FullName Is Nothing And _
                            Not _itemServiceRet.ListID Is Nothing Then

                            ' Fill the ItemInfo structure with the values from QB
                            Dim ItemInfo As New Structures.ProductInfo
                            ItemInfo.ProductID = _itemServiceRet.ListID.GetValue
                            ItemInfo.FullName = _itemServiceRet.FullName.GetValue

                            If Not _itemServiceRet.ORSalesPurchase.SalesOrPurchase Is Nothing Then
                                If Not _itemServiceRet.ORSalesPurchase.SalesOrPurchase.Desc Is Nothing Then
                                    ItemInfo.Description = _itemServiceRet.ORSalesPurchase.SalesOrPurchase.Desc.GetValue
                                End If

                            End If

                            If Not _itemServiceRet.ORSalesPurchase.SalesOrPurchase Is Nothing Then
                                If Not _itemServiceRet.ORSalesPurchase.SalesOrPurchase.ORPrice Is Nothing Then
                                    If Not _itemServiceRet.ORSalesPurchase.SalesOrPurchase.ORPrice.Price Is Nothing Then
                                        ItemInfo.Price = _itemServiceRet.ORSalesPurchase.SalesOrPurchase.ORPrice.Price.GetValue
                                    End If
                                End If
                            End If

                            If Not _itemServiceRet.ORSalesPurchase.SalesAndPurchase Is Nothing Then
                                If Not _itemServiceRet.ORSalesPurchase.SalesAndPurchase.SalesDesc Is Nothing Then
                                    ItemInfo.Description = _itemServiceRet.ORSalesPurchase.SalesAndPurchase.SalesDesc.GetValue
                                End If

                            End If

                            If Not _itemServiceRet.ORSalesPurchase.SalesAndPurchase Is Nothing Then

                                If Not _itemServiceRet.ORSalesPurchase.SalesAndPurchase.SalesPrice Is Nothing Then
                                    ItemInfo.Price = _itemServiceRet.ORSalesPurchase.SalesAndPurchase.SalesPrice.GetValue
                                End If
                            End If

                            ' Without this assignment, ProductType would keep the enum's zero
                            ' value.
                            ItemInfo.ProductType = ProductType.Service
                            Locked = False
                            List.Add(ItemInfo)
                            Locked = True


                        End If
                    Next

                End If
            End If

            ''''''''''''''''''''''''' OTHER CHARGE RETLIST ''''''''''''''''''''''''''''
            BeginNewQBRequest()
            ' Other-charge items use the same SalesOrPurchase / SalesAndPurchase reading as
            ' services, with the later block taking precedence.
            _itemOtherChargeQuery = msgSetRequest.AppendItemOtherChargeQueryRq()
            _itemOtherChargeQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                If _responseType = ENResponseType.rtItemOtherChargeQueryRs And _
                _objectType = ENObjectType.otItemOtherChargeRetList Then

                    ' Handle the response
                    _itemOtherChargeRetList = _response.Detail
                    ctr = _itemOtherChargeRetList.Count

                    For i = 0 To ctr - 1
                        _itemOtherChargeRet = _itemOtherChargeRetList.GetAt(i)
                        If Not _itemOtherChargeRet Is Nothing And _
                            Not _itemOtherChargeRet.FullName Is Nothing And _
                            Not _itemOtherChargeRet.ListID Is Nothing Then

                            ' Fill the ItemInfo structure with the values from QB
                            Dim ItemInfo As New Structures.ProductInfo
                            ItemInfo.ProductID = _itemOtherChargeRet.ListID.GetValue
                            ItemInfo.FullName = _itemOtherChargeRet.FullName.GetValue

                            If Not _itemOtherChargeRet.ORSalesPurchase.SalesOrPurchase Is Nothing Then
                                If Not _itemOtherChargeRet.ORSalesPurchase.SalesOrPurchase.Desc Is Nothing Then
                                    ItemInfo.Description = _itemOtherChargeRet.ORSalesPurchase.SalesOrPurchase.Desc.GetValue
                                End If
                            End If

                            If Not _itemOtherChargeRet.ORSalesPurchase.SalesOrPurchase Is Nothing Then
                                If Not _itemOtherChargeRet.ORSalesPurchase.SalesOrPurchase.ORPrice Is Nothing Then
                                    If Not _itemOtherChargeRet.ORSalesPurchase.SalesOrPurchase.ORPrice.Price Is Nothing Then
                                        ItemInfo.Price = _itemOtherChargeRet.ORSalesPurchase.SalesOrPurchase.ORPrice.Price.GetValue
                                    End If
                                End If
                            End If

                            If Not _itemOtherChargeRet.ORSalesPurchase.SalesAndPurchase Is Nothing Then
                                If Not _itemOtherChargeRet.ORSalesPurchase.SalesAndPurchase.SalesDesc Is Nothing Then
                                    ItemInfo.Description = _itemOtherChargeRet.ORSalesPurchase.SalesAndPurchase.SalesDesc.GetValue
                                End If

                            End If

                            If Not _itemOtherChargeRet.ORSalesPurchase.SalesAndPurchase Is Nothing Then
                                If Not _itemOtherChargeRet.ORSalesPurchase.SalesAndPurchase.SalesPrice Is Nothing Then
                                    ItemInfo.Price = _itemOtherChargeRet.ORSalesPurchase.SalesAndPurchase.SalesPrice.GetValue
                                End If
                            End If

                            ItemInfo.ProductType = ProductType.OtherCharge
                            Locked = False
                            List.Add(ItemInfo)
                            Locked = True


                        End If
                    Next

                End If
            End If

            ''''''''''''''''''''''''' SUBTOTAL RETLIST ''''''''''''''''''''''''''''
            BeginNewQBRequest()
            ' Subtotal items are the last query, so they always come at the end of the load order.
            _itemSubtotalQuery = msgSetRequest.AppendItemSubtotalQueryRq()
            _itemSubtotalQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                If _responseType = ENResponseType.rtItemSubtotalQueryRs And _
                _objectType = ENObjectType.otItemSubtotalRetList Then

                    ' Handle the response
                    _itemSubtotalRetList = _response.Detail
                    ctr = _itemSubtotalRetList.Count

                    For i = 0 To ctr - 1
                        _itemSubtotalRet = _itemSubtotalRetList.GetAt(i)
                        ' Subtotals are checked for Name rather than FullName, and that Name fills
                        ' the FullName field below.
                        If Not _itemSubtotalRet Is Nothing And _
                            Not _itemSubtotalRet.Name Is Nothing And _
                            Not _itemSubtotalRet.ListID Is Nothing Then

                            ' Fill the ItemInfo structure with the values from QB
                            Dim ItemInfo As New Structures.ProductInfo
                            ItemInfo.ProductID = _itemSubtotalRet.ListID.GetValue
                            ItemInfo.FullName = _itemSubtotalRet.Name.GetValue

                            If Not _itemSubtotalRet.ItemDesc Is Nothing Then
                                ItemInfo.Description = _itemSubtotalRet.ItemDesc.GetValue
                            End If

                            ' No price is read for subtotals, so Price stays 0.
                            ItemInfo.ProductType = ProductType.Subtotal
                            Locked = False
                            List.Add(ItemInfo)
                            Locked = True

                        End If
                    Next

                End If
            End If


        Catch ex As Exception
            ' The exception goes back to the caller, so GetProductList returns no list even though
            ' some items were already added to it.
            Throw ex
        Finally
            ' Closes only when asked. GetProductList never passes True, so the session outlives
            ' this fetch.
            If CloseConnection Then
                EndSessionCloseConnection()
            End If
        End Try

    End Sub


#End Region

End Class
