Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Security.Permissions

''' <summary>
''' Provides access to the data required to use
''' an entry within the ActiveCache.
''' </summary>
''' <remarks>
''' Provides access to the data required to use
''' an entry within the ActiveCache.
''' </remarks>
Friend Class CacheUsage

#Region " Business Methods "

    Private mFetcher As CacheObjectFetcher = Nothing
    Private mNotifyEvent As String = ""

#End Region

#Region " Constructors "

    Friend Sub New(ByVal CacheFetcher As CacheObjectFetcher, _
        Optional ByVal NotifyEventName As String = "")

        mFetcher = CacheFetcher
        mNotifyEvent = NotifyEventName
    End Sub

#End Region

#Region " Properties "

    Friend ReadOnly Property Fetcher() As CacheObjectFetcher
        Get
            Return mFetcher
        End Get
    End Property

    Friend ReadOnly Property NotifyEvent() As String
        Get
            Return mNotifyEvent
        End Get
    End Property

#End Region

End Class
