Option Strict On
Option Explicit On

Imports System.Security.Permissions

''' <summary>
''' This attribute provides contextual information for the ActiveCache
''' to use within a method decorated with the ActiveCache delegate signature.
''' </summary>
''' <remarks>
''' This attribute provides contextual information for the ActiveCache
''' to use within a method decorated with the ActiveCache delegate signature.
''' </remarks>
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=False, Inherited:=True)>
Public class CacheFetcher
    Inherits Attribute

    Protected mExpirationSeconds As Long = -1
    Protected mSubscribeEvent As String = ""
    Protected mNotifyEvent As String = ""

#Region " Construction "

    Public Sub New(Optional ByVal SubscribeEventName As String = "", Optional ByVal NotifyEventName As String = "", Optional ByVal ExpireSeconds As Long = -1)
        Me.mSubscribeEvent = SubscribeEventName
        Me.mNotifyEvent = NotifyEventName
        Me.mExpirationSeconds = ExpireSeconds
    End Sub

    Public Sub New(ByVal ExpireSeconds As Long, Optional ByVal SubscribeEventName As String = "", Optional ByVal NotifyEventName As String = "")
        Me.New(SubscribeEventName, NotifyEventName, ExpireSeconds)
    End Sub

#End Region

#Region " Attribute Properties "

    Public Property ExpirationSeconds() As Long
        Get
            Return mExpirationSeconds
        End Get
        Set(ByVal Value As Long)
            mExpirationSeconds = Value
        End Set
    End Property

    Public Property SubscribeEvent() As String
        Get
            Return mSubscribeEvent
        End Get

        Set(ByVal Value As String)
            mSubscribeEvent = Value
        End Set
    End Property

    Public Property NotifyEvent() As String
        Get
            Return mNotifyEvent
        End Get
        Set(ByVal Value As String)
            mNotifyEvent = Value
        End Set
    End Property

#End Region

End Class
