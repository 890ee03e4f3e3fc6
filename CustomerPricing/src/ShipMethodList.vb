Imports CSLA
Imports QBFC4Lib
Imports System.Runtime.Serialization

''' <summary>
''' Name/value list of the accounting system's active shipping methods, keyed by ListID with the
''' method name as the value.
''' </summary>
<Serializable()> _
Public Class ShipMethodList
    Inherits ActiveNameValueList

#Region " Business Methods "

    ''' <summary>
    ''' Creates an empty list and fills it through Fetch. CloseConnection is left at False, so the
    ''' session used for the query is not ended here.
    ''' </summary>
    Public Overloads Shared Function GetShipMethodList() As ShipMethodList

        Dim ShipMethods As ShipMethodList
        ShipMethods = New ShipMethodList

        ShipMethods.Fetch(New Criteria)

        Return ShipMethods

    End Function

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The runtime calls this when a serialized list is rebuilt, and it passes the stored data on
    ''' to the base list.
    ''' </summary>
    Private Sub New(ByVal Info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(Info, context)
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' An empty marker that is handed to Fetch and ignored there, since active status is the only
    ''' filter applied.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reuses the open session when SessionBegun is set, starts a new request, appends one query
    ''' and reads its first response. A missing reply, or a reply of another type, leaves the list
    ''' empty.
    ''' </summary>
    Protected Sub Fetch(ByVal Criteria As Object, Optional ByVal CloseConnection As Boolean = False)


        If Not SessionBegun Then
            OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        End If
        BeginNewQBRequest()

        Try

            Dim _shipMethodQuery As IShipMethodQuery
            Dim _response As QBFC4Lib.IResponse
            Dim _responseType As ENResponseType
            Dim _objectType As ENObjectType
            Dim _shipMethodRetList As IShipMethodRetList
            Dim _shipMethodRet As IShipMethodRet
            Dim i As Integer

            _shipMethodQuery = msgSetRequest.AppendShipMethodQueryRq()
            ' The accounting system drops inactive shipping methods before replying, so they never
            ' reach this list.
            _shipMethodQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                If _responseType = ENResponseType.rtShipMethodQueryRs And _
                _objectType = ENObjectType.otShipMethodRetList Then

                    ' Handle the response
                    _shipMethodRetList = _response.Detail

                    For i = 0 To _shipMethodRetList.Count - 1
                        _shipMethodRet = _shipMethodRetList.GetAt(i)
                        If Not _shipMethodRet Is Nothing And _
                            Not _shipMethodRet.Name Is Nothing And _
                            Not _shipMethodRet.ListID Is Nothing Then

                            ' Entries keep the order of the response, and an entry with no name or
                            ' ListID is left out.
                            Me.Add(_shipMethodRet.ListID.GetValue, _shipMethodRet.Name.GetValue)
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The session ends only when the caller asks for it, and this happens even when the
            ' query threw.
            If CloseConnection Then
                EndSessionCloseConnection()
            End If
        End Try

    End Sub


#End Region

End Class
