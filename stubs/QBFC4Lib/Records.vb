' Stands in for the QuickBooks SDK (QBFC4Lib) objects that carry data: values, references,
' addresses, list entries, transactions and their lines. Each is seen through the XML element that
' holds it in the company file, or, for a request being built, in the element it fills.

''' <summary>
''' One field: an attribute of an element, kept as text (numbers invariant, dates as yyyy-MM-dd,
''' enums as their number). Setting "" removes the attribute, since the program sends "" for the
''' fields it leaves empty.
''' </summary>
Friend Class QBValue
    Implements IQBStringType, IQBIDType, IQBDateType, IQBPriceType, IQBPercentType, IQBAmountType, IQBQuanType,
        IQBBoolType, IQBENActiveStatusType, IQBENTxnDisplayModTypeType, IQBENResponseTypeType, IQBENObjectTypeType

    Private ReadOnly mElement As XElement
    Private ReadOnly mName As String

    Friend Sub New(ByVal element As XElement, ByVal name As String)
        mElement = element
        mName = name
    End Sub

    ''' <summary>A value of no record, such as the type of an answer.</summary>
    Friend Shared Function Constant(ByVal text As String) As QBValue
        Constant = New QBValue(New XElement("Value"), "Value")
        Constant.Store(text)
    End Function

    Private Function Text() As String
        Return mElement.Attribute(mName)?.Value
    End Function

    Private Sub Store(ByVal text As String)
        mElement.SetAttributeValue(mName, If(text = "", Nothing, text))
    End Sub

    Public Function GetString() As String Implements IQBStringType.GetValue, IQBIDType.GetValue
        Return Text()
    End Function

    Public Function GetDate() As Date Implements IQBDateType.GetValue
        Return Date.Parse(Text(), CultureInfo.InvariantCulture)
    End Function

    Public Function GetDouble() As Double Implements IQBPriceType.GetValue, IQBPercentType.GetValue
        Return Double.Parse(Text(), CultureInfo.InvariantCulture)
    End Function

    Public Function GetBoolean() As Boolean Implements IQBBoolType.GetValue
        Return Text() = "true"
    End Function

    Public Function GetResponseType() As ENResponseType Implements IQBENResponseTypeType.GetValue
        Return CInt(Text())
    End Function

    Public Function GetObjectType() As ENObjectType Implements IQBENObjectTypeType.GetValue
        Return CInt(Text())
    End Function

    Public Sub SetString(ByVal val As String) Implements IQBStringType.SetValue, IQBIDType.SetValue
        Store(val)
    End Sub

    Public Sub SetDate(ByVal val As Date) Implements IQBDateType.SetValue
        Store(val.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetDouble(ByVal val As Double) Implements IQBAmountType.SetValue, IQBQuanType.SetValue
        Store(val.ToString("R", CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetBoolean(ByVal val As Boolean) Implements IQBBoolType.SetValue
        Store(If(val, "true", "false"))
    End Sub

    Public Sub SetActiveStatus(ByVal val As ENActiveStatus) Implements IQBENActiveStatusType.SetValue
        Store(CInt(val).ToString)
    End Sub

    Public Sub SetDisplayModType(ByVal val As ENTxnDisplayModType) Implements IQBENTxnDisplayModTypeType.SetValue
        Store(CInt(val).ToString)
    End Sub

End Class

''' <summary>
''' A record seen through its element. In an answer an absent field or part is Nothing; in a
''' request being built (Building) every field exists, and parts are added as they are asked for.
''' </summary>
Friend MustInherit Class XmlBound

    Friend ReadOnly Element As XElement
    Protected ReadOnly Building As Boolean

    Protected Sub New(ByVal element As XElement, ByVal building As Boolean)
        Me.Element = element
        Me.Building = building
    End Sub

    Protected Function Field(ByVal name As String) As QBValue
        If Building OrElse Element.Attribute(name) IsNot Nothing Then Return New QBValue(Element, name)
        Return Nothing
    End Function

    Protected Function Part(ByVal name As String) As XElement
        Part = Element.Element(name)
        If Part Is Nothing AndAlso Building Then
            Part = New XElement(name)
            Element.Add(Part)
        End If
    End Function

    Protected Function Ref(ByVal name As String) As IQBBaseRef
        Dim e As XElement = Part(name)
        Return If(e Is Nothing, Nothing, New QBRef(e, Building))
    End Function

    Protected Function Address(ByVal name As String) As IAddress
        Dim e As XElement = Part(name)
        Return If(e Is Nothing, Nothing, New QBAddress(e, Building))
    End Function

End Class

''' <summary>A reference to a list entry by ListID, e.g. &lt;CustomerRef ListID="..."/&gt;.</summary>
Friend Class QBRef
    Inherits XmlBound
    Implements IQBBaseRef

    Friend Sub New(ByVal element As XElement, ByVal building As Boolean)
        MyBase.New(element, building)
    End Sub

    Public ReadOnly Property ListID As IQBIDType Implements IQBBaseRef.ListID
        Get
            Return Field("ListID")
        End Get
    End Property

    Public ReadOnly Property FullName As IQBStringType Implements IQBBaseRef.FullName
        Get
            Return Field("FullName")
        End Get
    End Property

End Class

Friend Class QBAddress
    Inherits XmlBound
    Implements IAddress

    Friend Sub New(ByVal element As XElement, ByVal building As Boolean)
        MyBase.New(element, building)
    End Sub

    Public ReadOnly Property Addr1 As IQBStringType Implements IAddress.Addr1
        Get
            Return Field("Addr1")
        End Get
    End Property

    Public ReadOnly Property Addr2 As IQBStringType Implements IAddress.Addr2
        Get
            Return Field("Addr2")
        End Get
    End Property

    Public ReadOnly Property Addr3 As IQBStringType Implements IAddress.Addr3
        Get
            Return Field("Addr3")
        End Get
    End Property

    Public ReadOnly Property Addr4 As IQBStringType Implements IAddress.Addr4
        Get
            Return Field("Addr4")
        End Get
    End Property

    Public ReadOnly Property City As IQBStringType Implements IAddress.City
        Get
            Return Field("City")
        End Get
    End Property

    Public ReadOnly Property State As IQBStringType Implements IAddress.State
        Get
            Return Field("State")
        End Get
    End Property

    Public ReadOnly Property PostalCode As IQBStringType Implements IAddress.PostalCode
        Get
            Return Field("PostalCode")
        End Get
    End Property

    Public ReadOnly Property Country As IQBStringType Implements IAddress.Country
        Get
            Return Field("Country")
        End Get
    End Property

End Class

''' <summary>
''' A list entry: customer, item, ship method, sales rep, payment method, terms, template or
''' account. An item answers for its own sale part: Desc/Price make SalesOrPurchase, SalesDesc/
''' SalesPrice make SalesAndPurchase.
''' </summary>
Friend Class ListRet
    Inherits XmlBound
    Implements ICustomerRet, IItemNonInventoryRet, IItemInventoryRet, IItemServiceRet, IItemOtherChargeRet,
        IItemSubtotalRet, IShipMethodRet, ISalesRepRet, IPaymentMethodRet, IStandardTermsRet, ITemplateRet, IAccountRet,
        IORSalesPurchase, ISalesOrPurchase, ISalesAndPurchase, IORPrice

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element, False)
    End Sub

    Public ReadOnly Property ListID As IQBIDType Implements ICustomerRet.ListID, IItemNonInventoryRet.ListID,
        IItemInventoryRet.ListID, IItemServiceRet.ListID, IItemOtherChargeRet.ListID, IItemSubtotalRet.ListID,
        IShipMethodRet.ListID, ISalesRepRet.ListID, IPaymentMethodRet.ListID, IStandardTermsRet.ListID,
        ITemplateRet.ListID, IAccountRet.ListID
        Get
            Return Field("ListID")
        End Get
    End Property

    Public ReadOnly Property Name As IQBStringType Implements IItemSubtotalRet.Name, IShipMethodRet.Name,
        IPaymentMethodRet.Name, IStandardTermsRet.Name, ITemplateRet.Name, IAccountRet.Name
        Get
            Return Field("Name")
        End Get
    End Property

    ''' <summary>The names from the top parent down, joined by ":", e.g. "Acme:Warehouse".</summary>
    Public ReadOnly Property FullName As IQBStringType Implements ICustomerRet.FullName, IItemNonInventoryRet.FullName,
        IItemInventoryRet.FullName, IItemServiceRet.FullName, IItemOtherChargeRet.FullName
        Get
            If Element.@Name Is Nothing Then Return Nothing
            Return QBValue.Constant(Path(Element))
        End Get
    End Property

    Private Shared Function Path(ByVal e As XElement) As String
        ' In this stub the full name is built from the Parent attribute: each step finds the
        ' sibling element of the same name whose ListID equals it and joins the names top down.
        ' QuickBooks instead returns FullName as a stored field of the list entry. An entry with
        ' no Parent, or whose Parent matches no sibling, starts the path, so a child named
        ' "Warehouse" whose Parent is the ListID of a top-level "Acme" gives "Acme:Warehouse".
        Dim parent As XElement = e.Parent.Elements(e.Name).FirstOrDefault(Function(p) p.@ListID = e.@Parent)
        Return If(parent Is Nothing, "", Path(parent) & ":") & e.@Name
    End Function

    Public ReadOnly Property BillAddress As IAddress Implements ICustomerRet.BillAddress
        Get
            Return Address("BillAddress")
        End Get
    End Property

    Public ReadOnly Property ShipAddress As IAddress Implements ICustomerRet.ShipAddress
        Get
            Return Address("ShipAddress")
        End Get
    End Property

    Public ReadOnly Property SalesRepEntityRef As IQBBaseRef Implements ISalesRepRet.SalesRepEntityRef
        Get
            Return Ref("SalesRepEntityRef")
        End Get
    End Property

    Public ReadOnly Property ORSalesPurchase As IORSalesPurchase Implements IItemNonInventoryRet.ORSalesPurchase,
        IItemServiceRet.ORSalesPurchase, IItemOtherChargeRet.ORSalesPurchase
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SalesOrPurchase As ISalesOrPurchase Implements IORSalesPurchase.SalesOrPurchase
        Get
            Return If(Element.@Desc Is Nothing AndAlso Element.@Price Is Nothing, Nothing, Me)
        End Get
    End Property

    Public ReadOnly Property SalesAndPurchase As ISalesAndPurchase Implements IORSalesPurchase.SalesAndPurchase
        Get
            Return If(Element.@SalesDesc Is Nothing AndAlso Element.@SalesPrice Is Nothing, Nothing, Me)
        End Get
    End Property

    Public ReadOnly Property Desc As IQBStringType Implements ISalesOrPurchase.Desc
        Get
            Return Field("Desc")
        End Get
    End Property

    Public ReadOnly Property ORPrice As IORPrice Implements ISalesOrPurchase.ORPrice
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Price As IQBPriceType Implements IORPrice.Price
        Get
            Return Field("Price")
        End Get
    End Property

    Public ReadOnly Property SalesDesc As IQBStringType Implements ISalesAndPurchase.SalesDesc, IItemInventoryRet.SalesDesc
        Get
            Return Field("SalesDesc")
        End Get
    End Property

    Public ReadOnly Property SalesPrice As IQBPriceType Implements ISalesAndPurchase.SalesPrice, IItemInventoryRet.SalesPrice
        Get
            Return Field("SalesPrice")
        End Get
    End Property

    Public ReadOnly Property ItemDesc As IQBStringType Implements IItemSubtotalRet.ItemDesc
        Get
            Return Field("ItemDesc")
        End Get
    End Property

End Class

''' <summary>
''' An invoice, sales order or sales receipt (the element's name says which). An add request
''' fills a new element through the ...Add members; answers read it through the ...Ret members,
''' with the lines only when the query asked for them.
''' </summary>
Friend Class Txn
    Inherits XmlBound
    Implements IInvoiceRet, ISalesOrderRet, ISalesReceiptRet, IInvoiceAdd, ISalesOrderAdd, ISalesReceiptAdd,
        IORInvoiceLineAddList, IORSalesOrderLineAddList, IORSalesReceiptLineAddList

    Private ReadOnly mWithLines As Boolean

    Friend Sub New(ByVal element As XElement, ByVal building As Boolean, Optional ByVal withLines As Boolean = True)
        MyBase.New(element, building)
        mWithLines = withLines
    End Sub

    Public ReadOnly Property Type As IQBENObjectTypeType Implements IQBBase.Type
        Get
            Return QBValue.Constant(CInt([Enum].Parse(GetType(ENObjectType), "ot" & Element.Name.LocalName & "Ret")).ToString)
        End Get
    End Property

    Public ReadOnly Property TxnID As IQBIDType Implements IInvoiceRet.TxnID, ISalesOrderRet.TxnID, ISalesReceiptRet.TxnID
        Get
            Return Field("TxnID")
        End Get
    End Property

    Public ReadOnly Property TxnDate As IQBDateType Implements IInvoiceRet.TxnDate, ISalesOrderRet.TxnDate,
        ISalesReceiptRet.TxnDate, IInvoiceAdd.TxnDate, ISalesOrderAdd.TxnDate, ISalesReceiptAdd.TxnDate
        Get
            Return Field("TxnDate")
        End Get
    End Property

    Public ReadOnly Property RefNumber As IQBStringType Implements IInvoiceRet.RefNumber, ISalesOrderRet.RefNumber,
        ISalesReceiptRet.RefNumber, IInvoiceAdd.RefNumber, ISalesOrderAdd.RefNumber, ISalesReceiptAdd.RefNumber
        Get
            Return Field("RefNumber")
        End Get
    End Property

    Public ReadOnly Property ORInvoiceLineRetList As IORInvoiceLineRetList Implements IInvoiceRet.ORInvoiceLineRetList
        Get
            Return Lines(New InvoiceLineRetList)
        End Get
    End Property

    Public ReadOnly Property ORSalesOrderLineRetList As IORSalesOrderLineRetList Implements ISalesOrderRet.ORSalesOrderLineRetList
        Get
            Return Lines(New SalesOrderLineRetList)
        End Get
    End Property

    Public ReadOnly Property ORSalesReceiptLineRetList As IORSalesReceiptLineRetList Implements ISalesReceiptRet.ORSalesReceiptLineRetList
        Get
            Return Lines(New SalesReceiptLineRetList)
        End Get
    End Property

    Private Function Lines(Of L As AnswerList)(ByVal list As L) As L
        If Not mWithLines Then Return Nothing
        For Each e As XElement In Element.<Line>
            list.AddItem(New Line(e, False))
        Next
        Return list
    End Function

    Public ReadOnly Property CustomerRef As IQBBaseRef Implements IInvoiceAdd.CustomerRef, ISalesOrderAdd.CustomerRef,
        ISalesReceiptAdd.CustomerRef
        Get
            Return Ref("CustomerRef")
        End Get
    End Property

    Public ReadOnly Property BillAddress As IAddress Implements IInvoiceAdd.BillAddress, ISalesOrderAdd.BillAddress,
        ISalesReceiptAdd.BillAddress
        Get
            Return Address("BillAddress")
        End Get
    End Property

    Public ReadOnly Property ShipAddress As IAddress Implements IInvoiceAdd.ShipAddress, ISalesOrderAdd.ShipAddress,
        ISalesReceiptAdd.ShipAddress
        Get
            Return Address("ShipAddress")
        End Get
    End Property

    Public ReadOnly Property PONumber As IQBStringType Implements IInvoiceAdd.PONumber, ISalesOrderAdd.PONumber
        Get
            Return Field("PONumber")
        End Get
    End Property

    Public ReadOnly Property TermsRef As IQBBaseRef Implements IInvoiceAdd.TermsRef, ISalesOrderAdd.TermsRef
        Get
            Return Ref("TermsRef")
        End Get
    End Property

    Public ReadOnly Property SalesRepRef As IQBBaseRef Implements IInvoiceAdd.SalesRepRef, ISalesOrderAdd.SalesRepRef,
        ISalesReceiptAdd.SalesRepRef
        Get
            Return Ref("SalesRepRef")
        End Get
    End Property

    Public ReadOnly Property ShipDate As IQBDateType Implements IInvoiceAdd.ShipDate, ISalesOrderAdd.ShipDate,
        ISalesReceiptAdd.ShipDate
        Get
            Return Field("ShipDate")
        End Get
    End Property

    Public ReadOnly Property ShipMethodRef As IQBBaseRef Implements IInvoiceAdd.ShipMethodRef, ISalesOrderAdd.ShipMethodRef,
        ISalesReceiptAdd.ShipMethodRef
        Get
            Return Ref("ShipMethodRef")
        End Get
    End Property

    Public ReadOnly Property CheckNumber As IQBStringType Implements ISalesReceiptAdd.CheckNumber
        Get
            Return Field("CheckNumber")
        End Get
    End Property

    Public ReadOnly Property FOB As IQBStringType Implements ISalesReceiptAdd.FOB
        Get
            Return Field("FOB")
        End Get
    End Property

    Public ReadOnly Property PaymentMethodRef As IQBBaseRef Implements ISalesReceiptAdd.PaymentMethodRef
        Get
            Return Ref("PaymentMethodRef")
        End Get
    End Property

    Public ReadOnly Property DepositToAccountRef As IQBBaseRef Implements ISalesReceiptAdd.DepositToAccountRef
        Get
            Return Ref("DepositToAccountRef")
        End Get
    End Property

    Public ReadOnly Property ORInvoiceLineAddList As IORInvoiceLineAddList Implements IInvoiceAdd.ORInvoiceLineAddList
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ORSalesOrderLineAddList As IORSalesOrderLineAddList Implements ISalesOrderAdd.ORSalesOrderLineAddList
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ORSalesReceiptLineAddList As IORSalesReceiptLineAddList Implements ISalesReceiptAdd.ORSalesReceiptLineAddList
        Get
            Return Me
        End Get
    End Property

    Public Function AppendInvoiceLine() As IORInvoiceLineAdd Implements IORInvoiceLineAddList.Append
        Return NewLine()
    End Function

    Public Function AppendSalesOrderLine() As IORSalesOrderLineAdd Implements IORSalesOrderLineAddList.Append
        Return NewLine()
    End Function

    Public Function AppendSalesReceiptLine() As IORSalesReceiptLineAdd Implements IORSalesReceiptLineAddList.Append
        Return NewLine()
    End Function

    Private Function NewLine() As Line
        Dim e As New XElement("Line")
        Element.Add(e)
        Return New Line(e, True)
    End Function

End Class

''' <summary>A transaction line: ItemRef, Desc, Quantity, Amount and its price, Rate or RatePercent.</summary>
Friend Class Line
    Inherits XmlBound
    Implements IORInvoiceLineRet, IInvoiceLineRet, IORSalesOrderLineRet, ISalesOrderLineRet, IORSalesReceiptLineRet,
        ISalesReceiptLineRet, IORRate, IORInvoiceLineAdd, IInvoiceLineAdd, IORSalesOrderLineAdd, ISalesOrderLineAdd,
        IORSalesReceiptLineAdd, ISalesReceiptLineAdd

    Friend Sub New(ByVal element As XElement, ByVal building As Boolean)
        MyBase.New(element, building)
    End Sub

    Public ReadOnly Property InvoiceLineRet As IInvoiceLineRet Implements IORInvoiceLineRet.InvoiceLineRet
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SalesOrderLineRet As ISalesOrderLineRet Implements IORSalesOrderLineRet.SalesOrderLineRet
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SalesReceiptLineRet As ISalesReceiptLineRet Implements IORSalesReceiptLineRet.SalesReceiptLineRet
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property InvoiceLineAdd As IInvoiceLineAdd Implements IORInvoiceLineAdd.InvoiceLineAdd
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SalesOrderLineAdd As ISalesOrderLineAdd Implements IORSalesOrderLineAdd.SalesOrderLineAdd
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SalesReceiptLineAdd As ISalesReceiptLineAdd Implements IORSalesReceiptLineAdd.SalesReceiptLineAdd
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ItemRef As IQBBaseRef Implements IInvoiceLineRet.ItemRef, ISalesOrderLineRet.ItemRef,
        ISalesReceiptLineRet.ItemRef, IInvoiceLineAdd.ItemRef, ISalesOrderLineAdd.ItemRef, ISalesReceiptLineAdd.ItemRef
        Get
            Return Ref("ItemRef")
        End Get
    End Property

    Public ReadOnly Property Amount As IQBAmountType Implements IInvoiceLineAdd.Amount, ISalesOrderLineAdd.Amount,
        ISalesReceiptLineAdd.Amount
        Get
            Return Field("Amount")
        End Get
    End Property

    Public ReadOnly Property Quantity As IQBQuanType Implements IInvoiceLineAdd.Quantity, ISalesOrderLineAdd.Quantity,
        ISalesReceiptLineAdd.Quantity
        Get
            Return Field("Quantity")
        End Get
    End Property

    Public ReadOnly Property Desc As IQBStringType Implements IInvoiceLineAdd.Desc, ISalesOrderLineAdd.Desc,
        ISalesReceiptLineAdd.Desc
        Get
            Return Field("Desc")
        End Get
    End Property

    ''' <summary>Nothing for a line without a price, such as a subtotal line.</summary>
    Public ReadOnly Property ORRate As IORRate Implements IInvoiceLineRet.ORRate, ISalesOrderLineRet.ORRate,
        ISalesReceiptLineRet.ORRate
        Get
            Return If(Element.@Rate Is Nothing AndAlso Element.@RatePercent Is Nothing, Nothing, Me)
        End Get
    End Property

    Public ReadOnly Property ortype As ENORRate Implements IORRate.ortype
        Get
            Return If(Element.@Rate Is Nothing, ENORRate.orrRatePercent, ENORRate.orrRate)
        End Get
    End Property

    Public ReadOnly Property Rate As IQBPriceType Implements IORRate.Rate
        Get
            Return Field("Rate")
        End Get
    End Property

    Public ReadOnly Property RatePercent As IQBPercentType Implements IORRate.RatePercent
        Get
            Return Field("RatePercent")
        End Get
    End Property

End Class

''' <summary>An answer list; its Type is the object type it was made for.</summary>
Friend MustInherit Class AnswerList
    Implements IQBBase

    Friend ObjectType As ENObjectType

    Friend MustOverride Sub AddItem(ByVal item As Object)

    Public ReadOnly Property Type As IQBENObjectTypeType Implements IQBBase.Type
        Get
            Return QBValue.Constant(CInt(ObjectType).ToString)
        End Get
    End Property

End Class

Friend Class RetList(Of T)
    Inherits AnswerList
    Implements IQBList(Of T)

    Private ReadOnly mItems As New List(Of T)

    Friend Overrides Sub AddItem(ByVal item As Object)
        mItems.Add(DirectCast(item, T))
    End Sub

    Public ReadOnly Property Count As Integer Implements IQBList(Of T).Count
        Get
            Return mItems.Count
        End Get
    End Property

    Public Function GetAt(ByVal index As Integer) As T Implements IQBList(Of T).GetAt
        Return mItems(index)
    End Function

End Class

Friend Class CustomerRetList : Inherits RetList(Of ICustomerRet) : Implements ICustomerRetList : End Class
Friend Class ItemNonInventoryRetList : Inherits RetList(Of IItemNonInventoryRet) : Implements IItemNonInventoryRetList : End Class
Friend Class ItemInventoryRetList : Inherits RetList(Of IItemInventoryRet) : Implements IItemInventoryRetList : End Class
Friend Class ItemServiceRetList : Inherits RetList(Of IItemServiceRet) : Implements IItemServiceRetList : End Class
Friend Class ItemOtherChargeRetList : Inherits RetList(Of IItemOtherChargeRet) : Implements IItemOtherChargeRetList : End Class
Friend Class ItemSubtotalRetList : Inherits RetList(Of IItemSubtotalRet) : Implements IItemSubtotalRetList : End Class
Friend Class ShipMethodRetList : Inherits RetList(Of IShipMethodRet) : Implements IShipMethodRetList : End Class
Friend Class SalesRepRetList : Inherits RetList(Of ISalesRepRet) : Implements ISalesRepRetList : End Class
Friend Class PaymentMethodRetList : Inherits RetList(Of IPaymentMethodRet) : Implements IPaymentMethodRetList : End Class
Friend Class StandardTermsRetList : Inherits RetList(Of IStandardTermsRet) : Implements IStandardTermsRetList : End Class
Friend Class TemplateRetList : Inherits RetList(Of ITemplateRet) : Implements ITemplateRetList : End Class
Friend Class AccountRetList : Inherits RetList(Of IAccountRet) : Implements IAccountRetList : End Class
Friend Class InvoiceRetList : Inherits RetList(Of IInvoiceRet) : Implements IInvoiceRetList : End Class
Friend Class SalesOrderRetList : Inherits RetList(Of ISalesOrderRet) : Implements ISalesOrderRetList : End Class
Friend Class SalesReceiptRetList : Inherits RetList(Of ISalesReceiptRet) : Implements ISalesReceiptRetList : End Class
Friend Class InvoiceLineRetList : Inherits RetList(Of IORInvoiceLineRet) : Implements IORInvoiceLineRetList : End Class
Friend Class SalesOrderLineRetList : Inherits RetList(Of IORSalesOrderLineRet) : Implements IORSalesOrderLineRetList : End Class
Friend Class SalesReceiptLineRetList : Inherits RetList(Of IORSalesReceiptLineRet) : Implements IORSalesReceiptLineRetList : End Class
