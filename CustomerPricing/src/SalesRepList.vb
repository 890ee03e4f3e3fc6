Imports CSLA
Imports QBFC4Lib
Imports System.Runtime.Serialization

''' <summary>
''' Name/value list of active sales reps, keyed by ListID. The value is the full name of the entity
''' each rep refers to through SalesRepEntityRef.
''' </summary>
<Serializable()> _
Public Class SalesRepList
    Inherits ActiveNameValueList

#Region " Business Methods "

    ''' <summary>
    ''' Builds a new list on every call. Fetch runs without CloseConnection, so the session it opens
    ''' or reuses stays open afterwards.
    ''' </summary>
    Public Overloads Shared Function GetSalesRepList() As SalesRepList

        Dim SalesReps As SalesRepList
        SalesReps = New SalesRepList

        SalesReps.Fetch(New Criteria)

        Return SalesReps

    End Function

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Used when a serialized list is rebuilt; it hands the stored name/value data to the base
    ''' list.
    ''' </summary>
    Private Sub New(ByVal Info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(Info, context)
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Fetch takes this object but never reads it, because every active rep is loaded.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Follows the same session and request steps as the other lookup lists. Only one query is
    ''' appended, so the first response is the one read.
    ''' </summary>
    Protected Sub Fetch(ByVal Criteria As Object, Optional ByVal CloseConnection As Boolean = False)


        If Not SessionBegun Then
            OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        End If
        BeginNewQBRequest()

        Try

            Dim _salesRepQuery As ISalesRepQuery
            Dim _response As QBFC4Lib.IResponse
            Dim _responseType As ENResponseType
            Dim _objectType As ENObjectType
            Dim _salesRepRetList As ISalesRepRetList
            Dim _salesRepRet As ISalesRepRet
            Dim i As Integer

            _salesRepQuery = msgSetRequest.AppendSalesRepQueryRq()
            _salesRepQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                ' The response type and the detail object type must both match before the detail
                ' is treated as a sales rep list. Any other reply adds nothing.
                If _responseType = ENResponseType.rtSalesRepQueryRs And _
                _objectType = ENObjectType.otSalesRepRetList Then

                    ' Handle the response
                    _salesRepRetList = _response.Detail

                    For i = 0 To _salesRepRetList.Count - 1
                        _salesRepRet = _salesRepRetList.GetAt(i)
                        If Not _salesRepRet Is Nothing And _
                            Not _salesRepRet.SalesRepEntityRef.FullName Is Nothing And _
                            Not _salesRepRet.ListID Is Nothing Then

                            ' A rep is skipped when its entity reference has no FullName or when
                            ' it has no ListID.
                            Me.Add(_salesRepRet.ListID.GetValue, _salesRepRet.SalesRepEntityRef.FullName.GetValue)
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed only on request, whether the fetch succeeded or threw.
            If CloseConnection Then
                EndSessionCloseConnection()
            End If
        End Try

    End Sub


#End Region

End Class
