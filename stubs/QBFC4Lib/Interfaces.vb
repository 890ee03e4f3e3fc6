' Stands in for the interfaces of the QuickBooks SDK (QBFC4Lib): the requests the program builds
' and the answers it reads, with only the members it uses.

#Region " Message sets and answers "

''' <summary>
''' Declarations only, with no code behind them: the program appends requests to a message set and
''' reads back a response list whose entries carry a status, a response type and a Detail typed as
''' IQBBase. Each RetList interface below, and each transaction answer, inherits IQBBase, so a
''' Detail can be typed as one of them once its response type is known. Transaction answers reach
''' their lines through nested OR wrappers, and add requests hand out new line entries through
''' Append.
''' </summary>
Public Interface IMsgSetRequest
    Sub ClearRequests()
    ReadOnly Property Attributes As IRqAttributes
    Function AppendCustomerQueryRq() As ICustomerQuery
    Function AppendItemNonInventoryQueryRq() As IItemNonInventoryQuery
    Function AppendItemInventoryQueryRq() As IItemInventoryQuery
    Function AppendItemServiceQueryRq() As IItemServiceQuery
    Function AppendItemOtherChargeQueryRq() As IItemOtherChargeQuery
    Function AppendItemSubtotalQueryRq() As IItemSubtotalQuery
    Function AppendShipMethodQueryRq() As IShipMethodQuery
    Function AppendSalesRepQueryRq() As ISalesRepQuery
    Function AppendPaymentMethodQueryRq() As IPaymentMethodQuery
    Function AppendStandardTermsQueryRq() As IStandardTermsQuery
    Function AppendTemplateQueryRq() As ITemplateQuery
    Function AppendAccountQueryRq() As IAccountQuery
    Function AppendInvoiceQueryRq() As IInvoiceQuery
    Function AppendSalesOrderQueryRq() As ISalesOrderQuery
    Function AppendSalesReceiptQueryRq() As ISalesReceiptQuery
    Function AppendInvoiceAddRq() As IInvoiceAdd
    Function AppendSalesOrderAddRq() As ISalesOrderAdd
    Function AppendSalesReceiptAddRq() As ISalesReceiptAdd
    Function AppendTxnDisplayModRq() As ITxnDisplayMod
End Interface

Public Interface IRqAttributes
    Property OnError As ENRqOnError
End Interface

Public Interface IMsgSetResponse
    ReadOnly Property ResponseList As IResponseList
End Interface

Public Interface IResponseList
    ReadOnly Property Count As Integer
    Function GetAt(ByVal index As Integer) As IResponse
End Interface

Public Interface IResponse
    ReadOnly Property StatusCode As Integer
    ReadOnly Property StatusMessage As String
    ReadOnly Property Type As IQBENResponseTypeType
    ReadOnly Property Detail As IQBBase
End Interface

Public Interface IQBBase
    ReadOnly Property Type As IQBENObjectTypeType
End Interface

