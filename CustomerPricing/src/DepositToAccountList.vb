Imports CSLA
Imports QBFC4Lib
Imports System.Runtime.Serialization

''' <summary>
''' Name/value list of active bank accounts, keyed by ListID with the account Name as the value, for
''' choosing where a payment is deposited.
''' </summary>
<Serializable()> _
Public Class DepositToAccountList
    Inherits ActiveNameValueList

#Region " Business Methods "

    ''' <summary>
    ''' Each call builds and fills a new list without ending the session.
    ''' </summary>
    Public Overloads Shared Function GetDepositToAccountList() As DepositToAccountList

        Dim DepositToAccounts As DepositToAccountList
        DepositToAccounts = New DepositToAccountList

        DepositToAccounts.Fetch(New Criteria)

        Return DepositToAccounts

    End Function

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The runtime uses this when restoring a serialized list, and it delegates all restoring to
    ''' the base list.
    ''' </summary>
    Private Sub New(ByVal Info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(Info, context)
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Only a marker for Fetch. The account type and status filters are fixed inside Fetch, not
    ''' taken from here.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Uses the same session reuse and fresh-request steps as the other lookup lists, then sends a
    ''' single filtered account query.
    ''' </summary>
    Protected Sub Fetch(ByVal Criteria As Object, Optional ByVal CloseConnection As Boolean = False)


        If Not SessionBegun Then
            OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        End If
        BeginNewQBRequest()

        Try

            Dim _accountQuery As IAccountQuery
            Dim _response As QBFC4Lib.IResponse
            Dim _responseType As ENResponseType
            Dim _objectType As ENObjectType
            Dim _accountRetList As IAccountRetList
            Dim _accountRet As IAccountRet
            Dim i As Integer

            _accountQuery = msgSetRequest.AppendAccountQueryRq()
            ' Only the bank type is added to the type filter, so other account types never come
            ' back. The active-only status below narrows the result further.
            _accountQuery.ORAccountListQuery.AccountListFilter.AccountTypeList.Add(ENAccountType.atBank)
            _accountQuery.ORAccountListQuery.AccountListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                ' A reply of any other type, or a missing reply, leaves the list empty.
                If _responseType = ENResponseType.rtAccountQueryRs And _
                _objectType = ENObjectType.otAccountRetList Then

                    ' Handle the response
                    _accountRetList = _response.Detail

                    For i = 0 To _accountRetList.Count - 1
                        _accountRet = _accountRetList.GetAt(i)
                        If Not _accountRet Is Nothing And _
                            Not _accountRet.Name Is Nothing And _
                            Not _accountRet.ListID Is Nothing Then

                            ' Name is used rather than a full path, so a subaccount is listed by
                            ' its own name.
                            Me.Add(_accountRet.ListID.GetValue, _accountRet.Name.GetValue)
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection ends only when the caller asks, even after an exception.
            If CloseConnection Then
                EndSessionCloseConnection()
            End If
        End Try

    End Sub


#End Region

End Class
