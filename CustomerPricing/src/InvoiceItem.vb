Option Explicit On

Imports Observer

' Object with only Child parents
<Serializable()> Public Class InvoiceItem
    'Contains InvoiceLine from either a Refund, Sales Receipt, ACH or Invoice
    ' Since Parent of InvoiceItem will always be a child, InvoiceItem will be "marked" as a child.
    Inherits CSLA.ActiveBusinessBase

    ''' <summary>
    ''' Holds one line of an invoice, sales receipt, refund or ACH transaction: item ID, type,
    ''' quantity, unit amount, description and a fixed order number. Each setter stores the
    ''' value and raises PropertyChange only when the value really differs, so the owning
    ''' Invoice reacts once per actual change. When it sees a new ItemID, the Invoice fills in
    ''' the type, price and description, and it compares Amount changes with the customer's
    ''' price list. Total is worked out on each read as Qty times Amount. Lines are made only
    ''' through NewInvoiceItem, and equality is built from the ItemID and the order number so
    ''' that a line can be found in its collection.
    ''' </summary>
    Private mItemID As String = ""
    ''' <summary>
    ''' Starts at 1, so a line whose quantity is never set totals to its Amount: an Amount of
    ''' 12.5 gives a Total of 12.5.
    ''' </summary>
    Private mQty As Double = 1
    Private mAmount As Double = 0
    Private mDescription As String = ""
    ''' <summary>
    ''' Set only by the constructor and not exposed as a property; it tells apart two lines that
    ''' share an ItemID in ToString and Equals, for example "ABC - 1" and "ABC - 2".
    ''' </summary>
    Private mItemOrder As Integer = 0
    ''' <summary>
    ''' New lines count as OtherCharge until a type is assigned; the owning Invoice sets the
    ''' real type from the product list when the ItemID changes.
    ''' </summary>
    Private mItemType As Structures.ProductType = Structures.ProductType.OtherCharge

    Public Property ItemID() As String
        Get
            Return mItemID
        End Get
        Set(ByVal Value As String)
            ' Check if is different and not = "" Newly Created Row
            If Value <> mItemID AndAlso Value > "" Then
                ' Any non-empty string compares greater than "", so once an ID is set it can
                ' never be cleared back to blank; Invoice.Update skips lines whose ID was
                ' never set.
                mItemID = Value
                PropertyChange("ItemID", Value)
            End If
        End Set
    End Property
    Public Property ItemType() As Structures.ProductType
        Get
            Return mItemType
        End Get
        Set(ByVal Value As Structures.ProductType)
            If Value <> mItemType Then
                mItemType = value
                PropertyChange("ItemType", Value)
            End If
        End Set
    End Property
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal Value As String)
            ' Check if is different
            If Value <> mDescription Then
                mDescription = Value
                PropertyChange("Description", Value)
            End If
        End Set
    End Property
    Public Property Qty() As Double
        Get
            Return mQty
        End Get
        Set(ByVal Value As Double)
            If Value <> mQty Then
                mQty = Value
                PropertyChange("Qty", Value)
            End If
        End Set
    End Property
    Public Property Amount() As Double
        Get
            Return mAmount
        End Get
        Set(ByVal Value As Double)
            If Value <> mAmount Then
                mAmount = Value
                PropertyChange("Amount", Value)
            End If
        End Set
    End Property
    Public ReadOnly Property Total() As Double
        Get
            ' Worked out on every read, so it always follows Qty and Amount and has no change
            ' event of its own: Qty 3 and Amount 2.5 give 7.5.
            Return mQty * mAmount
        End Get
    End Property

    ' Override because IndexOf or Contains will fail for "Items" without it
    Overrides Function ToString() As String
        ' Always try toString to use more meaningful descriptor
        Return mItemID & " - " & mItemOrder.ToString
    End Function


    ' Overloaded Operator = to compare two objects(Must Implement New and GetHashCode)
    ' Now can check if InvoiceItems(1) = InvoiceItems(2)
    ' Or InvoiceItems.IndexOf(InvoiceItems(1))
    Overloads Shared Function Equals(ByVal objA As Object, ByVal objB As Object) As Boolean
        ' Check if object types are correct and then call actual equals routine
        Return (TypeOf objA Is InvoiceItem) AndAlso (TypeOf objB Is InvoiceItem) AndAlso DirectCast(objA, InvoiceItem).Equals(DirectCast(objB, InvoiceItem))
    End Function
    ''' <summary>
    ''' TypeOf is False for Nothing and for other types, so those compare unequal instead of
    ''' failing the cast.
    ''' </summary>
    Overloads Overrides Function Equals(ByVal InvoiceItem As Object) As Boolean
        ' Check if object types are correct and then call actual equals routine
        Return (TypeOf (InvoiceItem) Is InvoiceItem) AndAlso Me.Equals(DirectCast(InvoiceItem, InvoiceItem))
    End Function
    ''' <summary>
    ''' Two lines are equal when both the ItemID and the order number match; Qty, Amount,
    ''' Description and type play no part.
    ''' </summary>
    Overloads Function Equals(ByVal InvoiceItem As InvoiceItem) As Boolean
        ' Use ToString to show equality of objects
        Return (ToString() = InvoiceItem.ToString)
    End Function
    Overrides Function GetHashCode() As Integer
        ' Hashes on ItemID alone, so lines that are equal by ID and order share a hash; the
        ' hash changes whenever ItemID is set.
        Return mItemID.GetHashCode
    End Function


    '****************************************************************************************
    'Provide Factory Methods
    '****************************************************************************************
    Friend Overloads Shared Function NewInvoiceItem(ByVal OrderItem As Integer) As InvoiceItem
        Return New InvoiceItem(OrderItem)
    End Function
    ''' <summary>
    ''' MarkAsChild runs before anything else, so CSLA treats the line as owned by its
    ''' collection and not as an object saved on its own.
    ''' </summary>
    Private Sub New(ByVal ItemOrder As Integer)
        ' Ensure that all child objects know they are children.
        MarkAsChild()
        mItemOrder = ItemOrder
    End Sub
    <Serializable()> Private Class Criteria
    End Class


End Class
