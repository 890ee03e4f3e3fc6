' Gives each test a fresh QuickBooks company file. Open ends any leftover session, sets the
' invariant culture, writes a small company XML in a new temp folder and points QBFC_COMPANY_FILE
' at it; the code under test reads that variable to find the file. Inactive records in several
' lists check filtering, and three history transactions for C1 price the hammer and gloves
' differently. AddProduct fills a customer's price list the way the setup grid does.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports CustomerPricing

' QBUtil and AppSettingsManager hold process-wide state, so no two tests run at once.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts a test on a company file of its own in a new temp folder (its data file is made
''' beside it), with no QuickBooks session open and the invariant culture.
''' </summary>
Friend Module TestCompany

    Friend Function Open(Optional ByVal versions As String = "1.0 3.0 2.1 2.0") As String
        ' The invariant culture fixes how prices and dates print, such as 4.5 and MM/dd/yyyy in
        ' the assertions.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        ' Ends any session a previous test left open, since QBUtil keeps it across tests.
        QBUtil.EndSessionCloseConnection()
        ' A GUID-named folder keeps each test's file, and the data file made beside it, apart from
        ' every other test's.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "qbco" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, "Company.qbw")
        ' QBXMLVersions lists the versions the file offers. Tests pass fewer versions to hide
        ' sales orders or to change the highest version.
        Dim company As XElement =
            <Company QBXMLVersions=<%= versions %>>
                <Customer ListID="C1" Name="Acme">
                    <BillAddress Addr1="Acme Ltd" Addr2="1 Main St" Addr4="Floor 2" City="Salem" PostalCode="01234"/>
                    <ShipAddress Addr1="Dock 3" Addr4="Gate 5" City="Bend" Country="USA"/>
                </Customer>
                <Customer ListID="C9" Name="Gone" IsActive="false"/>
                <ItemNonInventory ListID="N" Name="Gloves" Desc="Work gloves" Price="4.5"/>
                <ItemInventory ListID="I" Name="Hammer" SalesDesc="Claw hammer" SalesPrice="18"/>
                <ItemInventory ListID="X" Name="Saw" SalesDesc="Saw" SalesPrice="21" IsActive="false"/>
                <ItemService ListID="S" Name="Delivery" SalesDesc="Local delivery" SalesPrice="25"/>
                <ItemOtherCharge ListID="O" Name="Handling" Desc="Handling fee" Price="3"/>
                <ItemSubtotal ListID="T" Name="Subtotal" ItemDesc="Subtotal"/>
                <ShipMethod ListID="SM1" Name="UPS"/>
                <ShipMethod ListID="SM2" Name="Freight" IsActive="false"/>
                <StandardTerms ListID="T30" Name="Net 30"/>
                <SalesRep ListID="SR1"><SalesRepEntityRef ListID="E1" FullName="Dana Reyes"/></SalesRep>
                <Account ListID="A1" Name="Checking" AccountType="Bank"/>
                <Account ListID="A2" Name="Sales" AccountType="Income"/>
                <PaymentMethod ListID="PM1" Name="Cash"/>
                <Invoice TxnID="H1" TxnDate="2024-03-01" RefNumber="1"><CustomerRef ListID="C1"/>
                    <Line Quantity="1" Amount="17" Rate="17"><ItemRef ListID="I"/></Line>
                    <Line Quantity="1" Amount="4" Rate="4"><ItemRef ListID="N"/></Line>
                    <Line Desc="Subtotal"><ItemRef ListID="T"/></Line>
                </Invoice>
                <SalesOrder TxnID="H2" TxnDate="2024-01-05" RefNumber="2"><CustomerRef ListID="C1"/>
                    <Line Quantity="1" Amount="20" Rate="20"><ItemRef ListID="I"/></Line>
                    <Line Quantity="1" Amount="3" Rate="3"><ItemRef ListID="N"/></Line>
                </SalesOrder>
                <SalesReceipt TxnID="H3" TxnDate="2024-04-01" RefNumber="3"><CustomerRef ListID="C1"/>
                    <Line Quantity="2" Amount="30" Rate="15"><ItemRef ListID="I"/></Line>
                </SalesReceipt>
            </Company>
        company.Save(file)
        ' Tests clear or redirect this variable to make the file impossible to open.
        Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", file)
        Return file
    End Function

    ''' <summary>Adds a price list row as the customer setup grid does.</summary>
    Friend Function AddProduct(ByVal c As Customer, ByVal id As String, ByVal price As Double) As CustomerProduct
        ' AddNew on the binding list creates the row the way a grid does, before its ID and price
        ' are set. Nothing is saved here; callers call Save.
        Dim p As CustomerProduct = CType(CType(c.Products, IBindingList).AddNew(), CustomerProduct)
        p.ProductID = id
        p.Price = price
        Return p
    End Function

End Module