''' <summary>Entries 0 To Count - 1 of an answer list.</summary>
Public Interface IQBList(Of T)
    ''' <summary>
    ''' This is a generic base shared by every list answer here; in the COM library no interface is
    ''' generic, and each list interface declares its own Count and GetAt.
    ''' </summary>
    ReadOnly Property Count As Integer
    Function GetAt(ByVal index As Integer) As T
End Interface

#End Region

#Region " Values "

Public Interface IQBStringType
    Function GetValue() As String
    Sub SetValue(ByVal val As String)
End Interface

Public Interface IQBIDType
    Function GetValue() As String
    Sub SetValue(ByVal val As String)
End Interface

Public Interface IQBDateType
    Function GetValue() As Date
    Sub SetValue(ByVal val As Date)
End Interface

Public Interface IQBPriceType
    Function GetValue() As Double
End Interface

Public Interface IQBPercentType
    Function GetValue() As Double
End Interface

Public Interface IQBAmountType
    Sub SetValue(ByVal val As Double)
End Interface

Public Interface IQBQuanType
    Sub SetValue(ByVal val As Double)
End Interface

Public Interface IQBBoolType
    Function GetValue() As Boolean
    Sub SetValue(ByVal val As Boolean)
End Interface

Public Interface IQBIntType
    Function GetValue() As Integer
End Interface

Public Interface IQBENActiveStatusType
    Sub SetValue(ByVal val As ENActiveStatus)
End Interface

Public Interface IQBENTxnDisplayModTypeType
    Sub SetValue(ByVal val As ENTxnDisplayModType)
End Interface

Public Interface IQBENResponseTypeType
    Function GetValue() As ENResponseType
End Interface

Public Interface IQBENObjectTypeType
    Function GetValue() As ENObjectType
End Interface

Public Interface IQBBaseRef
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property FullName As IQBStringType
End Interface

Public Interface IAddress
    ReadOnly Property Addr1 As IQBStringType
    ReadOnly Property Addr2 As IQBStringType
    ReadOnly Property Addr3 As IQBStringType
    ReadOnly Property Addr4 As IQBStringType
    ReadOnly Property City As IQBStringType
    ReadOnly Property State As IQBStringType
    ReadOnly Property PostalCode As IQBStringType
    ReadOnly Property Country As IQBStringType
End Interface

#End Region

#Region " Queries "

Public Interface ICustomerQuery
    ReadOnly Property ORCustomerListQuery As IORCustomerListQuery
End Interface

Public Interface IORCustomerListQuery
    ReadOnly Property ListIDList As IListID
    ReadOnly Property CustomerListFilter As ICustomerListFilter
End Interface

Public Interface IListID
    Sub Add(ByVal val As String)
End Interface

Public Interface ICustomerListFilter
    ReadOnly Property ActiveStatus As IQBENActiveStatusType
End Interface

Public Interface IORListQuery
    ReadOnly Property ListFilter As IListFilter
End Interface

Public Interface IListFilter
    ReadOnly Property ActiveStatus As IQBENActiveStatusType
End Interface

Public Interface IItemNonInventoryQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IItemInventoryQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IItemServiceQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IItemOtherChargeQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IItemSubtotalQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IShipMethodQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface ISalesRepQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IPaymentMethodQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IStandardTermsQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface ITemplateQuery
    ReadOnly Property ORListQuery As IORListQuery
End Interface

Public Interface IAccountQuery
    ReadOnly Property ORAccountListQuery As IORAccountListQuery
End Interface

Public Interface IORAccountListQuery
    ReadOnly Property AccountListFilter As IAccountListFilter
End Interface

Public Interface IAccountListFilter
    ReadOnly Property AccountTypeList As IENAccountTypeList
    ReadOnly Property ActiveStatus As IQBENActiveStatusType
End Interface

Public Interface IENAccountTypeList
    Sub Add(ByVal val As ENAccountType)
End Interface

Public Interface IInvoiceQuery
    ReadOnly Property IncludeLineItems As IQBBoolType
    ReadOnly Property ORInvoiceQuery As IORInvoiceQuery
End Interface

Public Interface IORInvoiceQuery
    ReadOnly Property InvoiceFilter As IInvoiceFilter
End Interface

Public Interface IInvoiceFilter
    ReadOnly Property EntityFilter As IEntityFilter
End Interface

Public Interface ISalesOrderQuery
    ReadOnly Property IncludeLineItems As IQBBoolType
    ReadOnly Property ORTxnNoAccountQuery As IORTxnNoAccountQuery
End Interface

Public Interface IORTxnNoAccountQuery
    ReadOnly Property TxnFilterNoAccount As ITxnFilterNoAccount
End Interface

Public Interface ITxnFilterNoAccount
    ReadOnly Property EntityFilter As IEntityFilter
End Interface

Public Interface ISalesReceiptQuery
    ReadOnly Property IncludeLineItems As IQBBoolType
    ReadOnly Property ORTxnQuery As IORTxnQuery
End Interface

Public Interface IORTxnQuery
    ReadOnly Property TxnFilter As ITxnFilter
End Interface

Public Interface ITxnFilter
    ReadOnly Property EntityFilter As IEntityFilter
End Interface

Public Interface IEntityFilter
    ReadOnly Property OREntityFilter As IOREntityFilter
End Interface

''' <summary>ListIDWithChildren: the customer and every job or sub-customer under it.</summary>
Public Interface IOREntityFilter
    ReadOnly Property ListIDWithChildren As IQBIDType
