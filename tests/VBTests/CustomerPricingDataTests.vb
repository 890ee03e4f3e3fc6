' Opens a test company, starts a session, and checks that the pricing data file beside the company
' file is created or brought up to version 1.0, and that customers, prices and addresses save and
' reload through it. The Sql helper reads and writes that data file directly, apart from the
' classes under test, to set up older files and to inspect the results. The last test covers list
' values in the app settings.
Imports System.ComponentModel
Imports System.IO
Imports CustomerPricing
Imports Mono.Data.Sqlite
Imports Xunit

Public Class CustomerPricingDataTests

    ''' <summary>
    ''' Opens a new connection for each call and returns ExecuteScalar's result, the first column of
    ''' the first row; one script may hold several statements, and SQLite returns COUNT as Long,
    ''' hence 0L and 7L below.
    ''' </summary>
    Private Shared Function Sql(ByVal dataFile As String, ByVal text As String) As Object
        Using cn As New SqliteConnection("Data Source=" & dataFile), cm As SqliteCommand = cn.CreateCommand()
            cn.Open()
            cm.CommandText = text
            Return cm.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub DatabaseVersionCopiesTemplateBesideCompanyFile()
        Dim file As String = TestCompany.Open()
        QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
        Assert.Equal("1.0", DataUtil.GetDatabaseVersion())
        ' The data file takes the company file's name with the extension .mdb.
        Assert.True(IO.File.Exists(Path.ChangeExtension(file, ".mdb")))
    End Sub

    <Fact>
    Public Sub OlderDataFileIsBroughtUpToTheTemplate()
        Dim dataFile As String = Path.ChangeExtension(TestCompany.Open(), ".mdb")
        ' Sets up version 0.9 with an extra view, an extra stored query, and a CustomerProducts
        ' table without LastPurchased that holds one price: C1, product I, 9.
        Sql(dataFile, "CREATE TABLE TableVersion (Version TEXT(50) NOT NULL); INSERT INTO TableVersion VALUES ('0.9');" &
            "CREATE TABLE CustomerProducts (ID INTEGER PRIMARY KEY AUTOINCREMENT, CustomerID TEXT(50) NOT NULL, ProductID TEXT(50) NOT NULL, Price DOUBLE NOT NULL DEFAULT 0);" &
            "INSERT INTO CustomerProducts (CustomerID, ProductID, Price) VALUES ('C1', 'I', 9);" &
            "CREATE VIEW OldView AS SELECT * FROM CustomerProducts;" &
            "CREATE TABLE _Procedures (Name TEXT(64) NOT NULL PRIMARY KEY COLLATE NOCASE, CommandText TEXT NOT NULL);" &
            "INSERT INTO _Procedures VALUES ('GetCustomerProducts', 'SELECT 1'), ('OldQuery', 'SELECT 2');")
        ' Opening the session is the step the test expects to perform the upgrade.
        QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)

        Assert.Equal("1.0", DataUtil.GetDatabaseVersion())

        Assert.Equal("1.0", Sql(dataFile, "SELECT Version FROM TableVersion"))
        ' After the upgrade the extra view is gone, seven stored queries remain, LastPurchased
        ' exists as DATETIME, and the existing price is kept.
        Assert.Equal(0L, Sql(dataFile, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'OldView'"))
        Assert.Equal(7L, Sql(dataFile, "SELECT COUNT(*) FROM _Procedures"))
        Assert.Equal("DATETIME", Sql(dataFile, "SELECT type FROM pragma_table_info('CustomerProducts') WHERE name = 'LastPurchased'"))
        Dim c As Customer = Customer.GetCustomer("C1")
        Assert.Equal(9.0, c.Products("I").Price)
        Dim a As Address = CType(CType(c.Addresses, IBindingList).AddNew(), Address)
        a.City = "Bend"
        c.Save()
        ' CustomerAddresses exists after the upgrade, and the new address is stored under the ID
        ' it received on save.
        Assert.Equal(a.ID & " Bend", Sql(dataFile, "SELECT ID || ' ' || City FROM CustomerAddresses"))
    End Sub

    <Fact>
    Public Sub TemplateViewAndTableWithForeignKeyReachOlderDataFile()
        ' The template sits beside the library; the test adds objects to it and removes them in
        ' Finally, so other tests find it unchanged.
        Dim template As String = DataUtil.GetDllLocation() & "Data.Mdb"
        Dim dataFile As String = Path.ChangeExtension(TestCompany.Open(), ".mdb")
        ' This data file holds only a version row, so everything else it ends up with comes from
        ' the template.
        Sql(dataFile, "CREATE TABLE TableVersion (Version TEXT(50) NOT NULL); INSERT INTO TableVersion VALUES ('0.9');")
        Sql(template, "CREATE TABLE PriceNotes (ID INTEGER PRIMARY KEY AUTOINCREMENT, ProductRef INTEGER REFERENCES CustomerProducts (ID));" &
            "CREATE VIEW PriceView AS SELECT ProductID FROM CustomerProducts;")
        Try
            QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
            Assert.Equal("1.0", DataUtil.GetDatabaseVersion())
        Finally
            Sql(template, "DROP VIEW PriceView; DROP TABLE PriceNotes;")
        End Try
        Assert.Equal("1.0", Sql(dataFile, "SELECT Version FROM TableVersion"))
        Assert.Equal("view", Sql(dataFile, "SELECT type FROM sqlite_master WHERE name = 'PriceView'"))
        ' table and to are quoted because they are SQL keywords; the copied foreign key must still
        ' point at CustomerProducts ID.
        Assert.Equal("CustomerProducts ID", Sql(dataFile, "SELECT ""table"" || ' ' || ""to"" FROM pragma_foreign_key_list('PriceNotes')"))
    End Sub

    <Fact>
    Public Sub PriceListAndAddressesAreAddedChangedAndDeleted()
        TestCompany.Open()
        Dim c As Customer = Customer.GetCustomer("C1")
        ' AddProduct returns the new price row, which is kept so its ID can be compared after the
        ' reload.
        Dim hammer As CustomerProduct = TestCompany.AddProduct(c, "I", 9)
        TestCompany.AddProduct(c, "N", 4)
        Dim addresses As IBindingList = c.Addresses
        Dim a1 As Address = CType(addresses.AddNew(), Address)
        a1.Address1 = "Dock 7"
        Dim a2 As Address = CType(addresses.AddNew(), Address)
        a2.Address1 = "Yard 2"
        a2.PostalCode = "01234"
        c.Save()
        ' IDs are assigned by the save, and the second address gets a larger ID than the first.
        Assert.True(hammer.ID > 0 AndAlso a2.ID > a1.ID AndAlso a1.ID > 0)

        c.Products("I").Price = 8
        ' Products are removed by product key, addresses by object.
        c.Products.Remove("N")
        a2.City = "Bend"
        c.Addresses.Remove(a1)
        c.Save()

        ' Reloading reads everything back from the data file, not from the objects in memory.
        c = Customer.GetCustomer("C1")
        Assert.Equal("Acme Ltd|1 Main St|Salem|01234|Dock 3|Bend|USA", String.Join("|", c.BAddress1, c.BAddress2, c.BCity, c.BPostalCode, c.SAddress1, c.SCity, c.SCountry))
        Assert.Equal(1, c.Products.Count)
        Assert.Equal(hammer.ID, c.Products("I").ID)
        Assert.Equal(8.0, c.Products("I").Price)
        Assert.Equal(1, c.Addresses.Count)
        ' Only a2 remains, and it has the city set after the first save.
        Assert.Equal(a2.ID & "|Yard 2|Bend|01234", String.Join("|", c.Addresses(0).ID, c.Addresses(0).Address1, c.Addresses(0).City, c.Addresses(0).PostalCode))
    End Sub

    <Fact>
    Public Sub ListSettingKeepsValuesHoldingCommas()
        Dim asm As AppSettingsManager = AppSettingsManager.GetManager()
        Try
            ' Adding a and then removing it leaves the list empty before the comma checks.
            asm.AddValue("Test:List", "a")
            asm.RemoveValue("Test:List", "a")
            asm.AddValue("Test:List", "x,y")
            ' The duplicate add is ignored, and x,y stays one value instead of splitting at its
            ' comma.
            asm.AddValue("Test:List", "x,y")
            asm.AddValue("Test:List", "z")
            Assert.Equal(New Object() {"x,y", "z"}, asm.GetValues("Test:List", GetType(String)))
            Assert.True(asm.ValueExists("Test:List", "x,y"))
            ' Replace swaps the value in place; removing the new value leaves only z, which
            ' GetValue returns.
            asm.Replace("Test:List", "x,y", "v,w")
            asm.RemoveValue("Test:List", "v,w")
            Assert.Equal("z", asm.GetValue("Test:List"))
        Finally
            ' The changes are discarded, so the test leaves the stored settings as they were.
            asm.AbandonChanges()
        End Try
    End Sub

End Class
