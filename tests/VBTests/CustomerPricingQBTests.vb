' Checks the QuickBooks-facing layer against a company file written by TestCompany. It covers the
' lookup lists filled from that file, their reload after the file changes, what an open session
' reports, and how a failed connection is reported through QBErrorConnectingEvent and retried.
' QBUtil keeps the session and connection status between calls, so each test first opens its own
' file, which also ends any session left open.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports CustomerPricing
Imports Xunit

Public Class CustomerPricingQBTests

    Private Shared Function Pairs(ByVal list As CSLA.ActiveNameValueList) As String
        ' Renders a name-value list as key=value pairs, in the order BindableList gives them.
        Return String.Join(",", list.BindableList.Cast(Of DictionaryEntry).Select(Function(e) e.Key & "=" & e.Value))
    End Function

    <Fact>
    Public Sub LookupListsLoadActiveEntriesOfTheCompanyFile()
        TestCompany.Open()
        Dim products As String = String.Join(",", LookupLists.ProductList(True).Cast(Of Structures.ProductInfo).Select(Function(p) p.ProductID & ":" & p.Description & ":" & p.Price & ":" & p.ProductType.ToString()))
        ' The list starts with a blank entry and then follows the file's item order, leaving out
        ' the inactive saw X. Each description and price come from whichever attributes the item
        ' type carries: Desc/Price, SalesDesc/SalesPrice or ItemDesc.
        Assert.Equal("::0:NoneInventory,N:Work gloves:4.5:NoneInventory,I:Claw hammer:18:Inventory,S:Local delivery:25:Service,O:Handling fee:3:OtherCharge,T:Subtotal:0:Subtotal", products)
        ' Inactive C9 is dropped, and FullName is the customer's Name.
        Assert.Equal("C1=Acme", String.Join(",", LookupLists.CustomerList(True).Cast(Of Structures.CustomerInfo).Select(Function(c) c.ID & "=" & c.FullName)))
        Assert.Equal("SM1=UPS", Pairs(LookupLists.ShipMethodList(True)))
        Assert.Equal("T30=Net 30", Pairs(LookupLists.TermsList(True)))
        ' The rep's name comes from its SalesRepEntityRef FullName.
        Assert.Equal("SR1=Dana Reyes", Pairs(LookupLists.SalesRepList(True)))
        ' Only the bank account A1 is listed; the income account A2 is not.
        Assert.Equal("A1=Checking", Pairs(LookupLists.DepositToAccountList(True)))
        Assert.Equal("PM1=Cash", Pairs(LookupLists.PaymentMethodList(True)))
    End Sub

    <Fact>
    Public Sub RefreshReloadsTheProductList()
        Dim file As String = TestCompany.Open()
        LookupLists.ProductList(True)
        Dim company As XDocument = XDocument.Load(file)
        ' The file is changed behind the already loaded list, so a list that was not reloaded
        ' would have no S2.
        company.Root.Add(<ItemService ListID="S2" Name="Setup" SalesDesc="Setup" SalesPrice="40"/>)
        company.Save(file)
        QBUtil.EndSessionCloseConnection()
        LookupLists.Refresh()
        Assert.Equal(40.0, LookupLists.ProductList()("S2").Price)
    End Sub

    <Fact>
    Public Sub SessionReportsHighestVersionAndSavesCompanyFileLocation()
        Dim file As String = TestCompany.Open("1.0 3.0 2.1")
        QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
        ' The highest offered version, 3.0, is reported even though it is not listed last.
        Assert.Equal(3.0, QBUtil.VersionSupported())
        ' 10.0 splits into major 10 and minor 0.
        Assert.Equal("10 0", QBUtil.GetMajorVersion(10.0) & " " & QBUtil.GetMinorVersion(10.0))
        Assert.Equal(file, QBUtil.GetQBFileLocation())
    End Sub

    <Fact>
    Public Sub NoCompanyFileRaisesErrorEventThenRetriesOrThrows()
        Dim file As String = TestCompany.Open()
        Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", Nothing)
        Dim messages As New List(Of String)
        Dim handler As QBUtil.QBErrorConnectingEventEventHandler =
            Sub(ByRef retry As Boolean, ByVal message As String)
                messages.Add(message)
                ' On the second message the handler points at a file that does not exist and asks
                ' to retry, which brings the third message.
                If messages.Count = 2 Then Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", file & ".missing") : retry = True
                ' The next retry uses the real file, so the second OpenConnectionBeginSession call
                ' succeeds.
                If messages.Count = 3 Then Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", file) : retry = True
            End Sub
        AddHandler QBUtil.QBErrorConnectingEvent, handler
        Try
            ' With the variable cleared the first message arrives and the handler leaves retry
            ' alone. The call therefore gives up with an exception and leaves the session ended.
            Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser))
            Assert.Contains("not set", ex.Message)
            Assert.Equal(QBUtil.QBConnectionStatusEnum.ENDED, QBUtil.QBConnectionStatus)
            Assert.False(QBUtil.SessionBegun)
            QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
        Finally
            RemoveHandler QBUtil.QBErrorConnectingEvent, handler
        End Try
        ' The connection itself failing asks for the fix; a missing company file says why.
        Assert.Equal({"RunFix", "RunFix"}, messages.Take(2))
        Assert.StartsWith("QuickBooks could not open the company file", messages(2))
        Assert.True(QBUtil.SessionBegun)
        Assert.Equal(QBUtil.QBConnectionStatusEnum.Connected, QBUtil.QBConnectionStatus)
    End Sub

End Class