End Interface

#End Region

#Region " List answers "

Public Interface ICustomerRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property FullName As IQBStringType
    ReadOnly Property BillAddress As IAddress
    ReadOnly Property ShipAddress As IAddress
End Interface

Public Interface IItemNonInventoryRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property FullName As IQBStringType
    ReadOnly Property ORSalesPurchase As IORSalesPurchase
End Interface

Public Interface IItemServiceRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property FullName As IQBStringType
    ReadOnly Property ORSalesPurchase As IORSalesPurchase
End Interface

Public Interface IItemOtherChargeRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property FullName As IQBStringType
    ReadOnly Property ORSalesPurchase As IORSalesPurchase
End Interface

''' <summary>An item sold only, or bought and sold: either part may be Nothing.</summary>
Public Interface IORSalesPurchase
    ReadOnly Property SalesOrPurchase As ISalesOrPurchase
    ReadOnly Property SalesAndPurchase As ISalesAndPurchase
End Interface

Public Interface ISalesOrPurchase
    ReadOnly Property Desc As IQBStringType
    ReadOnly Property ORPrice As IORPrice
End Interface

Public Interface IORPrice
    ReadOnly Property Price As IQBPriceType
End Interface

Public Interface ISalesAndPurchase
    ReadOnly Property SalesDesc As IQBStringType
    ReadOnly Property SalesPrice As IQBPriceType
End Interface

Public Interface IItemInventoryRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property FullName As IQBStringType
    ReadOnly Property SalesDesc As IQBStringType
    ReadOnly Property SalesPrice As IQBPriceType
End Interface

Public Interface IItemSubtotalRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property Name As IQBStringType
    ReadOnly Property ItemDesc As IQBStringType
End Interface

Public Interface IShipMethodRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property Name As IQBStringType
End Interface

Public Interface IPaymentMethodRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property Name As IQBStringType
End Interface

Public Interface IStandardTermsRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property Name As IQBStringType
End Interface

Public Interface ITemplateRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property Name As IQBStringType
End Interface

Public Interface IAccountRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property Name As IQBStringType
End Interface

Public Interface ISalesRepRet
    ReadOnly Property ListID As IQBIDType
    ReadOnly Property SalesRepEntityRef As IQBBaseRef
End Interface

Public Interface ICustomerRetList
    Inherits IQBBase, IQBList(Of ICustomerRet)
End Interface

Public Interface IItemNonInventoryRetList
    Inherits IQBBase, IQBList(Of IItemNonInventoryRet)
End Interface

Public Interface IItemInventoryRetList
    Inherits IQBBase, IQBList(Of IItemInventoryRet)
End Interface

Public Interface IItemServiceRetList
    Inherits IQBBase, IQBList(Of IItemServiceRet)
End Interface

Public Interface IItemOtherChargeRetList
    Inherits IQBBase, IQBList(Of IItemOtherChargeRet)
End Interface

Public Interface IItemSubtotalRetList
    Inherits IQBBase, IQBList(Of IItemSubtotalRet)
End Interface

Public Interface IShipMethodRetList
    Inherits IQBBase, IQBList(Of IShipMethodRet)
End Interface

Public Interface ISalesRepRetList
    Inherits IQBBase, IQBList(Of ISalesRepRet)
End Interface

Public Interface IPaymentMethodRetList
    Inherits IQBBase, IQBList(Of IPaymentMethodRet)
End Interface

Public Interface IStandardTermsRetList
    Inherits IQBBase, IQBList(Of IStandardTermsRet)
End Interface

Public Interface ITemplateRetList
    Inherits IQBBase, IQBList(Of ITemplateRet)
End Interface

Public Interface IAccountRetList
    Inherits IQBBase, IQBList(Of IAccountRet)
End Interface

#End Region

#Region " Transactions "

Public Interface IInvoiceRet
    Inherits IQBBase
    ReadOnly Property TxnID As IQBIDType
    ReadOnly Property TxnDate As IQBDateType
    ReadOnly Property RefNumber As IQBStringType
    ReadOnly Property ORInvoiceLineRetList As IORInvoiceLineRetList
End Interface

Public Interface ISalesOrderRet
    Inherits IQBBase
    ReadOnly Property TxnID As IQBIDType
    ReadOnly Property TxnDate As IQBDateType
    ReadOnly Property RefNumber As IQBStringType
    ReadOnly Property ORSalesOrderLineRetList As IORSalesOrderLineRetList
End Interface

Public Interface ISalesReceiptRet
    Inherits IQBBase
    ReadOnly Property TxnID As IQBIDType
    ReadOnly Property TxnDate As IQBDateType
    ReadOnly Property RefNumber As IQBStringType
    ReadOnly Property ORSalesReceiptLineRetList As IORSalesReceiptLineRetList
End Interface

Public Interface IInvoiceRetList
    Inherits IQBBase, IQBList(Of IInvoiceRet)
End Interface

Public Interface ISalesOrderRetList
    Inherits IQBBase, IQBList(Of ISalesOrderRet)
End Interface

Public Interface ISalesReceiptRetList
    Inherits IQBBase, IQBList(Of ISalesReceiptRet)
End Interface

Public Interface IORInvoiceLineRetList
    Inherits IQBList(Of IORInvoiceLineRet)
End Interface

Public Interface IORSalesOrderLineRetList
    Inherits IQBList(Of IORSalesOrderLineRet)
End Interface

Public Interface IORSalesReceiptLineRetList
    Inherits IQBList(Of IORSalesReceiptLineRet)
End Interface

Public Interface IORInvoiceLineRet
    ReadOnly Property InvoiceLineRet As IInvoiceLineRet
End Interface

Public Interface IORSalesOrderLineRet
    ReadOnly Property SalesOrderLineRet As ISalesOrderLineRet
End Interface

Public Interface IORSalesReceiptLineRet
    ReadOnly Property SalesReceiptLineRet As ISalesReceiptLineRet
End Interface

Public Interface IInvoiceLineRet
    ReadOnly Property ItemRef As IQBBaseRef
    ReadOnly Property ORRate As IORRate
End Interface

Public Interface ISalesOrderLineRet
    ReadOnly Property ItemRef As IQBBaseRef
    ReadOnly Property ORRate As IORRate
End Interface

Public Interface ISalesReceiptLineRet
    ReadOnly Property ItemRef As IQBBaseRef
    ReadOnly Property ORRate As IORRate
End Interface

''' <summary>The line's price: Rate when ortype is orrRate, RatePercent when orrRatePercent.</summary>
Public Interface IORRate
    ReadOnly Property ortype As ENORRate
    ReadOnly Property Rate As IQBPriceType
    ReadOnly Property RatePercent As IQBPercentType
