' Drives the customer pricing documents (invoices, sales orders, sales receipts) end to end
' against a fresh company file. Each test opens a file, gives customer C1 a price list holding the
' hammer at 9, and builds a document through late-bound calls, so one theory covers all three
' kinds. It then saves and rereads the company XML or the customer. The document is created and
' the customer's edit begun before any lines are added, and the tests call ApplyEdit before Save.
Imports System.ComponentModel
Imports System.Linq
Imports System.Xml.Linq
Imports CustomerPricing
Imports Xunit

Public Class CustomerPricingDocumentTests

    ''' <summary>A customer whose price list holds the hammer at 9, saved with no purchase date.</summary>
    Private Shared Function CustomerWithHammerAt9() As Customer
        Dim c As Customer = Customer.GetCustomer("C1")
        TestCompany.AddProduct(c, "I", 9)
        c.Save()
        Return c
    End Function

    ''' <summary>
    ''' A new document of the kind (Invoice, SalesOrder, SalesReceipt) dated 6 May 2030, in an edit
    ''' begun as the document forms begin it (they apply it before saving).
    ''' </summary>
    Private Shared Function NewDocument(ByVal c As Customer, ByVal kind As String) As Object
        ' CallByName picks NewInvoice, NewSalesOrder or NewSalesReceipt on the customer from the
        ' kind string. The result stays Object, so the property calls that follow are late-bound.
        Dim doc As Object = CallByName(c, "New" & kind, CallType.Method)
        c.BeginEdit()
        ' A fixed date far from the 2024 history lets the saved document be found by its date and
        ' makes the expected LastPurchased exact.
        doc.TxnDate = #5/6/2030 10:30:00 AM#
        Return doc
    End Function

    Private Shared Function AddLine(ByVal doc As Object, ByVal itemID As String) As Object
        ' Lines are added through IBindingList.AddNew, the same path a bound grid takes for a new
        ' row.
        Dim line As Object = CType(doc.LineItems, IBindingList).AddNew()
        line.ItemID = itemID
        Return line
    End Function

    <Theory, InlineData("Invoice"), InlineData("SalesOrder"), InlineData("SalesReceipt")>
    Public Sub DocumentTakesCustomerPricesAndIsAddedOnSave(ByVal kind As String)
        Dim file As String = TestCompany.Open()
        Dim c As Customer = CustomerWithHammerAt9()
        Dim doc As Object = NewDocument(c, kind)
        ' Both addresses are copied from C1 in the company file: Addr1 and City of the billing
        ' address, then of the shipping address.
        Assert.Equal("Acme Ltd|Salem|Dock 3|Bend", String.Join("|", doc.BAddress1, doc.BCity, doc.SAddress1, doc.SCity))

        Dim hammer As Object = AddLine(doc, "I")
        Dim gloves As Object = AddLine(doc, "N")
        Dim subtotal As Object = AddLine(doc, "T")
        AddLine(doc, "O")
        hammer.Qty = 2
        Assert.Equal("9 Claw hammer|4.5 Work gloves|22.5 Subtotal", String.Join("|", hammer.Amount & " " & hammer.Description, gloves.Amount & " " & gloves.Description, subtotal.Amount & " " & subtotal.Description))
        ' The total adds the handling fee line (O, price 3) to the subtotal line.
        Assert.Equal(25.5, doc.Total)
        doc.LineItems.Remove(gloves)
        ' With the gloves gone the subtotal holds only the hammer, 2 at 9 = 18, and the total
        ' becomes 18 + 3 = 21.
        Assert.Equal(18.0, subtotal.Amount)
        Assert.Equal(21.0, doc.Total)
        c.ApplyEdit()
        c.Save()

        ' The company file already holds history transactions dated 2024, so the new document is
        ' the single element of that kind dated 2030-05-06.
        Dim added As XElement = XDocument.Load(file).Root.Elements(kind).Single(Function(e) e.@TxnDate = "2030-05-06")
        Assert.Equal("C1 Acme Ltd Bend", added.<CustomerRef>.@ListID & " " & added.<BillAddress>.@Addr1 & " " & added.<ShipAddress>.@City)
        ' A sales order keeps three address lines.
        If kind <> "SalesOrder" Then Assert.Equal("Floor 2 Gate 5", added.<BillAddress>.@Addr4 & " " & added.<ShipAddress>.@Addr4)
        ' Saved lines keep their order without the removed gloves. The hammer has quantity 2 and
        ' amount 18, the subtotal has no quantity or amount, and the handling fee has quantity 1
        ' at its price 3.
        Assert.Equal("I 2 18,T  ,O 1 3", String.Join(",", added.<Line>.Select(Function(l) l.<ItemRef>.@ListID & " " & l.@Quantity & " " & l.@Amount)))
        ' Reloading reads the saved price list rather than the customer object still in memory.
        c = Customer.GetCustomer("C1")
        ' Saving stamps the hammer's row with the document's date. The handling fee and subtotal
        ' lines add no rows, so the count stays 1.
        Assert.Equal(#5/6/2030#, c.Products("I").LastPurchased)
        Assert.Equal(1, c.Products.Count)
    End Sub

    <Theory, InlineData("Invoice"), InlineData("SalesOrder"), InlineData("SalesReceipt")>
    Public Sub LineAddedAfterARemovalIsADistinctLine(ByVal kind As String)
        TestCompany.Open()
        Dim doc As Object = NewDocument(CustomerWithHammerAt9(), kind)
        Dim first As Object = AddLine(doc, "N")
        Dim kept As Object = AddLine(doc, "I")
        ' Removing first moves kept to index 0 before the next line is added.
        doc.LineItems.Remove(first)
        ' The new line carries the same item as kept. Removing it must take out that line alone
        ' and leave kept as the first line.
        doc.LineItems.Remove(AddLine(doc, "I"))
        Assert.Same(kept, doc.LineItems(0))
    End Sub

    <Theory>
    <InlineData("Invoice", Configuration.DetectionOption.Automatic)>
    <InlineData("SalesOrder", Configuration.DetectionOption.Automatic)>
    <InlineData("SalesReceipt", Configuration.DetectionOption.Automatic)>
    <InlineData("Invoice", Configuration.DetectionOption.Off)>
    Public Sub ChangedLinePriceGoesToPriceListWhenDetectionIsAutomatic(ByVal kind As String, ByVal detection As Configuration.DetectionOption)
        TestCompany.Open()
        Dim c As Customer = CustomerWithHammerAt9()
        ' PricingDetection is process-wide, so the Finally below puts it back to Off for the tests
        ' that follow.
        Configuration.PricingDetection = detection
        Try
            Dim doc As Object = NewDocument(c, kind)
            ' 8 differs from the listed 9, and the gloves at 4 differ from their company price of
            ' 4.5.
            AddLine(doc, "I").Amount = 8
            AddLine(doc, "N").Amount = 4
            c.ApplyEdit()
            c.Save()
        Finally
            Configuration.PricingDetection = Configuration.DetectionOption.Off
        End Try
        c = Customer.GetCustomer("C1")
        If detection = Configuration.DetectionOption.Off Then
            ' With detection Off the changed prices are ignored, and the list stays as it was
            ' saved.
            Assert.Equal("I 9", String.Join(",", c.Products.Cast(Of CustomerProduct).Select(Function(p) p.ProductID & " " & p.Price)))
        Else
            ' Automatic writes the changed hammer price over 9 and adds the gloves at 4, dated
            ' with the document.
            Assert.Equal("I 8,N 4 05/06/2030", String.Join(",", c.Products.Cast(Of CustomerProduct).Select(Function(p) p.ProductID & " " & p.Price & If(p.ProductID = "N", " " & p.LastPurchased.ToString("MM/dd/yyyy"), ""))))
        End If
    End Sub

    ''' <summary>
    ''' The company file's history for the hammer (I): invoice 17 on 1 March 2024, sales order 20
    ''' on 5 January, sales receipt 15 on 1 April; for the gloves (N): invoice 4, sales order 3.
    ''' The price list holds the hammer at 9; without Override only its date is taken. Below qbXML 2.1
    ''' sales orders are not read.
    ''' </summary>
    <Theory>
    <InlineData(CustomerProducts.DuplicateImportOptions.Minimum, True, "I 15 2024-04-01,N 3 2024-03-01")>
    <InlineData(CustomerProducts.DuplicateImportOptions.Maximum, True, "I 20 2024-03-01,N 4 2024-03-01")>
    <InlineData(CustomerProducts.DuplicateImportOptions.Latest, True, "I 15 2024-04-01,N 4 2024-03-01")>
    <InlineData(CustomerProducts.DuplicateImportOptions.Minimum, False, "I 9 2024-04-01,N 3 2024-03-01")>
    <InlineData(CustomerProducts.DuplicateImportOptions.Maximum, False, "I 9 2024-03-01,N 4 2024-03-01")>
    <InlineData(CustomerProducts.DuplicateImportOptions.Latest, False, "I 9 2024-04-01,N 4 2024-03-01")>
    <InlineData(CustomerProducts.DuplicateImportOptions.Maximum, True, "I 17 2024-03-01,N 4 2024-03-01", "1.0 2.0")>
    Public Sub PriceListIsFilledFromHistory(ByVal rule As CustomerProducts.DuplicateImportOptions, ByVal [override] As Boolean, ByVal expected As String, Optional ByVal versions As String = "1.0 3.0 2.1 2.0")
        ' The versions string becomes the company file's QBXMLVersions. The last case omits 2.1,
        ' so the sales order's 20 and 3 are never read and the hammer's maximum is the invoice's
        ' 17.
        TestCompany.Open(versions)
        Dim c As Customer = CustomerWithHammerAt9()
        ' From the history, Minimum gives the hammer 15 (the receipt's unit price, 30 for 2) and
        ' the gloves 3. Maximum gives 20 and 4, and Latest gives the receipt's 15 and the
        ' invoice's 4. With override False the hammer keeps 9.
        c.Products.ResetProductsFromHistory(rule, [override])
        c.Save()
        c = Customer.GetCustomer("C1")
        Assert.Equal(expected, String.Join(",", c.Products.Cast(Of CustomerProduct).OrderBy(Function(p) p.ProductID).Select(Function(p) p.ProductID & " " & p.Price & " " & p.LastPurchased.ToString("yyyy-MM-dd"))))
    End Sub

End Class
