' Runs the program's Windows Forms against a company file the way a user would. Controls are
' reached by reflection on their Friend properties, and the Globals module is primed as
' application start-up does. A timer answers modal dialogs, because ShowDialog blocks the test
' thread. Load runs before a form is built so the version and lookup lists are in place; tests
' then use PerformClick and check the company file, the customer's price list or the application
' config.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports CustomerPricing
Imports Infragistics.Win.UltraWinGrid
Imports Weldavan.PowerPack
Imports Xunit

''' <summary>
''' The program's forms, built as frmHidden builds them, behind the licence gate (SubMain is not
''' touched: its fields build the registration form).
''' </summary>
Public Class PowerPackTests

    ''' <summary>A Friend control of a form (the designer's WithEvents members), read by name.</summary>
    Private Shared Function Ctl(Of T)(ByVal form As Object, ByVal name As String) As T
        ' VB exposes WithEvents controls as non-public instance properties, so a property is read,
        ' not a field.
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form, Nothing), T)
    End Function

    ''' <summary>The program's Globals module (Friend).</summary>
    Private Shared ReadOnly Globals As Type = GetType(frmHidden).Assembly.GetType("Weldavan.PowerPack.Globals")

    ''' <summary>
    ''' Opens a company file and loads as SubMain.LoadApplication does: the session's version, then
    ''' the lookup lists.
    ''' </summary>
    Private Shared Function Load(Optional ByVal versions As String = "1.0 3.0 2.1 2.0") As String
        Dim file As String = TestCompany.Open(versions)
        QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
        ' QBVersionSupported is a shared field, hence the Nothing target. It is set before any
        ' form enables its menus.
        Globals.GetField("QBVersionSupported").SetValue(Nothing, QBUtil.VersionSupported())
        ' The session is ended before the lists load, in the order LoadApplication uses.
        QBUtil.EndSessionCloseConnection()
        Globals.GetMethod("RefreshLists").Invoke(Nothing, Nothing)
        Return file
    End Function

    ''' <summary>Runs the action while a timer answers each modal dialog it opens.</summary>
    Private Shared Sub Answering(ByVal answer As Action(Of Form), ByVal action As Action)
        ' A Windows Forms timer ticks on the test's own thread. A modal dialog's message loop
        ' keeps dispatching those ticks while ShowDialog blocks the action.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' OpenForms is walked backwards because answer may close forms
                                   ' and shrink the collection.
                                   For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
                                       If Application.OpenForms(i).Modal Then answer(Application.OpenForms(i))
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            ' Disposing stops the timer, so dialogs opened after the action are not answered.
            timer.Dispose()
        End Try
    End Sub

    Private Shared Function CustomerWithHammerAt9() As Customer
        Dim c As Customer = Customer.GetCustomer("C1")
        TestCompany.AddProduct(c, "I", 9)
        c.Save()
        Return c
    End Function

    Private Shared Function Prices(ByVal products As CustomerProducts) As String
        ' Sorting by product ID keeps the string independent of the list's order.
        Return String.Join(",", products.Cast(Of CustomerProduct).OrderBy(Function(p) p.ProductID).Select(Function(p) p.ProductID & " " & p.Price))
    End Function

    <Theory, InlineData("1.0 2.0", False), InlineData("1.0 2.1", True)>
    Public Sub SalesOrderItemShowsAfterLoadFromQbXml21(ByVal versions As String, ByVal shown As Boolean)
        Load(versions)
        Using f As New frmHidden
            ' Menus are disabled first, so the check sees what EnableMenus sets rather than the
            ' designer's defaults.
            f.DisableMenus()
            f.EnableMenus()
            ' The sales order item shows for a file offering qbXML 2.1 and stays hidden for one
            ' that stops at 2.0. Invoices are enabled either way.
            Assert.Equal(shown, Ctl(Of MenuItem)(f, "mnuCreateSalesOrder").Visible)
            Assert.True(Ctl(Of MenuItem)(f, "mnuCreateInvoice").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ReConnectLeavesMenusDisabledOnFailureAndEnablesThemOnSuccess()
        Dim file As String = Load()
        Using f As New frmHidden
            f.EnableMenus()
            Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", Nothing)
            ' With no company file the refresh fails, and its error dialogs are closed as they
            ' appear.
            Answering(Sub(d) d.Close(), Sub() Ctl(Of MenuItem)(f, "mnuRefresh").PerformClick())
            ' The failure leaves the document and setup items disabled, while Refresh and Exit
            ' stay usable.
            Assert.False(Ctl(Of MenuItem)(f, "mnuCreateInvoice").Enabled Or Ctl(Of MenuItem)(f, "mnuSetupCustomer").Enabled)
            Assert.True(Ctl(Of MenuItem)(f, "mnuRefresh").Enabled And Ctl(Of MenuItem)(f, "mnuExit").Enabled)

            Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", file)
            ' No dialog answerer is needed here: once the file is back, the refresh should show no
            ' dialog.
            Ctl(Of MenuItem)(f, "mnuRefresh").PerformClick()
            Assert.True(Ctl(Of MenuItem)(f, "mnuCreateInvoice").Enabled And Ctl(Of MenuItem)(f, "mnuSetupCustomer").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub InvoiceEnteredOnFormIsAddedToCompanyFile()
        Dim file As String = Load()
        Dim f As frmInvoice = frmInvoice.LoadForm(False, Nothing)
        Try
            ' Choosing C1 fills the address boxes from the customer's billing address.
            Ctl(Of UltraCombo)(f, "cboCustomerList").Value = "C1"
            Assert.Equal("Acme Ltd", Ctl(Of TextBox)(f, "tbBAddress1").Text)
            ' The grid's DataSource is the invoice's line list, so adding through it mimics a new
            ' grid row.
            Dim line As InvoiceItem = CType(CType(Ctl(Of UltraGrid)(f, "ug").DataSource, IBindingList).AddNew(), InvoiceItem)
            line.ItemID = "I"
            line.Qty = 2
            Ctl(Of Button)(f, "btnSave").PerformClick()
        Finally
            f.Dispose()
        End Try
        ' H1 is the history invoice, so the only other invoice is the one saved from the form.
        Dim added As XElement = XDocument.Load(file).Root.<Invoice>.Single(Function(e) e.@TxnID <> "H1")
        ' C1 has no price list here, so the hammer is priced at its company price of 18: 2 × 18 =
        ' 36.
        Assert.Equal("C1 I 2 36", added.<CustomerRef>.@ListID & " " & added.<Line>.<ItemRef>.@ListID & " " & added.<Line>.@Quantity & " " & added.<Line>.@Amount)
    End Sub

    <Fact>
    Public Sub CustomerSetupSavesChangedPrice()
        Load()
        CustomerWithHammerAt9()
        Dim f As frmProductList = frmProductList.LoadForm(False, Nothing)
        Try
            f.SelectCustomer("C1")
            ' The grid shows the customer's price list, so changing the row's Price changes what
            ' btnOK saves.
            CType(Ctl(Of UltraGrid)(f, "ug").DataSource, CustomerProducts)("I").Price = 7
            ' btnOK opens a dialog, which the timer closes.
            Answering(Sub(d) d.Close(), Sub() Ctl(Of Button)(f, "btnOK").PerformClick())
        Finally
            f.Dispose()
        End Try
        Assert.Equal("I 7", Prices(Customer.GetCustomer("C1").Products))
    End Sub

    ''' <summary>
    ''' History (see CustomerPricingDocumentTests): hammer (I) at 17, 20, 15 (latest), gloves (N) at
    ''' 4 (latest) and 3; the price list holds the hammer at 9. Each case differs from what the
    ''' dialog's defaults (latest, no override) give.
    ''' </summary>
    <Theory, InlineData("radioMin", False, "I 9,N 3"), InlineData("radioMax", True, "I 20,N 4")>
    Public Sub ImportDialogChoicesReachTheImport(ByVal choice As String, ByVal [override] As Boolean, ByVal expected As String)
        Load()
        CustomerWithHammerAt9()
        Dim f As frmProductList = frmProductList.LoadForm(False, Nothing)
        Try
            f.SelectCustomer("C1")
            Answering(Sub(d)
                          ' The dialog opened by btnImport takes the rule from radio buttons and
                          ' the override from chkOverride. Clicking its OK runs the import.
                          Ctl(Of RadioButton)(d, choice).Checked = True
                          Ctl(Of CheckBox)(d, "chkOverride").Checked = [override]
                          Ctl(Of Button)(d, "btnOK").PerformClick()
                      End Sub, Sub() Ctl(Of Button)(f, "btnImport").PerformClick())
            ' The grid's list already holds the imported prices before anything is saved.
            Assert.Equal(expected, Prices(CType(Ctl(Of UltraGrid)(f, "ug").DataSource, CustomerProducts)))
        Finally
            f.Dispose()
        End Try
    End Sub

    ''' <summary>A form closed after LoadForm showed it as a dialog is shown again by the next call.</summary>
    <Theory, InlineData(GetType(frmInvoice)), InlineData(GetType(frmSalesOrder)), InlineData(GetType(frmSalesReceipt)), InlineData(GetType(frmProductList))>
    Public Sub LoadFormAsDialogShowsAgainAfterClose(ByVal form As Type)
        Load()
        Dim shown As New List(Of Form)
        Answering(Sub(d)
                      ' The timer can meet the same dialog on several ticks before it closes, so
                      ' each dialog is counted once.
                      If Not shown.Contains(d) Then shown.Add(d)
                      d.Close()
                  End Sub, Sub()
                               form.GetMethod("LoadForm").Invoke(Nothing, New Object() {True, Nothing})
                               form.GetMethod("LoadForm").Invoke(Nothing, New Object() {True, Nothing})
                           End Sub)
        ' Two distinct forms show that the second call displayed a form even after the first was
        ' closed.
        Assert.Equal(2, shown.Count)
    End Sub

    ''' <summary>
    ''' A customer that cannot be loaded (QuickBooks has closed) shows its one error and binds
    ''' nothing; clearing the combo afterwards then clears the form.
    ''' </summary>
    <Theory, InlineData(GetType(frmInvoice)), InlineData(GetType(frmSalesOrder)), InlineData(GetType(frmSalesReceipt))>
    Public Sub CustomerThatCannotBeLoadedShowsOneError(ByVal form As Type)
        Load()
        Dim f As Form = CType(form.GetMethod("LoadForm").Invoke(Nothing, New Object() {False, Nothing}), Form)
        Try
            ' Closing the session and clearing the company file makes loading the customer fail.
            QBUtil.EndSessionCloseConnection()
            Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", Nothing)
            Dim shown As New List(Of Form)
            Answering(Sub(d)
                          If Not shown.Contains(d) Then shown.Add(d)
                          d.Close()
                      End Sub, Sub() Ctl(Of UltraCombo)(f, "cboCustomerList").Value = "C1")
            ' Exactly one distinct dialog may appear for the failed load.
            Assert.Equal(1, shown.Count)
            ' Clearing the combo must clear the form without raising a further error, and the
            ' Finally still disposes the form.
            Ctl(Of UltraCombo)(f, "cboCustomerList").Text = ""
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AutoDetectionItemsWriteTheSetting()
        Using f As New frmHidden
            ' Off is clicked last, which leaves the setting at Off, the value the other tests
            ' restore.
            For Each item As KeyValuePair(Of MenuItem, String) In {New KeyValuePair(Of MenuItem, String)(Ctl(Of MenuItem)(f, "mnuPrompt"), "Prompt"),
                                                                   New KeyValuePair(Of MenuItem, String)(Ctl(Of MenuItem)(f, "mnuAutomatic"), "Automatic"),
                                                                   New KeyValuePair(Of MenuItem, String)(Ctl(Of MenuItem)(f, "mnuOff"), "Off")}
                item.Key.PerformClick()
                ' The config file is reread from disk after each click, so the setting must be
                ' written out at once, not just held in memory.
                Dim config As XDocument = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
                Assert.Equal(item.Value, config.Root.<appSettings>.<add>.Single(Function(a) a.@key = "PricingDetection").@value)
            Next
        End Using
    End Sub

End Class