End Interface

Public Interface IInvoiceAdd
    ReadOnly Property CustomerRef As IQBBaseRef
    ReadOnly Property TxnDate As IQBDateType
    ReadOnly Property RefNumber As IQBStringType
    ReadOnly Property BillAddress As IAddress
    ReadOnly Property ShipAddress As IAddress
    ReadOnly Property PONumber As IQBStringType
    ReadOnly Property TermsRef As IQBBaseRef
    ReadOnly Property SalesRepRef As IQBBaseRef
    ReadOnly Property ShipDate As IQBDateType
    ReadOnly Property ShipMethodRef As IQBBaseRef
    ReadOnly Property ORInvoiceLineAddList As IORInvoiceLineAddList
End Interface

Public Interface ISalesOrderAdd
    ReadOnly Property CustomerRef As IQBBaseRef
    ReadOnly Property TxnDate As IQBDateType
    ReadOnly Property RefNumber As IQBStringType
    ReadOnly Property BillAddress As IAddress
    ReadOnly Property ShipAddress As IAddress
    ReadOnly Property PONumber As IQBStringType
    ReadOnly Property TermsRef As IQBBaseRef
    ReadOnly Property SalesRepRef As IQBBaseRef
    ReadOnly Property ShipDate As IQBDateType
    ReadOnly Property ShipMethodRef As IQBBaseRef
    ReadOnly Property ORSalesOrderLineAddList As IORSalesOrderLineAddList
