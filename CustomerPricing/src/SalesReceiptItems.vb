''' <summary>
''' Bindable, sortable child collection of receipt lines, saved through its parent; it passes
''' notifications it receives on to its items.
''' </summary>
<Serializable()> Public Class SalesReceiptItems
    Inherits CSLA.ActiveBusinessCollectionBase
    Private mCustomer As Customer
    Private mTotal As Double = 0
    ''' <summary>
    ''' Indexes the live list; an index out of range throws from the underlying list.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As SalesReceiptItem
        Get
            Return DirectCast(List(Index), SalesReceiptItem)
        End Get
    End Property
    Private Sub DoAdd(ByVal SalesReceiptItem As SalesReceiptItem)
        List.Add(SalesReceiptItem)
    End Sub
    ''' <summary>
    ''' Called when a bound grid adds a row; the new item's order number is the count of live and
    ''' removed lines before adding, so with two lines present and none removed the new one gets
    ''' order 2, and a line added after a removal never repeats a number still in use.
    ''' </summary>
    Protected Overrides Function OnAddNew() As Object
        Dim i As SalesReceiptItem = SalesReceiptItem.NewSalesReceiptItem(Count + deletedList.Count)
        DoAdd(i)
        Return i
    End Function
    Public Sub Remove(ByVal SalesReceiptItem As SalesReceiptItem)
        List.Remove(SalesReceiptItem)
    End Sub

    ''' <summary>
    ''' Matches through SalesReceiptItem.Equals, which compares item ID and order number, so a
    ''' different object with the same pair counts as contained.
    ''' </summary>
    Public Function Contains(ByVal SalesReceiptItem As SalesReceiptItem) As Boolean
        For Each m As SalesReceiptItem In List
            If m.Equals(SalesReceiptItem) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same test over lines removed from the collection and held in deletedList until the
    ''' collection is saved.
    ''' </summary>
    Public Function ContainsDeleted(ByVal SalesReceiptItem As SalesReceiptItem) As Boolean
        For Each m As SalesReceiptItem In deletedList
            If m.Equals(SalesReceiptItem) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function IndexOf(ByVal SalesReceiptItem As SalesReceiptItem) As Integer
        Return List.IndexOf(SalesReceiptItem)
    End Function
    Public Overrides Function ToString() As String
        Return "SalesReceipt Items"
    End Function
    #Region " Factory Methods "
    Friend Shared Function NewSalesReceiptItems() As SalesReceiptItems
        Return New SalesReceiptItems
    End Function
    Private Sub New()
        AllowSort = True
        AllowNew = True
        AllowEdit = True
        AllowRemove = True
        MarkAsChild()
        ' Registers the collection for notifications, which OnNotification then hands down to each
        ' item.
        RegisterToObjects() ' enabling inherited Handle() method
    End Sub
    Protected Overrides Sub OnNotification(ByVal Evt As Observer.EventBase)
        NotifyObservers(Evt) ' passing the event down to the children
    End Sub

#End Region
End Class
