Imports System.Reflection

''' <summary>
''' Marks a field whose object the owner observes: RegisterToObjects registers the owner with it.
''' </summary>
<AttributeUsage(AttributeTargets.Field)> _
Public NotInheritable Class AutoObserveAttribute
  Inherits Attribute
End Class

''' <summary>
''' Marks a field whose object the owner disposes when it is disposed.
''' </summary>
<AttributeUsage(AttributeTargets.Field)> _
Public NotInheritable Class AutoDisposeAttribute
  Inherits Attribute
End Class

''' <summary>
''' Registers an owner with, or unregisters it from, the objects in its AutoObserve fields.
''' </summary>
Public NotInheritable Class ObserverHelper

  ''' <summary>
  ''' Values of the owner's fields, in every class of its hierarchy, that carry the attribute.
  ''' </summary>
  Friend Shared Function MarkedValues(ByVal Owner As Object, ByVal Marker As System.Type) As ArrayList
    Dim Values As New ArrayList
    Dim T As System.Type = Owner.GetType
    Do Until T Is Nothing
      For Each F As FieldInfo In T.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
        If Attribute.IsDefined(F, Marker) AndAlso Not F.GetValue(Owner) Is Nothing Then Values.Add(F.GetValue(Owner))
      Next
      T = T.BaseType
    Loop
    Return Values
  End Function

  Public Shared Sub RegisterToObjects(ByVal Owner As Object)
    For Each Value As Object In MarkedValues(Owner, GetType(AutoObserveAttribute))
      If TypeOf Value Is Observer.IObservable Then CType(Value, Observer.IObservable).Register(CType(Owner, Observer.IObserver))
    Next
  End Sub

  Public Shared Sub UnregisterFromObjects(ByVal Owner As Object)
    For Each Value As Object In MarkedValues(Owner, GetType(AutoObserveAttribute))
      If TypeOf Value Is Observer.IObservable Then CType(Value, Observer.IObservable).Unregister(CType(Owner, Observer.IObserver))
    Next
  End Sub

  ''' <summary>
  ''' True when Source is the object in one of the owner's AutoObserve fields.
  ''' </summary>
  Public Shared Function AutoObserveChild(ByVal Owner As Object, ByVal Source As Object) As Boolean
    For Each Value As Object In MarkedValues(Owner, GetType(AutoObserveAttribute))
      If Value Is Source Then Return True
    Next
    Return False
  End Function

End Class

''' <summary>
''' Disposes the objects in an owner's AutoDispose fields.
''' </summary>
Public NotInheritable Class DisposeHelper

  Public Shared Sub AutoDisposeChildren(ByVal Owner As Object)
    For Each Value As Object In ObserverHelper.MarkedValues(Owner, GetType(AutoDisposeAttribute))
      If TypeOf Value Is IDisposable Then CType(Value, IDisposable).Dispose()
    Next
  End Sub

End Class
