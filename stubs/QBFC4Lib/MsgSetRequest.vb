' Stands in for the QuickBooks SDK (QBFC4Lib) message sets: the requests the program appends and
' the answers QBSessionManager.DoRequests gives, one per request and in the same order.

Friend Class MsgSetRequest
    Implements IMsgSetRequest, IRqAttributes

    Friend ReadOnly Requests As New List(Of XmlBound)
    Private mOnError As ENRqOnError

    Public Sub ClearRequests() Implements IMsgSetRequest.ClearRequests
        Requests.Clear()
    End Sub

    Public ReadOnly Property Attributes As IRqAttributes Implements IMsgSetRequest.Attributes
        Get
            Return Me
        End Get
    End Property

    Public Property OnError As ENRqOnError Implements IRqAttributes.OnError
        Get
            Return mOnError
        End Get
        Set(ByVal value As ENRqOnError)
            mOnError = value
        End Set
    End Property

    Private Function Append(Of T As XmlBound)(ByVal request As T) As T
        Requests.Add(request)
        Return request
    End Function

    Public Function AppendCustomerQueryRq() As ICustomerQuery Implements IMsgSetRequest.AppendCustomerQueryRq
        Return Append(New Query("Customer", GetType(CustomerRetList)))
    End Function

    Public Function AppendItemNonInventoryQueryRq() As IItemNonInventoryQuery Implements IMsgSetRequest.AppendItemNonInventoryQueryRq
        Return Append(New Query("ItemNonInventory", GetType(ItemNonInventoryRetList)))
    End Function

    Public Function AppendItemInventoryQueryRq() As IItemInventoryQuery Implements IMsgSetRequest.AppendItemInventoryQueryRq
        Return Append(New Query("ItemInventory", GetType(ItemInventoryRetList)))
    End Function

    Public Function AppendItemServiceQueryRq() As IItemServiceQuery Implements IMsgSetRequest.AppendItemServiceQueryRq
        Return Append(New Query("ItemService", GetType(ItemServiceRetList)))
    End Function

    Public Function AppendItemOtherChargeQueryRq() As IItemOtherChargeQuery Implements IMsgSetRequest.AppendItemOtherChargeQueryRq
        Return Append(New Query("ItemOtherCharge", GetType(ItemOtherChargeRetList)))
    End Function

    Public Function AppendItemSubtotalQueryRq() As IItemSubtotalQuery Implements IMsgSetRequest.AppendItemSubtotalQueryRq
        Return Append(New Query("ItemSubtotal", GetType(ItemSubtotalRetList)))
    End Function

    Public Function AppendShipMethodQueryRq() As IShipMethodQuery Implements IMsgSetRequest.AppendShipMethodQueryRq
        Return Append(New Query("ShipMethod", GetType(ShipMethodRetList)))
    End Function

    Public Function AppendSalesRepQueryRq() As ISalesRepQuery Implements IMsgSetRequest.AppendSalesRepQueryRq
        Return Append(New Query("SalesRep", GetType(SalesRepRetList)))
    End Function

    Public Function AppendPaymentMethodQueryRq() As IPaymentMethodQuery Implements IMsgSetRequest.AppendPaymentMethodQueryRq
        Return Append(New Query("PaymentMethod", GetType(PaymentMethodRetList)))
    End Function

    Public Function AppendStandardTermsQueryRq() As IStandardTermsQuery Implements IMsgSetRequest.AppendStandardTermsQueryRq
        Return Append(New Query("StandardTerms", GetType(StandardTermsRetList)))
    End Function

    Public Function AppendTemplateQueryRq() As ITemplateQuery Implements IMsgSetRequest.AppendTemplateQueryRq
        Return Append(New Query("Template", GetType(TemplateRetList)))
    End Function

    Public Function AppendAccountQueryRq() As IAccountQuery Implements IMsgSetRequest.AppendAccountQueryRq
        Return Append(New Query("Account", GetType(AccountRetList)))
    End Function

    Public Function AppendInvoiceQueryRq() As IInvoiceQuery Implements IMsgSetRequest.AppendInvoiceQueryRq
        Return Append(New Query("Invoice", GetType(InvoiceRetList)))
    End Function

    Public Function AppendSalesOrderQueryRq() As ISalesOrderQuery Implements IMsgSetRequest.AppendSalesOrderQueryRq
        Return Append(New Query("SalesOrder", GetType(SalesOrderRetList)))
    End Function

    Public Function AppendSalesReceiptQueryRq() As ISalesReceiptQuery Implements IMsgSetRequest.AppendSalesReceiptQueryRq
        Return Append(New Query("SalesReceipt", GetType(SalesReceiptRetList)))
    End Function

    Public Function AppendInvoiceAddRq() As IInvoiceAdd Implements IMsgSetRequest.AppendInvoiceAddRq
        Return Append(New Txn(New XElement("Invoice"), True))
    End Function

    Public Function AppendSalesOrderAddRq() As ISalesOrderAdd Implements IMsgSetRequest.AppendSalesOrderAddRq
        Return Append(New Txn(New XElement("SalesOrder"), True))
    End Function

    Public Function AppendSalesReceiptAddRq() As ISalesReceiptAdd Implements IMsgSetRequest.AppendSalesReceiptAddRq
        Return Append(New Txn(New XElement("SalesReceipt"), True))
    End Function

    Public Function AppendTxnDisplayModRq() As ITxnDisplayMod Implements IMsgSetRequest.AppendTxnDisplayModRq
        Return Append(New TxnDisplayMod)
    End Function

