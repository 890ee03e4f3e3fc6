Imports System.Security.Permissions
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading

''' <summary>
''' Carries per-call state across a data portal call by keeping one buffer in
''' ApplicationContext.GlobalContext, which the data portal carries between client and server.
''' On a remoting client, a top-level invoke creates a fresh buffer and fills it with the
''' cache's fetched and expired lists, the log flag, config, call method and type, and culture.
''' On the server, SetupOnServer restores log, config and culture and runs the requested
''' fetchers into mCacheObjects, and CleanupOnServer drops what need not return. After the call,
''' PostProcessOnClient merges results into the client cache and log and removes the buffer.
''' Each stage runs only on its side, only for the top-level call, and once per buffer.
''' </summary>
<Serializable()> _
Public Class ActiveTransferBuffer

#Region " Member Variables "

	''' <summary>
	''' Fetchers whose results the client cache already holds; Fetch skips these unless they are
	''' also requested.
	''' </summary>
	Private mFetched As New ArrayList()
	''' <summary>
	''' Fetchers the server must run; starts as the client cache's expired list, and Request
	''' adds more.
	''' </summary>
	Private mRequests As New ArrayList()
	''' <summary>
	''' Results keyed by fetcher, filled on the server and handed to the client cache
	''' afterwards.
	''' </summary>
	Private mCacheObjects As New Hashtable()

	''' <summary>
	''' Set only on the server when logging is enabled, so the client can merge the server's
	''' entries.
	''' </summary>
	Private mLog As ActiveLog = Nothing
	Private mLogEnabled As Boolean = False
	Private mConfig As ActiveConfig = Nothing

	''' <summary>
	''' Name of the top-level portal method and object type, used only in server log lines.
	''' </summary>
	Private mPortalMethod As String = PortalMethods.None.ToString()
	Private mObjectType As String = GetType(Object).ToString()
#End Region

#Region " Public Properties "
	''' <summary>
	''' Shared flags are per process, so SetupOnServer copies the client's values onto the
	''' server's flags.
	''' </summary>
	Private Shared mEnabled As Boolean = False
	Public Shared Property Enabled() As Boolean
		Get
			Return mEnabled
		End Get
		Set(ByVal Value As Boolean)
			If mEnabled <> Value Then
				mEnabled = Value
			End If
		End Set
	End Property
	Private mEnabledTransfer As Boolean = mEnabled

	Private Shared mCultureEnabled As Boolean = False
	Public Shared Property CultureEnabled() As Boolean
		Get
			Return mCultureEnabled
		End Get
		Set(ByVal Value As Boolean)
			If mCultureEnabled <> Value Then
				mCultureEnabled = Value
			End If
		End Set
	End Property

	Private Shared mConfigEnabled As Boolean = False
	Public Shared Property ConfigEnabled() As Boolean
		Get
			Return mConfigEnabled
		End Get
		Set(ByVal Value As Boolean)
			If mConfigEnabled <> Value Then
				mConfigEnabled = Value
			End If
		End Set
	End Property

	''' <summary>
	''' Captured when the buffer is built on the client, so the server sees the client's setting
	''' after transfer.
	''' </summary>
	Private mConfigEnabledTransfer As Boolean = mConfigEnabled
#End Region

#Region " Methods "

	''' <summary>
	''' Each stage sets its flag first, so repeated calls on the same buffer do nothing; a new
	''' buffer starts with all flags False.
	''' </summary>
	Private mPrepareOnClientCompleted As Boolean = False
	Private mSetupOnServerCompleted As Boolean = False
	Private mCleanOnServerCompleted As Boolean = False
	Private mUpdateClientCacheCompleted As Boolean = False
#End Region

#Region " Automatic Lifespan Control "
	''' <summary>
	''' Private, so buffers come only from Current or NewTransferBuffer.
	''' </summary>
	Private Sub New()

	End Sub

	''' <summary>
	''' Handlers are attached only on the client, so the server never creates buffers through
	''' these events.
	''' </summary>
	Shared Sub New()
		If CodeRunning.OnClient() Then
			AddHandler DataPortal.OnDataPortalInvoke, AddressOf OnDataPortalInvoke
			AddHandler DataPortal.OnDataPortalInvokeComplete, AddressOf OnDataPortalInvokeComplete
		End If
	End Sub

	''' <summary>
	''' Nested portal calls exit early and reuse the buffer of the top-level call.
	''' StoreLengthForContext(True) runs even when transfer is disabled.
	''' </summary>
	Private Shared Sub OnDataPortalInvoke(ByVal e As DataPortalEventArgs)
		If CodeRunning.OnServer() Then Exit Sub
		If Not ActivePortal.TopLevel Then Exit Sub

		If CodeRunning.OnRemotingClient() AndAlso mEnabled = True Then
			NewTransferBuffer()
		End If

		ActivePortal.StoreLengthForContext(True)
	End Sub

	Private Shared Sub OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
		ProcessAfterPortalInvoke()
	End Sub

	''' <summary>
	''' Pairs StoreLengthForContext(False) with the True call made at invoke time.
	''' </summary>
	Friend Shared Sub ProcessAfterPortalInvoke()
		If CodeRunning.OnServer() Then Exit Sub
		If Not ActivePortal.TopLevel Then Exit Sub
		ActivePortal.StoreLengthForContext(False)

		If CodeRunning.OnRemotingClient() AndAlso mEnabled = True Then
			If Not GetTransferBuffer() Is Nothing Then
				Current.PostProcessOnClient()
			End If
		End If
	End Sub
#End Region

#Region " Remote Code "
	Friend Sub PreProcessOnClient()
		If CodeRunning.OnServer() Then Exit Sub
		If Not ActivePortal.TopLevel Then Exit Sub
		If mPrepareOnClientCompleted Then Exit Sub
		mPrepareOnClientCompleted = True

		' Expired entries become requests, so the server fetches them again.
		mFetched = ActiveCache.Instance.Fetched
		mRequests = ActiveCache.Instance.Expired
		mLogEnabled = ActiveLog.Current.Enabled
		If mConfigEnabledTransfer Then
			mConfig = ActiveConfig.GetConfig()
			' With no config on the client, the config fetcher is requested so the server
			' loads it and sends it back in mCacheObjects.
			If mConfig Is Nothing Then
				Request(New CacheObjectFetcher(AddressOf ActiveConfig.FetchConfig))
			End If
		End If
		Current.mPortalMethod = ActivePortal.TopMethod.ToString()
		Current.mObjectType = ActivePortal.TopType.Name

		If mCultureEnabled AndAlso CodeRunning.OnRemotingClient() Then
			' Removed first because Add would fail on an existing key.
			If ApplicationContext.ClientContext.Contains("CSLA.CultureName") Then
				ApplicationContext.ClientContext.Remove("CSLA.CultureName")
			End If
			ApplicationContext.ClientContext.Add("CSLA.CultureName", Thread.CurrentThread.CurrentCulture.Name)
			ActiveLog.Current.Log("Adding thread's culture (" & ApplicationContext.ClientContext("CSLA.CultureName").ToString() & ") to client context for transfer", "", 0, 0)
		End If
	End Sub
#End Region

#Region " Static Shared Transfer Buffer Methods "

	''' <summary>
	''' Creates a buffer on demand without PreProcessOnClient; only NewTransferBuffer also
	''' prepares it.
	''' </summary>
	Public Shared ReadOnly Property Current() As ActiveTransferBuffer
		Get
			If GetTransferBuffer() Is Nothing Then
				SetTransferBuffer(New ActiveTransferBuffer())
			End If
			Return GetTransferBuffer()
		End Get
	End Property

	Friend Shared Sub NewTransferBuffer()
		SetTransferBuffer(New ActiveTransferBuffer())
		If CodeRunning.OnClient() Then Current.PreProcessOnClient()
	End Sub

	Friend Shared Function GetTransferBuffer() As ActiveTransferBuffer
		Return CType(ApplicationContext.GlobalContext("CSLA.TransferBuffer"), ActiveTransferBuffer)
	End Function

	Friend Shared Sub SetTransferBuffer(ByVal obj As ActiveTransferBuffer)
		' Cleared first because GlobalContext.Add fails on an existing key.
		ClearTransferBuffer()
		ApplicationContext.GlobalContext.Add("CSLA.TransferBuffer", obj)
	End Sub

	Friend Shared Sub ClearTransferBuffer()
		If Not GetTransferBuffer() Is Nothing Then
			ApplicationContext.GlobalContext.Remove("CSLA.TransferBuffer")
		End If
	End Sub

#End Region

#Region " Server "
	''' <summary>
	''' Example: a fetcher in mFetched but not in mRequests is skipped, while one in both is run
	''' again. A fetcher already in mCacheObjects is never run twice. Nothing runs until
	''' SetupOnServer has finished.
	''' </summary>
	Friend Sub Fetch(ByVal Fetcher As CacheObjectFetcher)
		If CodeRunning.OnClient() Then Exit Sub
		If Not mSetupOnServerCompleted Then Exit Sub
		If mFetched.Contains(Fetcher) AndAlso Not mRequests.Contains(Fetcher) Then Exit Sub
		If mCacheObjects.ContainsKey(Fetcher) Then Exit Sub

		mCacheObjects.Add(Fetcher, Fetcher.Invoke())
		' On the server the result also goes into the server's own ActiveCache.
		If CodeRunning.OnServer() Then
			ActiveCache.Instance(Fetcher) = mCacheObjects(Fetcher)
			ActiveLog.Current.Log("Fetching " & mCacheObjects(Fetcher).GetType().Name & " into cache buffer using " & Fetcher.Method.Name, "", 0, 0)
		Else
			ActiveLog.Current.Log("Fetching " & mCacheObjects(Fetcher).GetType().Name & " into cache " & Fetcher.Method.Name, "", 0, 0)
		End If
	End Sub

	Public Sub Request(ByVal Fetcher As CacheObjectFetcher)
		' Contains uses delegate equality, so the same method on the same target is queued
		' only once.
		If Not mRequests.Contains(Fetcher) Then
			mRequests.Add(Fetcher)
		End If
	End Sub

	Friend Sub SetupOnServer()
		If CodeRunning.OnClient() Then Exit Sub
		If Not ActivePortal.TopLevel Then Exit Sub
		If mSetupOnServerCompleted Then Exit Sub
		mSetupOnServerCompleted = True

		' Clears the server's log and config first, so state from earlier calls does not mix
		' with the client's.
		ActiveLog.ClearLog()
		ActiveConfig.ClearConfig()

		ActiveLog.Current.Enabled = mLogEnabled
		If mLogEnabled Then
			mLog = ActiveLog.Current
		End If

		' Makes this transferred instance Current, so server code calling Request or Fetch
		' reaches it.
		SetTransferBuffer(Me)
		Enabled = mEnabledTransfer

		If ApplicationContext.ClientContext.Contains("CSLA.CultureName") Then
			ActiveLog.Current.Log("Thread's culture is currently " & Thread.CurrentThread.CurrentCulture.Name() & " (default)", "", 0, 0)
			' CreateSpecificCulture turns a neutral name such as "fr" into a specific culture,
			' which CurrentCulture requires.
			Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(ApplicationContext.ClientContext("CSLA.CultureName").ToString())
			ActiveLog.Current.Log("Setting thread's culture to " & Thread.CurrentThread.CurrentCulture.Name() & " using client context", "", 0, 0)
		End If

		ConfigEnabled = mConfigEnabledTransfer
		If mConfigEnabledTransfer Then
			If Not mConfig Is Nothing Then
				ActiveConfig.SetConfig(mConfig)
			End If
			' Cleared after applying so the same config is not carried back to the client.
			mConfig = Nothing
		End If

		ActiveLog.Current.Log("Executing " & mPortalMethod.ToString() & "() for " & mObjectType, "", 0, 0)

		' Fetch passes its setup check here because mSetupOnServerCompleted was set above.
		For Each Request As CacheObjectFetcher In mRequests
			Fetch(Request)
		Next

		' If the config fetcher ran, its result becomes the active config and is kept for the
		' return trip.
		If mConfigEnabledTransfer AndAlso ActiveCache.Instance.IsCached(New CacheObjectFetcher(AddressOf ActiveConfig.FetchConfig)) Then
			ActiveConfig.SetConfig(CType(ActiveCache.Instance(New CacheObjectFetcher(AddressOf ActiveConfig.FetchConfig)), ActiveConfig))
			mConfig = ActiveConfig.GetConfig()
		End If
	End Sub

	Friend Sub CleanupOnServer()
		If CodeRunning.OnClient() Then Exit Sub
		If Not ActivePortal.TopLevel Then Exit Sub
		If mCleanOnServerCompleted Then Exit Sub
		mCleanOnServerCompleted = True

		ActiveLog.Current().Log("Completing " & mPortalMethod & "() for " & mObjectType, "", 0, 0)

		' Config and requests are not needed on the client, so only results and log go back.
		mConfig = Nothing
		mRequests = Nothing
	End Sub
