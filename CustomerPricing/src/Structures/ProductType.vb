Namespace Structures
''' <summary>
''' Kind of a QuickBooks item as ProductList loads it. Subtotal lines carry no amount or
''' quantity, and Subtotal, Payment and Discount lines stay out of document totals.
''' </summary>
Public Enum ProductType
    NoneInventory
    Inventory
    Service
    OtherCharge
    Subtotal
    Payment
    Discount
End Enum
End Namespace
