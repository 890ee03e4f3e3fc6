Imports System

''' <summary>
''' Thin helper over the product list type: each call asks ProductList.GetProductList for a
''' fresh list instead of reading the copy cached in LookupLists.
''' </summary>
Public Class Products

    Private Shared mProductList As ProductList

    Public Shared Function GetProductList() As ProductList
        Return ProductList.GetProductList()
    End Function

    ''' <summary>
    ''' Finds the product whose ProductID equals ID by a linear scan of a freshly fetched list.
    ''' The first match wins. When nothing matches, the function ends without a Return, so the
    ''' caller gets the default value of Structures.ProductInfo.
    ''' </summary>
    Public Shared Function GetProduct(ByVal ID As String) As Structures.ProductInfo
        Dim ProductList As ProductList
        ProductList = ProductList.GetProductList

        For Each ProductObj As Structures.ProductInfo In ProductList
            If ProductObj.ProductID = ID Then
                Return ProductObj
            End If
        Next
    End Function

End Class

''' <summary>
''' Process-wide cache of lookup lists, with one shared field per list. Each accessor loads its
''' list on first use and then hands back the same object until it is called with Refresh set to
''' True.
''' </summary>
Public Class LookupLists

    Private Shared mProductList As ProductList
    Private Shared mShipMethodList As ShipMethodList
    Private Shared mTemplateList As TemplateList
    Private Shared mCustomerList As CustomerList
    Private Shared mTermsList As TermsList
    Private Shared mSalesRepList As SalesRepList
    Private Shared mDepositToAccountList As DepositToAccountList
    Private Shared mPaymentMethodList As PaymentMethodList

    ''' <summary>
    ''' A Nothing field or Refresh = True triggers a reload through the list type's shared
    ''' factory; otherwise the cached list is returned unchanged. The other accessors below
    ''' follow the same pattern for their own field.
    ''' </summary>
    Public Shared Function ProductList(Optional ByVal Refresh As Boolean = False) As ProductList
        If mProductList Is Nothing OrElse Refresh = True Then
            mProductList = ProductList.GetProductList
        End If
        Return mProductList
    End Function

    Public Shared Function ShipMethodList(Optional ByVal Refresh As Boolean = False) As ShipMethodList
        If mShipMethodList Is Nothing OrElse Refresh = True Then
            mShipMethodList = ShipMethodList.GetShipMethodList
        End If
        Return mShipMethodList
    End Function

    Public Shared Function TemplateList(Optional ByVal Refresh As Boolean = False) As TemplateList
        If mTemplateList Is Nothing OrElse Refresh = True Then
            mTemplateList = TemplateList.GetTemplateList
        End If
        Return mTemplateList
    End Function

    Public Shared Function CustomerList(Optional ByVal Refresh As Boolean = False) As CustomerList
        If mCustomerList Is Nothing OrElse Refresh = True Then
            mCustomerList = CustomerList.GetCustomerList
        End If
        Return mCustomerList
    End Function

    Public Shared Function TermsList(Optional ByVal Refresh As Boolean = False) As TermsList
        If mTermsList Is Nothing OrElse Refresh = True Then
            mTermsList = TermsList.GetTermsList
        End If
        Return mTermsList
    End Function

    Public Shared Function SalesRepList(Optional ByVal Refresh As Boolean = False) As SalesRepList
        If mSalesRepList Is Nothing OrElse Refresh = True Then
            mSalesRepList = SalesRepList.GetSalesRepList
        End If
        Return mSalesRepList
    End Function

    Public Shared Function DepositToAccountList(Optional ByVal Refresh As Boolean = False) As DepositToAccountList
        If mDepositToAccountList Is Nothing OrElse Refresh = True Then
            mDepositToAccountList = DepositToAccountList.GetDepositToAccountList
        End If
        Return mDepositToAccountList
    End Function

    Public Shared Function PaymentMethodList(Optional ByVal Refresh As Boolean = False) As PaymentMethodList
        If mPaymentMethodList Is Nothing OrElse Refresh = True Then
            mPaymentMethodList = PaymentMethodList.GetPaymentMethodList
        End If
        Return mPaymentMethodList
    End Function

    ''' <summary>
    ''' Only the product cache is touched: it is reloaded even when already cached. The other
    ''' seven caches stay as they are.
    ''' </summary>
    Public Shared Sub Refresh()
        mProductList = LookupLists.ProductList(True)
    End Sub

End Class
