''' <summary>
''' One sales order line, built like InvoiceItem: item, type, description, quantity and unit
''' amount; setters raise PropertyChange only on a real change, and Total is Qty times Amount.
''' </summary>
<Serializable()> Public Class SalesOrderItem
    Inherits CSLA.ActiveBusinessBase

    ''' <summary>
    ''' Starts as "" rather than Nothing, so ToString and GetHashCode work before an ID is set.
    ''' </summary>
    Private mItemID As String = ""
    ''' <summary>
    ''' Defaults to 1, so a new line's Total equals its Amount until a quantity is set.
    ''' </summary>
    Private mQty As Double = 1
    Private mAmount As Double = 0
    Private mDescription As String = ""
    ''' <summary>
    ''' Set only by the constructor; together with ItemID it forms the identity that ToString and
    ''' Equals use.
    ''' </summary>
    Private mItemOrder As Integer = 0
    Private mItemType As Structures.ProductType = Structures.ProductType.OtherCharge

    ''' <summary>
    ''' Blank values are ignored, so an ID once set cannot be cleared.
    ''' </summary>
    Public Property ItemID() As String
        Get
            Return mItemID
        End Get
        Set(ByVal Value As String)
            ' In VB, Nothing compares as "", so Value > "" is False for both Nothing and "", and
            ' neither reaches mItemID.
            If Value <> mItemID AndAlso Value > "" Then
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
                mItemType = Value
                PropertyChange("ItemType", Value)
            End If
        End Set
    End Property
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal Value As String)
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
            ' Computed on each read, e.g. Qty 3 and Amount 2.5 give 7.5. The setters announce only
            ' Qty or Amount, never Total.
            Return mQty * mAmount
        End Get
    End Property

    ' ItemID and order number: the identity used by Equals
    Overrides Function ToString() As String
        ' For example, ItemID "A100" with order number 2 gives "A100 - 2".
        Return mItemID & " - " & mItemOrder.ToString
    End Function
    Overloads Overrides Function Equals(ByVal SalesOrderItem As Object) As Boolean
        Return (TypeOf SalesOrderItem Is SalesOrderItem) AndAlso Me.Equals(DirectCast(SalesOrderItem, SalesOrderItem))
    End Function
    Overloads Function Equals(ByVal SalesOrderItem As SalesOrderItem) As Boolean
        ' Two lines with the same ItemID and order number are equal even when their other fields
        ' differ. The argument must not be Nothing, because its ToString is called.
        Return (ToString() = SalesOrderItem.ToString)
    End Function
    Overrides Function GetHashCode() As Integer
        ' Uses only ItemID, so lines that are equal always share a hash. Lines with the same ID
        ' but different order numbers also collide.
        Return mItemID.GetHashCode
    End Function

    ''' <summary>
    ''' The constructor is private, so this is the only way to create a line; the caller chooses the
    ''' order number.
    ''' </summary>
    Friend Shared Function NewSalesOrderItem(ByVal OrderItem As Integer) As SalesOrderItem
        Return New SalesOrderItem(OrderItem)
    End Function
    Private Sub New(ByVal ItemOrder As Integer)
        MarkAsChild()
        mItemOrder = ItemOrder
    End Sub

End Class
