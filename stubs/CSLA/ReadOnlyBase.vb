' Stands in for the CSLA-style framework's read-only bases (ReadOnlyBase, ReadOnlyCollectionBase,
' NameValueList), written from their callers in this repository, not recalled from any published
' framework.
Imports System.Collections.Specialized
Imports System.Runtime.Serialization

''' <summary>
''' Read-only object filled by DataPortal_Fetch through the data portal.
''' </summary>
<Serializable()> _
Public MustInherit Class ReadOnlyBase

  Protected Sub New()
  End Sub

  Protected Overridable Sub DataPortal_Fetch(ByVal Criteria As Object)
    Throw New NotSupportedException(Me.GetType.Name & " does not support fetch")
  End Sub

End Class

''' <summary>
''' Read-only list: while Locked (the default) changes through List throw; InnerList is open to
''' the subclass.
''' </summary>
<Serializable()> _
Public MustInherit Class ReadOnlyCollectionBase
  Inherits Core.BindableCollectionBase

  Private mLocked As Boolean = True

  Protected Property Locked() As Boolean
    Get
      Return mLocked
    End Get
    Set(ByVal Value As Boolean)
      mLocked = Value
    End Set
  End Property

  Private Sub CheckLocked()
    If mLocked Then Throw New NotSupportedException("The collection is read-only")
  End Sub

  Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
    CheckLocked()
  End Sub

  Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
    CheckLocked()
  End Sub

  Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
    CheckLocked()
  End Sub

  Protected Overrides Sub OnClear()
    CheckLocked()
  End Sub

End Class

''' <summary>
''' Read-only list of name/value pairs in the order they were added.
''' </summary>
<Serializable()> _
Public MustInherit Class NameValueList
  Inherits NameObjectCollectionBase

  Protected Sub New()
  End Sub

  Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New(info, context)
  End Sub

  Protected Sub Add(ByVal Key As String, ByVal Value As Object)
    BaseAdd(Key, Value)
  End Sub

  Protected Overridable Sub DataPortal_Fetch(ByVal Criteria As Object)
    Throw New NotSupportedException(Me.GetType.Name & " does not support fetch")
  End Sub

End Class
