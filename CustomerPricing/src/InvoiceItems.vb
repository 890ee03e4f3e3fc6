Imports CSLA

Imports Observer

''' <summary>
''' Editable child collection of InvoiceItem objects that passes on the observer events it receives.
''' </summary>
<Serializable()> _
Public Class InvoiceItems
    Inherits ActiveBusinessCollectionBase



#Region " Collection Handling "

    Private mCustomer As Customer


    Default Public ReadOnly Property Item(ByVal Index As Integer) As InvoiceItem
        Get
            ' Throws an invalid-cast error if the element at Index is not an InvoiceItem.
            Return CType(List(Index), InvoiceItem)
        End Get
    End Property


    Private Sub DoAdd(ByVal InvoiceItem As InvoiceItem)
        List.Add(InvoiceItem)
    End Sub

    Protected Overrides Function OnAddNew() As Object
        Dim Item As InvoiceItem
        ' Live and removed items are counted before DoAdd, so with three items present and none
        ' removed the new item receives 3, and one added after a removal never repeats a number
        ' still in use.
        Item = InvoiceItem.NewInvoiceItem(Count + deletedList.Count)
        DoAdd(Item)
        Return Item
    End Function

    Public Sub Remove(ByVal InvoiceItem As InvoiceItem)
        List.Remove(InvoiceItem)
    End Sub

    Public Overloads Function Contains(ByVal InvoiceItem As InvoiceItem) As Boolean

        Dim Item As InvoiceItem

        For Each Item In List
            ' The match follows whatever equality InvoiceItem defines.
            If Item.Equals(InvoiceItem) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Searches deletedList, the base class's store of removed children, instead of the live items.
    ''' </summary>
    Public Overloads Function ContainsDeleted(ByVal InvoiceItem As InvoiceItem) As Boolean

        Dim Item As InvoiceItem

        For Each Item In deletedList
            If Item.Equals(InvoiceItem) Then
                Return True
            End If
        Next

        Return False

    End Function

    Public Function IndexOf(ByVal InvoiceItem As InvoiceItem) As Integer
        Return List.IndexOf(InvoiceItem)
    End Function


#End Region

#Region " Business and Support Methods "

    Public Overloads Overrides Function ToString() As String
        Return "Invoice Items"
    End Function

    Private mTotal As Double = 0

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Friend scope means only code in this assembly can create the collection, and the private
    ''' constructor makes this the only way in.
    ''' </summary>
    Friend Shared Function NewInvoiceItems() As InvoiceItems
        Return New InvoiceItems
    End Function

#End Region

#Region " Constructors "

    Private Sub New()
        AllowSort = True
        AllowNew = True
        AllowEdit = True
        AllowRemove = True
        ' MarkAsChild makes this a child collection, so it is saved through its parent rather than
        ' on its own.
        MarkAsChild()
        RegisterToObjects()
    End Sub

    Protected Overrides Sub OnNotification(ByVal Evt As EventBase)
        ' Every notification this collection receives is passed unchanged to its own observers, so
        ' events travel upward through it.
        NotifyObservers(Evt)
    End Sub

#End Region

End Class
