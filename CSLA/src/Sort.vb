''' <summary>
''' Enumerates a snapshot of a collection in reverse order; items are copied at construction, so
''' later changes to the source are not seen.
''' </summary>
Friend Class ReverseIterator
  Implements Collections.IEnumerable

  Private mItems As New Collections.ArrayList

  Public Sub New(ByVal Source As Collections.IEnumerable)
    Dim o As Object
    For Each o In Source
      ' Inserting each item at the front reverses the order, at a cost that grows with the square
      ' of the item count.
      mItems.Insert(0, o)
    Next
  End Sub

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return mItems.GetEnumerator
  End Function

End Class


''' <summary>
''' Pairs a property name with a sort direction.
''' </summary>
<Serializable()> _
Public Class SortParm
  Public Prop As String
  Public Dir As ComponentModel.ListSortDirection

  Public Sub New()
  End Sub

  Public Sub New(ByVal Prop As String, ByVal Dir As ComponentModel.ListSortDirection)
    Me.Prop = Prop
    Me.Dir = Dir
  End Sub
End Class
