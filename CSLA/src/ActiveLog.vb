Imports System.Threading

#If Not Remoting Then
''' <summary>
''' Bounded in-memory list of log entries, one list per thread through Current, with running totals
''' of calls and bytes.
''' </summary>
<Serializable()> _
Public Class ActiveLog
  Inherits ActiveReadOnlyCollectionBase

#Region " Properties "

  ''' <summary>
  ''' Logging is off by default; Log, AddCached and DoAdd all return without effect until Enabled is
  ''' set.
  ''' </summary>
  Private mEnabled As Boolean = False
  ''' <summary>
  ''' Size of the rolling window; once it is reached, each new entry evicts the oldest. It must be
  ''' at least 1, as DoAdd otherwise calls RemoveAt(0) on an empty list.
  ''' </summary>
  Private mMaxEntries As Integer = 100
  Private mNextID As Integer = 1

  ''' <summary>
  ''' These totals count every entry ever added, including evicted ones, so they can exceed what the
  ''' list still holds.
  ''' </summary>
  Private mTotalCalls As Long = 0
  Private mBytesSent As Long = 0
  Private mBytesReceived As Long = 0

  Public Property Enabled() As Boolean
    Get
      Return mEnabled
    End Get
    Set(ByVal Value As Boolean)
      mEnabled = Value
    End Set
  End Property

  Public Property MaxEntries() As Integer
    Get
      Return mMaxEntries
    End Get
    Set(ByVal Value As Integer)
      mMaxEntries = Value
    End Set
  End Property

  Public ReadOnly Property TotalCalls() As Long
    Get
      Return mTotalCalls
    End Get
  End Property

  Public ReadOnly Property BytesSent() As Long
    Get
      Return mBytesSent
    End Get
  End Property

  Public ReadOnly Property BytesReceived() As Long
    Get
      Return mBytesReceived
    End Get
  End Property

  Public Sub Log(ByVal Text As String, Optional ByVal Category As String = "", Optional ByVal BytesSent As Long = 0, Optional ByVal BytesReceived As Long = 0)
    If Not mEnabled Then Exit Sub

    Dim Curr As ActiveLog.Info
    Curr = New ActiveLog.Info
    Curr.ID = mNextID
    Curr.Date = Now()
    Curr.Category = Category
    Curr.Text = Text
    ' Negative byte counts are recorded as zero; CInt raises an OverflowException for counts above
    ' Integer.MaxValue.
    Curr.BytesSent = CInt(IIf(BytesSent > 0, BytesSent, 0))
    Curr.BytesReceived = CInt(IIf(BytesReceived > 0, BytesReceived, 0))
    Curr.OnServer = CodeRunning.OnServer()
    DoAdd(Curr)
  End Sub

  ''' <summary>
  ''' Copies entries from another log into this one and renumbers them in this log's ID sequence.
  ''' </summary>
  Friend Sub AddCached(ByVal CachedLog As ActiveLog)
    If Not mEnabled Then Exit Sub
    If CachedLog Is Nothing Then Exit Sub

    If CachedLog.Count > 0 Then
      Dim Curr As ActiveLog.Info
      Dim i As Integer
      For i = 0 To CachedLog.Count - 1
        ' Info is a structure, so Curr is a copy, and renumbering it leaves the entry in CachedLog
        ' unchanged.
        Curr = CachedLog.Item(i)
        Curr.ID = mNextID
        DoAdd(Curr)
      Next
    End If
  End Sub

  Private Sub DoAdd(ByVal Info As Info)
    If Not mEnabled Then Exit Sub

    ' For example, with MaxEntries at 100 and 100 entries held, entry 0 is removed and ItemDeleted
    ' is raised before the new entry is appended.
    If Me.InnerList.Count >= mMaxEntries Then
      Me.InnerList.RemoveAt(0)
      MyBase.OnListChanged(New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemDeleted, 0))
    End If

    Dim i As Integer

    i = InnerList.Add(Info)

    ' Only entries whose Category is exactly "Portal call" count as calls; bytes are summed for
    ' every category.
    If Info.Category = "Portal call" Then mTotalCalls = mTotalCalls + 1
    mBytesSent = mBytesSent + Info.BytesSent
    mBytesReceived = mBytesReceived + Info.BytesReceived

    ' ItemAdded is raised before the Reset that follows, so bound lists see both the single insert
    ' and a full refresh.
    MyBase.OnListChanged(New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemAdded, i))
    mNextID = mNextID + 1
    NotifyEvent(BusinessEvents.IsDirty, True)
    MyBase.OnListChanged(New System.ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.Reset, 0))
  End Sub

  Default Public ReadOnly Property Item(ByVal Index As Integer) As ActiveLog.Info
    Get
      Return CType(List.Item(Index), Info)
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return "Log"
  End Function

  ''' <summary>
  ''' Lazily creates one log per thread in the named data slot; later calls on the same thread get
  ''' the same instance.
  ''' </summary>
  Public Shared ReadOnly Property Current() As ActiveLog
    Get
      Dim Result As ActiveLog
      Result = CType(Thread.GetData(Thread.GetNamedDataSlot("CSLA.Log")), ActiveLog)
      If Result Is Nothing Then
        Result = New ActiveLog
        Thread.SetData(Thread.GetNamedDataSlot("CSLA.Log"), Result)
      End If
      Return Result
    End Get
  End Property

  ''' <summary>
  ''' Unlike Current, returns Nothing when this thread has no log yet.
  ''' </summary>
  Friend Shared Function GetLog() As ActiveLog
    Return CType(Thread.GetData(Thread.GetNamedDataSlot("CSLA.Log")), ActiveLog)
  End Function

  ''' <summary>
  ''' FreeNamedDataSlot drops the slot name for the whole process, so the next Current call on any
  ''' thread starts a fresh log.
  ''' </summary>
  Friend Shared Sub ClearLog()
    Thread.FreeNamedDataSlot("CSLA.Log")
  End Sub

