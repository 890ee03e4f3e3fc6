' Stands in for the CSLA-style framework's editable object base (BusinessBase, Core.BindableBase,
' NotUndoableAttribute), written from its callers in this repository, not recalled from any
' published framework.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Core

  ''' <summary>
  ''' Root of the editable objects; the field walks of undo and ActiveBrokenRules stop here.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class BindableBase
  End Class

End Namespace

''' <summary>
''' Marks a field that BeginEdit does not snapshot and CancelEdit does not restore.
''' </summary>
<AttributeUsage(AttributeTargets.Field)> _
Public NotInheritable Class NotUndoableAttribute
  Inherits Attribute
End Class

''' <summary>
''' Editable object with new/dirty/deleted/child state, broken rules and n-level undo. Each
''' BeginEdit pushes a copy of every field not marked NotUndoable; fields holding business objects
''' are not copied but told to take their own copy, so children are undone in place.
''' </summary>
<Serializable()> _
Public MustInherit Class BusinessBase
  Inherits Core.BindableBase
  Implements IDataErrorInfo

  Private mIsNew As Boolean = True
  Private mIsDirty As Boolean = True
  Private mIsDeleted As Boolean = False
  Private mIsChild As Boolean = False

  <NotUndoable()> _
  Private mStateStack As New Stack
  <NotUndoable()> _
  Private mBrokenRules As New CSLA.BrokenRules
  <NotUndoable(), NonSerialized()> _
  Private mParent As BusinessCollectionBase
  ''' <summary>
  ''' The parent collection's edit level when this child was added to it.
  ''' </summary>
  <NotUndoable()> _
  Friend EditLevelAdded As Integer = 0

#Region " State "

  Public ReadOnly Property IsNew() As Boolean
    Get
      Return mIsNew
    End Get
  End Property

  Public Overridable ReadOnly Property IsDirty() As Boolean
    Get
      Return mIsDirty
    End Get
  End Property

  Public ReadOnly Property IsDeleted() As Boolean
    Get
      Return mIsDeleted
    End Get
  End Property

  Protected ReadOnly Property IsChild() As Boolean
    Get
      Return mIsChild
    End Get
  End Property

  Public Overridable ReadOnly Property IsValid() As Boolean
    Get
      Return mBrokenRules.Count = 0
    End Get
  End Property

  Public Overridable ReadOnly Property IsSavable() As Boolean
    Get
      Return IsDirty AndAlso IsValid
    End Get
  End Property

  Protected Sub MarkNew()
    mIsNew = True
    mIsDeleted = False
    MarkDirty()
  End Sub

  Protected Sub MarkOld()
    mIsNew = False
    mIsDirty = False
  End Sub

  Protected Sub MarkDirty()
    mIsDirty = True
  End Sub

  Protected Sub MarkAsChild()
    mIsChild = True
  End Sub

  ''' <summary>
  ''' Called by the parent collection when this child is removed from it.
  ''' </summary>
  Friend Sub MarkDeleted()
    mIsDeleted = True
    MarkDirty()
  End Sub

  Friend Sub SetParent(ByVal parent As BusinessCollectionBase)
    mParent = parent
  End Sub

#End Region

#Region " Rules "

  Protected ReadOnly Property BrokenRules() As CSLA.BrokenRules
    Get
      Return mBrokenRules
    End Get
  End Property

  Public Function GetBrokenRulesCollection() As CSLA.BrokenRules.RulesCollection
    Return mBrokenRules.GetBrokenRules()
  End Function

  ''' <summary>
  ''' Not called by the constructor: subclasses call it once their children exist.
  ''' </summary>
  Protected Overridable Sub AddBusinessRules()
  End Sub

  Private ReadOnly Property IDataErrorInfo_Error() As String Implements IDataErrorInfo.Error
    Get
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' Descriptions of the broken rules of one property, one a line; "" when none is broken.
  ''' </summary>
  Private ReadOnly Property IDataErrorInfo_Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Dim Result As String = ""
      For Each Rule As CSLA.BrokenRules.Rule In mBrokenRules.GetBrokenRules()
        If Rule.Property = columnName Then
          If Result <> "" Then Result &= vbCrLf
          Result &= Rule.Description
        End If
      Next
      Return Result
    End Get
  End Property

#End Region

#Region " N-level Undo "

  Protected Friend ReadOnly Property EditLevel() As Integer
    Get
      Return mStateStack.Count
    End Get
  End Property

  Public Sub BeginEdit()
    CopyState(EditLevel + 1)
  End Sub

  ''' <summary>
  ''' At edit level 0 there is nothing to undo, and CancelEdit and ApplyEdit do nothing.
  ''' </summary>
  Public Sub CancelEdit()
    If EditLevel > 0 Then UndoChanges(EditLevel - 1)
  End Sub

  Public Sub ApplyEdit()
    If EditLevel > 0 Then AcceptChanges(EditLevel - 1)
  End Sub

  Private Function UndoableFields() As ArrayList
    Dim Fields As New ArrayList
    Dim T As Type = Me.GetType
    Do Until T Is GetType(Core.BindableBase)
      For Each F As FieldInfo In T.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
        If Not Attribute.IsDefined(F, GetType(NotUndoableAttribute)) Then Fields.Add(F)
      Next
      T = T.BaseType
    Loop
    Return Fields
  End Function

  ''' <summary>
  ''' Takes snapshots until the edit level reaches Level; the broken rules list goes with each.
  ''' </summary>
  Friend Sub CopyState(ByVal Level As Integer)
    Do While EditLevel < Level
      Dim State As New Hashtable
      For Each F As FieldInfo In UndoableFields()
        Dim Value As Object = F.GetValue(Me)
        If TypeOf Value Is BusinessBase Then
          CType(Value, BusinessBase).CopyState(EditLevel + 1)
        ElseIf TypeOf Value Is BusinessCollectionBase Then
          CType(Value, BusinessCollectionBase).CopyState(EditLevel + 1)
        Else
          State.Add(F.DeclaringType.FullName & "." & F.Name, Value)
        End If
      Next
      State.Add("", mBrokenRules.GetBrokenRules())
      Dim Buffer As New MemoryStream
      Dim Formatter As New BinaryFormatter
      Formatter.Serialize(Buffer, State)
      mStateStack.Push(Buffer.ToArray())
    Loop
  End Sub

  ''' <summary>
  ''' Restores snapshots until the edit level is back at Level.
  ''' </summary>
  Friend Sub UndoChanges(ByVal Level As Integer)
    Do While EditLevel > Level
      Dim Formatter As New BinaryFormatter
      Dim State As Hashtable = CType(Formatter.Deserialize(New MemoryStream(CType(mStateStack.Pop(), Byte()))), Hashtable)
      For Each F As FieldInfo In UndoableFields()
        Dim Value As Object = F.GetValue(Me)
        If TypeOf Value Is BusinessBase Then
          CType(Value, BusinessBase).UndoChanges(EditLevel)
        ElseIf TypeOf Value Is BusinessCollectionBase Then
          CType(Value, BusinessCollectionBase).UndoChanges(EditLevel)
        ElseIf State.ContainsKey(F.DeclaringType.FullName & "." & F.Name) Then
          F.SetValue(Me, State(F.DeclaringType.FullName & "." & F.Name))
        End If
      Next
      mBrokenRules.SetBrokenRules(CType(State(""), CSLA.BrokenRules.RulesCollection))
    Loop
  End Sub

  ''' <summary>
  ''' Drops snapshots until the edit level is back at Level, keeping the edits.
  ''' </summary>
  Friend Sub AcceptChanges(ByVal Level As Integer)
    Do While EditLevel > Level
      mStateStack.Pop()
      For Each F As FieldInfo In UndoableFields()
        Dim Value As Object = F.GetValue(Me)
        If TypeOf Value Is BusinessBase Then
          CType(Value, BusinessBase).AcceptChanges(EditLevel)
        ElseIf TypeOf Value Is BusinessCollectionBase Then
          CType(Value, BusinessCollectionBase).AcceptChanges(EditLevel)
        End If
      Next
    Loop
  End Sub

#End Region

#Region " Save, Clone and Data Portal "

  Public Overridable Function Save() As BusinessBase
    Return CType(ActivePortal.Update(Me), BusinessBase)
  End Function

  ''' <summary>
  ''' A deep copy made through serialization.
  ''' </summary>
  Public Function Clone() As Object
    Dim Buffer As New MemoryStream
    Dim Formatter As New BinaryFormatter
    Formatter.Serialize(Buffer, Me)
    Buffer.Position = 0
    Return Formatter.Deserialize(Buffer)
  End Function

  <OnDeserialized()> _
  Private Sub DeserializedHandler(ByVal context As StreamingContext)
    Deserialized()
  End Sub

  Protected Overridable Sub Deserialized()
  End Sub

  Protected Overridable Sub DataPortal_Update()
    Throw New NotSupportedException(Me.GetType.Name & " does not support update")
  End Sub

  Protected Overridable Sub DataPortal_OnDataPortalInvoke(ByVal e As DataPortalEventArgs)
  End Sub

  Protected Overridable Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
  End Sub

#End Region

End Class
