' Loads name/value settings from a database table into a read-only collection and hands out one
' instance per thread. Current first looks in the thread's "CSLA.Config" data slot. On a miss it
' calls ActiveCache.Instance.Get with FetchConfig as the loader, and FetchConfig goes through
' ActivePortal.Fetch to the DataPortal_Fetch that reads the table named in appSettings. SetConfig,
' GetConfig and ClearConfig let other code in the assembly store, read or free that same slot. An
' instance put there by SetConfig is what Current returns on that thread until ClearConfig frees
' the slot.
Option Strict On
Option Explicit On

Imports System.Collections
Imports System.Configuration
Imports CSLA.Data

''' <summary> 
'''   Classic Application Configuration Settings Replacement for ASP.NET
''' </summary>
''' <remarks>
'''   Classic Application Configuration Settings Replacement for ASP.NET
''' </remarks>
<Serializable()> _
Public Class ActiveConfig
    Inherits ActiveReadOnlyBase

#Region " Serialization Support "

    ''' <summary>
    ''' Carries no data. It only gives FetchConfig a serializable criteria object to pass to
    ''' ActivePortal.Fetch, and DataPortal_Fetch casts it back but reads nothing from it.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region " Business Methods "

    ''' <summary>
    ''' Maps setting name to value, both as strings, and is rebuilt from scratch on each
    ''' DataPortal_Fetch.
    ''' </summary>
    Private mItems As New Hashtable

#End Region

#Region " Properties "

    Public ReadOnly Property Count() As Integer
        Get
            Return mItems.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As String) As String
        Get
            ' A missing key returns an empty string rather than Nothing, so callers cannot tell an
            ' absent setting from one stored as empty.
            If mItems.ContainsKey(Key) Then
                Return mItems.Item(Key).ToString
            Else
                Return ""
            End If
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Sub New()
        ' Restrict factory creation
    End Sub

#End Region

#Region "Shared Current"

    Public Shared ReadOnly Property Current() As ActiveConfig
        Get
            ' This check runs on every call, before the thread slot is read, so turning config off
            ' makes Current fail even on a thread that already holds an instance.
            If Not ActiveTransferBuffer.ConfigEnabled Then
                Throw New Exception("ActiveConfig is not enabled")
            End If
            Dim retVal As ActiveConfig

            Dim ds As LocalDataStoreSlot = Threading.Thread.GetNamedDataSlot("CSLA.Config")
            retVal = CType(Threading.Thread.GetData(ds), ActiveConfig)

            ' Only the first call on a thread goes to the cache. The result is stored in the slot,
            ' so later calls on that thread skip the cache.
            If retVal Is Nothing Then
                retVal = CType(ActiveCache.Instance.Get(AddressOf ActiveConfig.FetchConfig), ActiveConfig)
                Threading.Thread.SetData(ds, retVal)
            End If

            Return retVal
        End Get
    End Property

    Friend Overloads Shared Function SetConfig(ByVal obj As ActiveConfig) As Boolean
        Dim ds As LocalDataStoreSlot = Threading.Thread.GetNamedDataSlot("CSLA.Config")
        Threading.Thread.SetData(ds, obj)
    End Function

    Friend Overloads Shared Sub ClearConfig()
        ' A named slot is shared by all threads, so freeing it drops every thread's stored
        ' instance, and the next Current on any thread fetches through the cache again.
        Threading.Thread.FreeNamedDataSlot("CSLA.Config")
    End Sub

    Friend Shared ReadOnly Property GetConfig() As ActiveConfig
        Get
            Return CType(Threading.Thread.GetData(Threading.Thread.GetNamedDataSlot("CSLA.Config")), ActiveConfig)
        End Get
    End Property

#End Region

#Region " Data Access "

    <CacheFetcher("", "", -1)> _
    Public Shared Function FetchConfig() As Object
        Return CType(ActivePortal.Fetch(New Criteria), ActiveConfig)
    End Function

    Protected Overrides Sub DataPortal_Fetch(ByVal Criteria As Object)
        Dim crit As Criteria = DirectCast(Criteria, Criteria)

        Dim DBString As String = ""
        Dim CnstTable As String = ""
        Dim CnstKey As String = ""
        Dim CnstValue As String = ""

        ' Cleared first so that a repeated fetch on the same instance cannot hit Hashtable.Add's
        ' duplicate-key exception with old entries.
        mItems.Clear()
        Dim settings As Collections.Specialized.NameValueCollection
        settings = System.Configuration.ConfigurationSettings.AppSettings

        ' Get the settings we need from web.config
        DBString = settings.Item("Config:DB")

        ' The table, key column and value column fall back to Configuration, Name and Value when
        ' their appSettings entries are missing or empty. For example, with only Config:DB set,
        ' the query becomes "select * from Configuration".
        CnstTable = settings.Item("Config:Table")
        If CnstTable = "" Then
            CnstTable = "Configuration"
        End If

        CnstKey = settings.Item("Config:KeyField")
        If CnstKey = "" Then
            CnstKey = "Name"
        End If

        CnstValue = settings.Item("Config:ValueField")
        If CnstValue = "" Then
            CnstValue = "Value"
        End If
        settings = Nothing

        ' Open the configuration DB
        Dim cn As New SqlClient.SqlConnection(DB(DBString))
        cn.Open()
        Try

            Dim cm As SqlClient.SqlCommand = cn.CreateCommand()
            Try

                ' Create the base select command
                Dim select_sql As String = "select * "

                ' Add the FROM clause
                select_sql += "from " & CnstTable

                ' Create the select command with the criteria
                cm.CommandText = select_sql

                ' Open a Data Reader
                Dim dr As New SafeDataReader(cm.ExecuteReader())
                ' The nested Finally blocks close the reader, the command and the connection in
                ' reverse order of opening, so each is released even when Read or Add throws.
                Try
                    Do While dr.Read()
                        ' Hashtable.Add throws on a key already present, so two rows with the same
                        ' key make the whole fetch fail; a later row never overwrites an earlier
                        ' one.
                        mItems.Add(dr.GetString(CnstKey), dr.GetString(CnstValue))
                    Loop
                Finally
                    dr.Close() ' Close the select reader
                End Try
            Finally
                cm.Dispose() ' close the select command
            End Try
        Finally
            cn.Close() ' Close the connection
        End Try

    End Sub

#End Region

End Class