#End Region

#Region " Cleanup Client "
	Friend Sub PostProcessOnClient()
		If CodeRunning.OnServer() Then Exit Sub
		If Not ActivePortal.TopLevel Then Exit Sub
		If mUpdateClientCacheCompleted Then Exit Sub
		mUpdateClientCacheCompleted = True

		' mLog is set only when logging was enabled for this call.
		If mLogEnabled = True Then
			ActiveLog.Current.AddCached(mLog)
		End If

		' Hands all server results to the client cache; the buffer then drops its copy.
		ActiveCache.Instance.UpdateCache(mCacheObjects)
		mCacheObjects.Clear()
		mCacheObjects = Nothing

		If mConfigEnabledTransfer AndAlso ActiveCache.Instance.IsCached(New CacheObjectFetcher(AddressOf ActiveConfig.FetchConfig)) Then
			ActiveConfig.SetConfig(CType(ActiveCache.Instance(New CacheObjectFetcher(AddressOf ActiveConfig.FetchConfig)), ActiveConfig))
		End If
		mConfig = Nothing
		mLog = Nothing

		' Removes the buffer, so the next top-level call starts with a fresh one.
		ClearTransferBuffer()
	End Sub
#End Region

	''' <summary>
	''' Measures an object by its BinaryFormatter-serialized size in bytes; the stream is closed
	''' even if serialization throws.
	''' </summary>
	Private Shared Function GetLength(ByVal Obj As Object) As Long
		Dim formatter As BinaryFormatter = New BinaryFormatter()
		Dim Length As Long
		Dim stream As New MemoryStream()
		Try
			formatter.Serialize(stream, Obj)
			Length = stream.Length
		Finally
			stream.Close()
		End Try
		Return Length
	End Function

End Class