End Interface

Public Interface ISalesReceiptAdd
    ReadOnly Property CustomerRef As IQBBaseRef
    ReadOnly Property TxnDate As IQBDateType
    ReadOnly Property RefNumber As IQBStringType
    ReadOnly Property BillAddress As IAddress
    ReadOnly Property ShipAddress As IAddress
    ReadOnly Property CheckNumber As IQBStringType
    ReadOnly Property FOB As IQBStringType
    ReadOnly Property PaymentMethodRef As IQBBaseRef
    ReadOnly Property DepositToAccountRef As IQBBaseRef
    ReadOnly Property SalesRepRef As IQBBaseRef
    ReadOnly Property ShipDate As IQBDateType
    ReadOnly Property ShipMethodRef As IQBBaseRef
    ReadOnly Property ORSalesReceiptLineAddList As IORSalesReceiptLineAddList
End Interface

Public Interface IORInvoiceLineAddList
    Function Append() As IORInvoiceLineAdd
End Interface

Public Interface IORSalesOrderLineAddList
    Function Append() As IORSalesOrderLineAdd
End Interface

Public Interface IORSalesReceiptLineAddList
    Function Append() As IORSalesReceiptLineAdd
End Interface

Public Interface IORInvoiceLineAdd
    ReadOnly Property InvoiceLineAdd As IInvoiceLineAdd
End Interface

Public Interface IORSalesOrderLineAdd
    ReadOnly Property SalesOrderLineAdd As ISalesOrderLineAdd
End Interface

Public Interface IORSalesReceiptLineAdd
    ReadOnly Property SalesReceiptLineAdd As ISalesReceiptLineAdd
End Interface

Public Interface IInvoiceLineAdd
    ReadOnly Property ItemRef As IQBBaseRef
    ReadOnly Property Amount As IQBAmountType
    ReadOnly Property Quantity As IQBQuanType
    ReadOnly Property Desc As IQBStringType
End Interface

Public Interface ISalesOrderLineAdd
    ReadOnly Property ItemRef As IQBBaseRef
    ReadOnly Property Amount As IQBAmountType
    ReadOnly Property Quantity As IQBQuanType
    ReadOnly Property Desc As IQBStringType
End Interface

Public Interface ISalesReceiptLineAdd
    ReadOnly Property ItemRef As IQBBaseRef
    ReadOnly Property Amount As IQBAmountType
    ReadOnly Property Quantity As IQBQuanType
    ReadOnly Property Desc As IQBStringType
End Interface

''' <summary>Asks QuickBooks to show the transaction that TxnID names.</summary>
Public Interface ITxnDisplayMod
    ReadOnly Property TxnDisplayModType As IQBENTxnDisplayModTypeType
    ReadOnly Property TxnID As IQBIDType
End Interface

#End Region
