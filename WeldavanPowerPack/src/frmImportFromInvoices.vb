''' <summary>
''' Asks how to import a customer's price list from its invoice, sales order and sales receipt
''' history: which price to keep for an item sold at several prices, and whether imported prices
''' replace those already in the list. The caller reads the choices after OK.
''' </summary>
Public Class frmImportFromInvoices

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

End Class
