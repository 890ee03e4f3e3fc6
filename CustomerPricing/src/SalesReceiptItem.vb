Option Strict On
Imports CustomerPricing.Structures
''' <summary>
''' One receipt line: item, type, description, quantity and unit amount, with the line total derived
''' from the last two.
''' </summary>
<Serializable()> Public Class SalesReceiptItem
	Inherits CSLA.ActiveBusinessBase

#Region " Types "
   <Serializable()> Private Class Criteria
   End Class
#End Region

#Region " Class Fields "
   Private mItemID As String = ""
   ''' <summary>
   ''' Quantity starts at 1, so a new line's total equals its amount.
   ''' </summary>
   Private mQty As Double = 1.0
   Private mAmount As Double = 0.0
   Private mDescription As String = ""
   ''' <summary>
   ''' Position given at creation and never changed afterwards; together with ItemID it forms the
   ''' line's identity for equality.
   ''' </summary>
   Private mItemOrder As Integer = 0
   Private mItemType As ProductType = ProductType.OtherCharge
#End Region

#Region " Properties "
   Public Property ItemID() As String
      Get
         Return mItemID
		End Get
      Set(ByVal Value As String)
         ' Empty or Nothing values are ignored, since neither compares greater than an empty
         ' string, so ItemID cannot be cleared once set.
         If Value = mItemID Then Exit Property
         If Value > "" Then
            mItemID = Value
            PropertyChange("ItemID", Value)
         End If
		End Set
   End Property
   Public Property ItemType() As ProductType
      Get
         Return mItemType
		End Get
      Set(ByVal Value As ProductType)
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
   ''' <summary>
   ''' Computed on each read, never stored; for example Qty 3 and Amount 2.5 give 7.5, and changing
   ''' either raises PropertyChange only for that property, not for Total.
   ''' </summary>
   Public ReadOnly Property Total() As Double
      Get
         Return mQty * mAmount
		End Get
	End Property
#End Region

#Region " Overrides "
   ''' <summary>
   ''' This text is also the equality key, so changing ItemID changes which lines compare equal.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return mItemID & " - " & mItemOrder.ToString
	End Function
   ''' <summary>
   ''' Shared form: True only when both arguments are SalesReceiptItem and they match by item ID and
   ''' order number.
   ''' </summary>
   Public Overloads Shared Function Equals(ByVal objA As Object, ByVal objB As Object) As Boolean
      If TypeOf objA Is SalesReceiptItem And _
         TypeOf objB Is SalesReceiptItem Then
         Return CType(objA, SalesReceiptItem).Equals(CType(objB, SalesReceiptItem))
      Else
         Return False
      End If
   End Function
   Public Overrides Function Equals(ByVal SalesReceiptItem As Object) As Boolean
      If TypeOf SalesReceiptItem Is SalesReceiptItem Then
         Return Equals(CType(SalesReceiptItem, SalesReceiptItem))
      Else
         Return False
      End If
   End Function
   Public Overloads Function Equals(ByVal SalesReceiptItem As SalesReceiptItem) As Boolean
      ' Two lines are equal when both ItemID and order number match; for example "A100 - 0" and
      ' "A100 - 1" differ.
      Return (Me.ToString = SalesReceiptItem.ToString)
   End Function
   ''' <summary>
   ''' Hash uses only ItemID, which equal lines always share, so equal lines hash alike.
   ''' </summary>
   Public Overrides Function GetHashCode() As Integer
      Return mItemID.GetHashCode
   End Function

#End Region

#Region " Factory Methods "
   Friend Shared Function NewSalesReceiptItem(ByVal OrderItem As Integer) As SalesReceiptItem
      Return New SalesReceiptItem(OrderItem)
	End Function
   ''' <summary>
   ''' Stores the order number and marks the line as a child saved through its collection.
   ''' </summary>
   Private Sub New(ByVal ItemOrder As Integer)
      MarkAsChild()
      mItemOrder = ItemOrder
	End Sub
#End Region


End Class
