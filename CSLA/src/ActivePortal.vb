Imports System.Reflection

''' <summary>
''' In-process data portal: runs DataPortal_Fetch or DataPortal_Update on the object itself, in
''' this process, between the portal's invoke events, and returns that same object. Before the
''' outermost call the cache's expired entries are fetched again.
''' </summary>
Public NotInheritable Class ActivePortal

  Public Shared ReadOnly Instance As New ActivePortal

  Private Shared mDepth As Integer = 0
  Private Shared mTopMethod As PortalMethods = PortalMethods.None
  Private Shared mTopType As System.Type = GetType(Object)

  Private Sub New()
  End Sub

  Public Shared ReadOnly Property Busy() As Boolean
    Get
      Return mDepth > 0
    End Get
  End Property

  Public Shared ReadOnly Property TopLevel() As Boolean
    Get
      Return mDepth = 1
    End Get
  End Property

  Public Shared ReadOnly Property TopMethod() As PortalMethods
    Get
      Return mTopMethod
    End Get
  End Property

  Public Shared ReadOnly Property TopType() As System.Type
    Get
      Return mTopType
    End Get
  End Property

  ''' <summary>
  ''' Creates the object named by a CriteriaBase, or else the class the criteria class is nested
  ''' in, and fills it through its DataPortal_Fetch.
  ''' </summary>
  Public Shared Function Fetch(ByVal Criteria As Object) As Object
    Dim ObjectType As System.Type
    If TypeOf Criteria Is CriteriaBase Then
      ObjectType = CType(Criteria, CriteriaBase).ObjectType
    Else
      ObjectType = Criteria.GetType.DeclaringType
    End If
    Return DoWork(PortalMethods.Fetch, Activator.CreateInstance(ObjectType, True), "DataPortal_Fetch", New Object() {Criteria})
  End Function

  Public Shared Function Update(ByVal obj As Object) As Object
    Return DoWork(PortalMethods.Update, obj, "DataPortal_Update", Nothing)
  End Function

  Private Shared Function DoWork(ByVal Method As PortalMethods, ByVal Target As Object, ByVal MethodName As String, ByVal Args() As Object) As Object
    Dim e As New DataPortalEventArgs
    mDepth += 1
    Try
      If mDepth = 1 Then
        mTopMethod = Method
        mTopType = Target.GetType
        Dim Fresh As New Hashtable
        For Each Fetcher As CacheObjectFetcher In ActiveCache.Instance.Expired
          Fresh(Fetcher) = Fetcher.Invoke()
        Next
        ActiveCache.Instance.UpdateCache(Fresh)
      End If
      DataPortal.RaiseInvoke(e)
      CallMethod(Target, "DataPortal_OnDataPortalInvoke", New Object() {e})
      CallMethod(Target, MethodName, Args)
      CallMethod(Target, "DataPortal_OnDataPortalInvokeComplete", New Object() {e})
      DataPortal.RaiseInvokeComplete(e)
      Return Target
    Finally
      mDepth -= 1
    End Try
  End Function

  ''' <summary>
  ''' Calls a (usually protected) method of the object when it has one, and rethrows what the
  ''' method threw.
  ''' </summary>
  Private Shared Sub CallMethod(ByVal Target As Object, ByVal Name As String, ByVal Args() As Object)
    Dim Method As MethodInfo = Target.GetType.GetMethod(Name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
    If Method Is Nothing Then Exit Sub
    Try
      Method.Invoke(Target, Args)
    Catch ex As TargetInvocationException
      Throw ex.InnerException
    End Try
  End Sub

  ''' <summary>
  ''' Counts each outermost call in the log under the "Portal call" category.
  ''' </summary>
  Public Shared Sub StoreLengthForContext(ByVal Starting As Boolean)
    If Starting Then ActiveLog.Current.Log(mTopMethod.ToString & " " & mTopType.Name, "Portal call")
  End Sub

End Class

''' <summary>
''' Where the code runs. The program runs in one process, so it is always the client, never a
''' server or a remoting client, also inside portal calls.
''' </summary>
Public NotInheritable Class CodeRunning

  Public Shared Function OnClient() As Boolean
    Return True
  End Function

  Public Shared Function OnServer() As Boolean
    Return False
  End Function

  Public Shared Function OnRemotingClient() As Boolean
    Return False
  End Function

End Class
