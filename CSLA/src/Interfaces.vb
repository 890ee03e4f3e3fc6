''' <summary>
''' Declares the shared contracts: the CacheObjectFetcher delegate that serves as both cache key and
''' value source, the PortalMethods operation codes, and the interfaces implemented by business
''' objects and by their editable form, which adds edit control, state flags and broken-rule
''' reports.
''' </summary>
Public Delegate Function CacheObjectFetcher() As Object

Public Enum PortalMethods
    None
    Fetch
    Create
    Update
    Delete
End Enum

Public Interface IBusinessObject
    Inherits Observer.IObservable, Observer.IObserver, Observer.IPublisher, Observer.ISubscriber, IDisposable

    Function Clone() As Object
    Function Equals(ByVal BusObject As Object) As Boolean
    Function [GetType]() As System.Type
    Function ToString() As String

End Interface

Public Interface IEditableBusinessObject
    Inherits CSLA.IBusinessObject

    Overloads Sub BeginEdit()
    Overloads Sub ApplyEdit()
    Overloads Sub CancelEdit()

    ReadOnly Property IsDirty() As Boolean
    ReadOnly Property IsValid() As Boolean

    ReadOnly Property IsChild() As Boolean

    Function GetAllBrokenRulesString() As String
    Function GetAllBrokenRulesList() As ArrayList

End Interface
