' Stands in for the CSLA-style framework's editable collection base (BusinessCollectionBase),
' written from its callers in this repository, not recalled from any published framework.

''' <summary>
''' Editable list of BusinessBase children. A child removed from the list is marked deleted and
''' kept in deletedList until its deletion is saved. Undo cascades to current and deleted
''' children: CancelEdit drops children added at the cancelled level and puts back those whose
''' deletion it undoes, always through List, so the list's insert and remove hooks run.
''' </summary>
<Serializable()> _
Public MustInherit Class BusinessCollectionBase
  Inherits Core.BindableCollectionBase

  Protected deletedList As New ArrayList
  Private mIsChild As Boolean = False
  Private mEditLevel As Integer = 0

  Public ReadOnly Property IsDirty() As Boolean
    Get
      If deletedList.Count > 0 Then Return True
      For Each Child As BusinessBase In InnerList
        If Child.IsDirty Then Return True
      Next
      Return False
    End Get
  End Property

  Public ReadOnly Property IsValid() As Boolean
    Get
      For Each Child As BusinessBase In InnerList
        If Not Child.IsValid Then Return False
      Next
      Return True
    End Get
  End Property

  Protected ReadOnly Property IsChild() As Boolean
    Get
      Return mIsChild
    End Get
  End Property

  Protected Sub MarkAsChild()
    mIsChild = True
  End Sub

  Public Function Contains(ByVal Item As BusinessBase) As Boolean
    Return List.Contains(Item)
  End Function

  Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
    CType(value, BusinessBase).SetParent(Me)
    CType(value, BusinessBase).EditLevelAdded = mEditLevel
    MyBase.OnInsertComplete(index, value)
  End Sub

  ''' <summary>
  ''' A removed child goes to deletedList, unless CancelEdit is dropping it because it was added
  ''' at the level being cancelled.
  ''' </summary>
  Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
    Dim Child As BusinessBase = CType(value, BusinessBase)
    If Child.EditLevelAdded <= mEditLevel Then
      Child.MarkDeleted()
      deletedList.Add(Child)
    End If
    MyBase.OnRemoveComplete(index, value)
  End Sub

#Region " N-level Undo "

  Public Sub BeginEdit()
    CopyState(mEditLevel + 1)
  End Sub

  Public Sub CancelEdit()
    If mEditLevel > 0 Then UndoChanges(mEditLevel - 1)
  End Sub

  Public Sub ApplyEdit()
    If mEditLevel > 0 Then AcceptChanges(mEditLevel - 1)
  End Sub

  Friend Sub CopyState(ByVal Level As Integer)
    Do While mEditLevel < Level
      mEditLevel += 1
      For Each Child As BusinessBase In InnerList
        Child.CopyState(mEditLevel)
      Next
      For Each Child As BusinessBase In deletedList
        Child.CopyState(mEditLevel)
      Next
    Loop
  End Sub

  Friend Sub UndoChanges(ByVal Level As Integer)
    Do While mEditLevel > Level
      mEditLevel -= 1
      For i As Integer = InnerList.Count - 1 To 0 Step -1
        Dim Child As BusinessBase = CType(InnerList(i), BusinessBase)
        Child.UndoChanges(mEditLevel)
        If Child.EditLevelAdded > mEditLevel Then List.RemoveAt(i)
      Next
      For i As Integer = deletedList.Count - 1 To 0 Step -1
        Dim Child As BusinessBase = CType(deletedList(i), BusinessBase)
        Child.UndoChanges(mEditLevel)
        If Child.EditLevelAdded > mEditLevel Then
          deletedList.RemoveAt(i)
        ElseIf Not Child.IsDeleted Then
          deletedList.RemoveAt(i)
          Dim Added As Integer = Child.EditLevelAdded
          List.Add(Child)
          Child.EditLevelAdded = Added
        End If
      Next
    Loop
  End Sub

  Friend Sub AcceptChanges(ByVal Level As Integer)
    Do While mEditLevel > Level
      mEditLevel -= 1
      For Each Child As BusinessBase In InnerList
        Child.AcceptChanges(mEditLevel)
        If Child.EditLevelAdded > mEditLevel Then Child.EditLevelAdded = mEditLevel
      Next
      For Each Child As BusinessBase In deletedList
        Child.AcceptChanges(mEditLevel)
        If Child.EditLevelAdded > mEditLevel Then Child.EditLevelAdded = mEditLevel
      Next
    Loop
  End Sub

#End Region

#Region " Clone and Data Portal "

  Public Function Clone() As Object
    Dim Buffer As New IO.MemoryStream
    Dim Formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
    Formatter.Serialize(Buffer, Me)
    Buffer.Position = 0
    Return Formatter.Deserialize(Buffer)
  End Function

  <Runtime.Serialization.OnDeserialized()> _
  Private Sub DeserializedHandler(ByVal context As Runtime.Serialization.StreamingContext)
    Deserialized()
  End Sub

  Protected Overridable Sub Deserialized()
  End Sub

  Protected Overridable Sub DataPortal_OnDataPortalInvoke(ByVal e As DataPortalEventArgs)
  End Sub

  Protected Overridable Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
  End Sub

#End Region

End Class