#End Region

#Region " Collection to store Entries "

  <Serializable()> _
  Public Structure Info
    Private mID As Integer
    Private mDate As Date
    Private mCategory As String
    Private mText As String
    Private mBytesSent As Long
    Private mBytesReceived As Long
    Private mOnServer As Boolean

    Public Property ID() As Integer
      Get
        Return mID
      End Get
      Set(ByVal Value As Integer)
        mID = Value
      End Set
    End Property

    Public Property [Date]() As Date
      Get
        Return mDate
      End Get
      Set(ByVal Value As Date)
        mDate = Value
      End Set
    End Property

    ''' <summary>
    ''' The date with seven fractional-second digits; the setter ignores its value.
    ''' </summary>
    Public Property PreciseDate() As String
      Get
        Return Format(mDate, "dd.MM.yyyy HH:mm:ss:fffffff")
      End Get
      Set(ByVal Value As String)
      End Set
    End Property

    Public Property Category() As String
      Get
        Return mCategory
      End Get
      Set(ByVal Value As String)
        mCategory = Value
      End Set
    End Property

    Public Property Text() As String
      Get
        Return mText
      End Get
      Set(ByVal Value As String)
        mText = Value
      End Set
    End Property

    Public Property BytesSent() As Long
      Get
        Return mBytesSent
      End Get
      Set(ByVal Value As Long)
        mBytesSent = Value
      End Set
    End Property

    Public Property BytesReceived() As Long
      Get
        Return mBytesReceived
      End Get
      Set(ByVal Value As Long)
        mBytesReceived = Value
      End Set
    End Property

    Public Property OnServer() As Boolean
      Get
        Return mOnServer
      End Get
      Set(ByVal Value As Boolean)
        mOnServer = Value
      End Set
    End Property

    ''' <summary>
    ''' Derived from OnServer; the setter ignores its value.
    ''' </summary>
    Public Property Location() As String
      Get
        Return IIf(mOnServer, "Server", "Client").ToString
      End Get
      Set(ByVal Value As String)
      End Set
    End Property

  End Structure

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Private, so Current is the only way to get an instance. Registering on the "Log" channel makes
  ''' ChannelNotification receive that channel's events.
  ''' </summary>
  Private Sub New()
    MyBase.AllowSort = True
    RegisterToChannel("Log")
  End Sub

#End Region

#Region " Observer "

  Protected Overrides Sub ChannelNotification(ByVal Evt As Observer.ChannelEvent)
    ' Exception events become entries with an empty category, so they join the list but not
    ' TotalCalls. Evt.Value must be an Exception, or the cast throws.
    If Evt.Channel = "Log" AndAlso Evt.Name = "Exception" Then
      Log(Evt.Source.GetType.Name & " - " & CType(Evt.Value, Exception).Message)
    End If
  End Sub

#End Region

End Class
#End If
