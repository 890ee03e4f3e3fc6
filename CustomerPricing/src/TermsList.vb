''' <summary>
''' Name/value list of the accounting system's active standard terms, keyed by ListID with the
''' terms name as the value; invoices and sales orders send the key as TermsRef.
''' </summary>
<Serializable()> _
Public Class TermsList
    Inherits CSLA.ActiveNameValueList

#Region " Business Methods "

    ''' <summary>
    ''' Creates an empty list and fills it through Fetch, leaving the session open.
    ''' </summary>
    Public Overloads Shared Function GetTermsList() As TermsList

        Dim Terms As TermsList
        Terms = New TermsList

        Terms.Fetch(New Criteria)

        Return Terms

    End Function

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

    Private Sub New(ByVal Info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(Info, context)
    End Sub

#End Region

#Region " Criteria "

    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reuses the open session when SessionBegun is set and reads one active-only query. A missing
    ''' reply, or a reply of another type, leaves the list empty.
    ''' </summary>
    Protected Sub Fetch(ByVal Criteria As Object, Optional ByVal CloseConnection As Boolean = False)

        If Not SessionBegun Then
            OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
        End If
        BeginNewQBRequest()

        Try

            Dim _query As QBFC4Lib.IStandardTermsQuery
            Dim _response As QBFC4Lib.IResponse
            Dim _retList As QBFC4Lib.IStandardTermsRetList
            Dim _ret As QBFC4Lib.IStandardTermsRet
            Dim i As Integer

            _query = msgSetRequest.AppendStandardTermsQueryRq()
            _query.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC4Lib.ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                If _response.Type.GetValue = QBFC4Lib.ENResponseType.rtStandardTermsQueryRs And _
                _response.Detail.Type.GetValue = QBFC4Lib.ENObjectType.otStandardTermsRetList Then

                    _retList = _response.Detail

                    For i = 0 To _retList.Count - 1
                        _ret = _retList.GetAt(i)
                        If Not _ret Is Nothing And _
                            Not _ret.Name Is Nothing And _
                            Not _ret.ListID Is Nothing Then

                            Me.Add(_ret.ListID.GetValue, _ret.Name.GetValue)
                        End If
                    Next

                End If
            End If

        Finally
            If CloseConnection Then
                EndSessionCloseConnection()
            End If
        End Try

    End Sub

#End Region

End Class