End Class

''' <summary>
''' A query for one kind of record (the element's name). The filters set become the element's
''' attributes and children: ActiveStatus, ListID, AccountType, IncludeLineItems and
''' ListIDWithChildren.
''' </summary>
Friend Class Query
    Inherits XmlBound
    Implements ICustomerQuery, IORCustomerListQuery, ICustomerListFilter, IListID, IItemNonInventoryQuery,
        IItemInventoryQuery, IItemServiceQuery, IItemOtherChargeQuery, IItemSubtotalQuery, IShipMethodQuery,
        ISalesRepQuery, IPaymentMethodQuery, IStandardTermsQuery, ITemplateQuery, IORListQuery, IListFilter,
        IAccountQuery, IORAccountListQuery, IAccountListFilter, IENAccountTypeList, IInvoiceQuery, IORInvoiceQuery,
        IInvoiceFilter, ISalesOrderQuery, IORTxnNoAccountQuery, ITxnFilterNoAccount, ISalesReceiptQuery, IORTxnQuery,
        ITxnFilter, IEntityFilter, IOREntityFilter

    Private ReadOnly mAnswerType As Type

    Friend Sub New(ByVal kind As String, ByVal answerType As Type)
        MyBase.New(New XElement(kind), True)
        mAnswerType = answerType
    End Sub

    ''' <summary>A new, empty list for the answer, so a message set can be sent again.</summary>
    Friend Function NewAnswer() As AnswerList
        NewAnswer = Activator.CreateInstance(mAnswerType)
        NewAnswer.ObjectType = [Enum].Parse(GetType(ENObjectType), "ot" & Element.Name.LocalName & "RetList")
    End Function

    ''' <summary>
    ''' Here every nested part of a query (this OR object, its ListIDList and filters, down to
    ''' EntityFilter) returns the query itself, so all that is set lands on one element, unlike
    ''' QBFC, where each of these parts is a separate object. When ListIDs and filters are both set
    ''' here, QBSessionManager answers by the ListIDs and ignores the filters.
    ''' </summary>
    Public ReadOnly Property ORCustomerListQuery As IORCustomerListQuery Implements ICustomerQuery.ORCustomerListQuery
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ListIDList As IListID Implements IORCustomerListQuery.ListIDList
        Get
            Return Me
        End Get
    End Property

    Public Sub AddListID(ByVal val As String) Implements IListID.Add
        Element.Add(New XElement("ListID", val))
    End Sub

    Public ReadOnly Property CustomerListFilter As ICustomerListFilter Implements IORCustomerListQuery.CustomerListFilter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ORListQuery As IORListQuery Implements IItemNonInventoryQuery.ORListQuery,
        IItemInventoryQuery.ORListQuery, IItemServiceQuery.ORListQuery, IItemOtherChargeQuery.ORListQuery,
        IItemSubtotalQuery.ORListQuery, IShipMethodQuery.ORListQuery, ISalesRepQuery.ORListQuery,
        IPaymentMethodQuery.ORListQuery, IStandardTermsQuery.ORListQuery, ITemplateQuery.ORListQuery
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ListFilter As IListFilter Implements IORListQuery.ListFilter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ActiveStatus As IQBENActiveStatusType Implements ICustomerListFilter.ActiveStatus,
        IListFilter.ActiveStatus, IAccountListFilter.ActiveStatus
        Get
            Return Field("ActiveStatus")
        End Get
    End Property

    Public ReadOnly Property ORAccountListQuery As IORAccountListQuery Implements IAccountQuery.ORAccountListQuery
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property AccountListFilter As IAccountListFilter Implements IORAccountListQuery.AccountListFilter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property AccountTypeList As IENAccountTypeList Implements IAccountListFilter.AccountTypeList
        Get
            Return Me
        End Get
    End Property

    ''' <summary>Kept as the company file writes it: atBank is "Bank".</summary>
    Public Sub AddAccountType(ByVal val As ENAccountType) Implements IENAccountTypeList.Add
        Element.Add(New XElement("AccountType", val.ToString.Substring(2)))
    End Sub

    Public ReadOnly Property IncludeLineItems As IQBBoolType Implements IInvoiceQuery.IncludeLineItems,
        ISalesOrderQuery.IncludeLineItems, ISalesReceiptQuery.IncludeLineItems
        Get
            Return Field("IncludeLineItems")
        End Get
    End Property

    Public ReadOnly Property ORInvoiceQuery As IORInvoiceQuery Implements IInvoiceQuery.ORInvoiceQuery
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property InvoiceFilter As IInvoiceFilter Implements IORInvoiceQuery.InvoiceFilter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ORTxnNoAccountQuery As IORTxnNoAccountQuery Implements ISalesOrderQuery.ORTxnNoAccountQuery
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property TxnFilterNoAccount As ITxnFilterNoAccount Implements IORTxnNoAccountQuery.TxnFilterNoAccount
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ORTxnQuery As IORTxnQuery Implements ISalesReceiptQuery.ORTxnQuery
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property TxnFilter As ITxnFilter Implements IORTxnQuery.TxnFilter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property EntityFilter As IEntityFilter Implements IInvoiceFilter.EntityFilter,
        ITxnFilterNoAccount.EntityFilter, ITxnFilter.EntityFilter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property OREntityFilter As IOREntityFilter Implements IEntityFilter.OREntityFilter
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ListIDWithChildren As IQBIDType Implements IOREntityFilter.ListIDWithChildren
        Get
            Return Field("ListIDWithChildren")
        End Get
    End Property

End Class

Friend Class TxnDisplayMod
    Inherits XmlBound
    Implements ITxnDisplayMod

    Friend Sub New()
        MyBase.New(New XElement("TxnDisplayMod"), True)
    End Sub

    Public ReadOnly Property TxnDisplayModType As IQBENTxnDisplayModTypeType Implements ITxnDisplayMod.TxnDisplayModType
        Get
            Return Field("TxnDisplayModType")
        End Get
    End Property

    Public ReadOnly Property TxnID As IQBIDType Implements ITxnDisplayMod.TxnID
        Get
            Return Field("TxnID")
        End Get
    End Property

End Class

''' <summary>The answer to one request. Status 0 is success, 1 a query that found nothing.</summary>
Friend Class Response
    Implements IResponse

    Private ReadOnly mStatusCode As Integer
    Private ReadOnly mStatusMessage As String
    Private ReadOnly mType As String
    Private ReadOnly mDetail As IQBBase

    ''' <summary>responseType names the ENResponseType member, e.g. "rtInvoiceAddRs".</summary>
    Friend Sub New(ByVal statusCode As Integer, ByVal statusMessage As String, ByVal responseType As String, ByVal detail As IQBBase)
        mStatusCode = statusCode
        mStatusMessage = statusMessage
        mType = CInt([Enum].Parse(GetType(ENResponseType), responseType)).ToString
        mDetail = detail
    End Sub

    Public ReadOnly Property StatusCode As Integer Implements IResponse.StatusCode
        Get
            Return mStatusCode
        End Get
    End Property

    Public ReadOnly Property StatusMessage As String Implements IResponse.StatusMessage
        Get
            Return mStatusMessage
        End Get
    End Property

    Public ReadOnly Property Type As IQBENResponseTypeType Implements IResponse.Type
        Get
            Return QBValue.Constant(mType)
        End Get
    End Property

    Public ReadOnly Property Detail As IQBBase Implements IResponse.Detail
        Get
            Return mDetail
        End Get
    End Property

End Class

Friend Class MsgSetResponse
    Implements IMsgSetResponse, IResponseList

    Friend ReadOnly Responses As New List(Of IResponse)

    Public ReadOnly Property ResponseList As IResponseList Implements IMsgSetResponse.ResponseList
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IResponseList.Count
        Get
            Return Responses.Count
        End Get
    End Property

    Public Function GetAt(ByVal index As Integer) As IResponse Implements IResponseList.GetAt
        Return Responses(index)
    End Function

End Class
