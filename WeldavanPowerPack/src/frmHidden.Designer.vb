Partial Class frmHidden
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            ' Mono's NotifyIcon does not join the container it is given, so the tray icon is
            ' disposed here; a tray icon left to the finalizer hangs the exit.
            NotifyIcon1.Dispose()

            If Not (Globals.GCustomerList Is Nothing) Then
                Globals.GCustomerList.Dispose()
            End If

            If Not (Globals.GProductList Is Nothing) Then
                Globals.GProductList.Dispose()
            End If

        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCreateInvoice As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSetupCustomer As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConfig As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCreateSalesOrder As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAutomatic As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPrompt As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOff As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCreateSalesReceipt As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmHidden))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu()
        Me.mnuSetupCustomer = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.mnuAutomatic = New System.Windows.Forms.MenuItem()
        Me.mnuPrompt = New System.Windows.Forms.MenuItem()
        Me.mnuOff = New System.Windows.Forms.MenuItem()
        Me.MenuItem4 = New System.Windows.Forms.MenuItem()
        Me.mnuCreateInvoice = New System.Windows.Forms.MenuItem()
        Me.mnuCreateSalesReceipt = New System.Windows.Forms.MenuItem()
        Me.mnuCreateSalesOrder = New System.Windows.Forms.MenuItem()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.mnuRefresh = New System.Windows.Forms.MenuItem()
        Me.mnuConfig = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuAbout = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenu = Me.ContextMenu1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Weldavan PowerPack"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenu1
        '
        Me.ContextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuSetupCustomer, Me.MenuItem3, Me.MenuItem4, Me.mnuCreateInvoice, Me.mnuCreateSalesReceipt, Me.mnuCreateSalesOrder, Me.MenuItem1, Me.mnuRefresh, Me.mnuConfig, Me.MenuItem2, Me.mnuAbout, Me.mnuExit})
        '
        'mnuSetupCustomer
        '
        Me.mnuSetupCustomer.Index = 0
        Me.mnuSetupCustomer.Text = "Setup Customers"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 1
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAutomatic, Me.mnuPrompt, Me.mnuOff})
        Me.MenuItem3.Text = "Auto-Detection"
        '
        'mnuAutomatic
        '
        Me.mnuAutomatic.Index = 0
        Me.mnuAutomatic.RadioCheck = True
        Me.mnuAutomatic.Text = "Automatic"
        '
        'mnuPrompt
        '
        Me.mnuPrompt.Index = 1
        Me.mnuPrompt.RadioCheck = True
        Me.mnuPrompt.Text = "Prompt"
        '
        'mnuOff
        '
        Me.mnuOff.Index = 2
        Me.mnuOff.RadioCheck = True
        Me.mnuOff.Text = "Off"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 2
        Me.MenuItem4.Text = "-"
        '
        'mnuCreateInvoice
        '
        Me.mnuCreateInvoice.Index = 3
        Me.mnuCreateInvoice.Text = "Create Invoice"
        '
        'mnuCreateSalesReceipt
        '
        Me.mnuCreateSalesReceipt.Index = 4
        Me.mnuCreateSalesReceipt.Text = "Create Sales Receipt"
        '
        'mnuCreateSalesOrder
        '
        Me.mnuCreateSalesOrder.Index = 5
        Me.mnuCreateSalesOrder.Text = "Create Sales Order"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 6
        Me.MenuItem1.Text = "-"
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Index = 7
        Me.mnuRefresh.Text = "Re-Connect"
        '
        'mnuConfig
        '
        Me.mnuConfig.Index = 8
        Me.mnuConfig.Text = "Configuration"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 9
        Me.MenuItem2.Text = "-"
        '
        'mnuAbout
        '
        Me.mnuAbout.Index = 10
        Me.mnuAbout.Text = "About"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 11
        Me.mnuExit.Text = "Exit"
        '
        'frmHidden
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmHidden"
        Me.Text = "frmHidden"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized

    End Sub

End Class
