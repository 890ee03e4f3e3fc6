' Stands in for the CSLA-style framework's data-binding support shared by its collection bases
' (the IBindingList side of BusinessCollectionBase and ReadOnlyCollectionBase), written from its
' callers in this repository, not recalled from any published framework.
Imports System.ComponentModel

Namespace Core

  ''' <summary>
  ''' IBindingList over CollectionBase: list changes raise ListChanged, AddNew hands over to
  ''' OnAddNew, and ApplySort sorts the inner list by a property.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class BindableCollectionBase
    Inherits CollectionBase
    Implements IBindingList

    Private mAllowNew As Boolean = False
    Private mAllowEdit As Boolean = False
    Private mAllowRemove As Boolean = False
    Private mAllowSort As Boolean = False
    <NonSerialized()> _
    Private mSortProperty As PropertyDescriptor
    Private mSortDirection As ListSortDirection = ListSortDirection.Ascending

    <NonSerialized()> _
    Public Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged

    Protected Overridable Sub OnListChanged(ByVal e As ListChangedEventArgs)
      RaiseEvent ListChanged(Me, e)
    End Sub

    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
      OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, index))
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
      OnListChanged(New ListChangedEventArgs(ListChangedType.ItemDeleted, index))
    End Sub

    Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
      OnListChanged(New ListChangedEventArgs(ListChangedType.ItemChanged, index))
    End Sub

    Protected Overrides Sub OnClearComplete()
      OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, 0))
    End Sub

    Protected Property AllowNew() As Boolean
      Get
        Return mAllowNew
      End Get
      Set(ByVal Value As Boolean)
        mAllowNew = Value
      End Set
    End Property

    Protected Property AllowEdit() As Boolean
      Get
        Return mAllowEdit
      End Get
      Set(ByVal Value As Boolean)
        mAllowEdit = Value
      End Set
    End Property

    Protected Property AllowRemove() As Boolean
      Get
        Return mAllowRemove
      End Get
      Set(ByVal Value As Boolean)
        mAllowRemove = Value
      End Set
    End Property

    Protected Property AllowSort() As Boolean
      Get
        Return mAllowSort
      End Get
      Set(ByVal Value As Boolean)
        mAllowSort = Value
      End Set
    End Property

    ''' <summary>
    ''' Creates, adds and returns a new item; AddNew returns it without adding it again.
    ''' </summary>
    Protected Overridable Function OnAddNew() As Object
      Return Nothing
    End Function

    Private Function IBindingList_AddNew() As Object Implements IBindingList.AddNew
      Return OnAddNew()
    End Function

    Private ReadOnly Property IBindingList_AllowNew() As Boolean Implements IBindingList.AllowNew
      Get
        Return mAllowNew
      End Get
    End Property

    Private ReadOnly Property IBindingList_AllowEdit() As Boolean Implements IBindingList.AllowEdit
      Get
        Return mAllowEdit
      End Get
    End Property

    Private ReadOnly Property IBindingList_AllowRemove() As Boolean Implements IBindingList.AllowRemove
      Get
        Return mAllowRemove
      End Get
    End Property

    Private ReadOnly Property SupportsSorting() As Boolean Implements IBindingList.SupportsSorting
      Get
        Return mAllowSort
      End Get
    End Property

    Private ReadOnly Property SupportsChangeNotification() As Boolean Implements IBindingList.SupportsChangeNotification
      Get
        Return True
      End Get
    End Property

    Private ReadOnly Property SupportsSearching() As Boolean Implements IBindingList.SupportsSearching
      Get
        Return False
      End Get
    End Property

    Private ReadOnly Property IsSorted() As Boolean Implements IBindingList.IsSorted
      Get
        Return Not mSortProperty Is Nothing
      End Get
    End Property

    Private ReadOnly Property SortProperty() As PropertyDescriptor Implements IBindingList.SortProperty
      Get
        Return mSortProperty
      End Get
    End Property

    Private ReadOnly Property SortDirection() As ListSortDirection Implements IBindingList.SortDirection
      Get
        Return mSortDirection
      End Get
    End Property

    ''' <summary>
    ''' Sorts the inner list (no item is removed or inserted) by the property's values, then
    ''' announces a reset.
    ''' </summary>
    Private Sub ApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection) Implements IBindingList.ApplySort
      mSortProperty = [property]
      mSortDirection = direction
      InnerList.Sort(New PropertyComparer([property], direction))
      OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, 0))
    End Sub

    Private Sub RemoveSort() Implements IBindingList.RemoveSort
      mSortProperty = Nothing
    End Sub

    Private Sub AddIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.AddIndex
    End Sub

    Private Sub RemoveIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
    End Sub

    Private Function Find(ByVal [property] As PropertyDescriptor, ByVal key As Object) As Integer Implements IBindingList.Find
      Throw New NotSupportedException
    End Function

    Private Class PropertyComparer
      Implements IComparer

      Private mProperty As PropertyDescriptor
      Private mDirection As ListSortDirection

      Public Sub New(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection)
        mProperty = [property]
        mDirection = direction
      End Sub

      Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim Result As Integer = Comparer.Default.Compare(mProperty.GetValue(x), mProperty.GetValue(y))
        If mDirection = ListSortDirection.Descending Then Result = -Result
        Return Result
      End Function
    End Class

  End Class

End Namespace
