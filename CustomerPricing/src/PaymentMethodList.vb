Imports CSLA
Imports QBFC4Lib
Imports System.Runtime.Serialization

''' <summary>
''' Name/value list of active payment methods, keyed by ListID with the method's Name as the value.
''' It is filled once by the factory.
''' </summary>
<Serializable()> _
Public Class PaymentMethodList
    Inherits ActiveNameValueList

#Region " Business Methods "

    ''' <summary>
    ''' Fills a new list on each call and leaves the session open, because CloseConnection stays
    ''' False.
    ''' </summary>
    Public Overloads Shared Function GetPaymentMethodList() As PaymentMethodList

        Dim PaymentMethods As PaymentMethodList
        PaymentMethods = New PaymentMethodList

        PaymentMethods.Fetch(New Criteria)

        Return PaymentMethods

    End Function

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' This constructor is needed to rebuild a serialized instance, and all restored data goes to
    ''' the base list.
    ''' </summary>
    Private Sub New(ByVal Info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(Info, context)
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Private and empty, so Fetch is only ever given this marker, and Fetch does not read it.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

#End Region

#Region " Data Access "

    ''' <summary>
    ''' If no session is running, one is opened first; a running session is reused. A fresh request
    ''' is then started so that only the payment method query is sent.
    ''' </summary>
    Protected Sub Fetch(ByVal Criteria As Object, Optional ByVal CloseConnection As Boolean = False)


        If Not SessionBegun Then
            OpenConnectionBeginSession(ENConnectionType.ctLocalQBDLaunchUI, ENOpenMode.omMultiUser)
        End If
        BeginNewQBRequest()

        Try

            Dim _paymentMethodQuery As IPaymentMethodQuery
            Dim _response As QBFC4Lib.IResponse
            Dim _responseType As ENResponseType
            Dim _objectType As ENObjectType
            Dim _paymentMethodRetList As IPaymentMethodRetList
            Dim _paymentMethodRet As IPaymentMethodRet
            Dim i As Integer

            _paymentMethodQuery = msgSetRequest.AppendPaymentMethodQueryRq()
            ' The active-only filter means retired payment methods are never offered.
            _paymentMethodQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asActiveOnly)

            _response = GetQBResponse(0)
            If Not _response Is Nothing Then
                _responseType = _response.Type.GetValue
                _objectType = _response.Detail.Type.GetValue

                ' Only a payment method list reply is read. Any other reply leaves the list empty
                ' without raising an error.
                If _responseType = ENResponseType.rtPaymentMethodQueryRs And _
                _objectType = ENObjectType.otPaymentMethodRetList Then

                    ' Handle the response
                    _paymentMethodRetList = _response.Detail

                    For i = 0 To _paymentMethodRetList.Count - 1
                        _paymentMethodRet = _paymentMethodRetList.GetAt(i)
                        If Not _paymentMethodRet Is Nothing And _
                            Not _paymentMethodRet.Name Is Nothing And _
                            Not _paymentMethodRet.ListID Is Nothing Then

                            ' Each ListID becomes a key and each Name a value. Entries with either
                            ' part missing are dropped.
                            Me.Add(_paymentMethodRet.ListID.GetValue, _paymentMethodRet.Name.GetValue)
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The session stays open unless the caller passes CloseConnection as True.
            If CloseConnection Then
                EndSessionCloseConnection()
            End If
        End Try

    End Sub


#End Region

End Class
