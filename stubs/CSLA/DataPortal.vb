' Stands in for the CSLA-style framework's data portal support (DataPortal, DataPortalEventArgs,
' ApplicationContext, CriteriaBase, ValidationException and the DB connection-string lookup),
' written from its callers in this repository, not recalled from any published framework.
Imports System.Collections.Specialized

<Serializable()> _
Public Class DataPortalEventArgs
  Inherits EventArgs
End Class

''' <summary>
''' Events raised by ActivePortal around each data portal call.
''' </summary>
Public Class DataPortal

  Public Shared Event OnDataPortalInvoke(ByVal e As DataPortalEventArgs)
  Public Shared Event OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)

  Friend Shared Sub RaiseInvoke(ByVal e As DataPortalEventArgs)
    RaiseEvent OnDataPortalInvoke(e)
  End Sub

  Friend Shared Sub RaiseInvokeComplete(ByVal e As DataPortalEventArgs)
    RaiseEvent OnDataPortalInvokeComplete(e)
  End Sub

End Class

''' <summary>
''' Context values that travel with data portal calls; Item gives Nothing for a missing key.
''' </summary>
Public Class ApplicationContext

  Private Shared mGlobalContext As New HybridDictionary
  Private Shared mClientContext As New HybridDictionary

  Public Shared ReadOnly Property GlobalContext() As HybridDictionary
    Get
      Return mGlobalContext
    End Get
  End Property

  Public Shared ReadOnly Property ClientContext() As HybridDictionary
    Get
      Return mClientContext
    End Get
  End Property

End Class

''' <summary>
''' Criteria that name the type the data portal creates and fetches.
''' </summary>
<Serializable()> _
Public Class CriteriaBase

  Public ObjectType As Type

  Public Sub New(ByVal Type As Type)
    ObjectType = Type
  End Sub

End Class

''' <summary>
''' Raised when an object that breaks its rules is saved.
''' </summary>
Public Class ValidationException
  Inherits Exception

  Public Sub New(ByVal Message As String)
    MyBase.New(Message)
  End Sub

End Class

Friend Module DataAccess

  ''' <summary>
  ''' The connection string kept in appSettings under "DB:" and the database name.
  ''' </summary>
  Friend Function DB(ByVal DatabaseName As String) As String
    Return Configuration.ConfigurationSettings.AppSettings("DB:" & DatabaseName)
  End Function

End Module
