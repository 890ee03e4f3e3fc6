Imports CustomerPricing

''' <summary>
''' Runs the application from a tray icon with a hidden form, turning each context-menu choice into
''' a call that opens a pricing, invoice, sales receipt, sales order, configuration or about form.
''' Re-Connect disables most of the menu, rebuilds the shared lists in Globals, and then enables the
''' menu again. The Auto-Detection sub-items write CustomerPricing.Configuration.PricingDetection.
''' Their check marks are not set by those clicks but are rebuilt from that setting each time the
''' menu pops up. Closing the form ends the shared accounting session.
''' </summary>
Public Class frmHidden

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Hiding once shown keeps only the tray icon visible (a Hide during Load is undone by Show). The
    ''' form is also set to start minimized.
    ''' </summary>
    Private Sub frmHidden_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.Hide()
    End Sub


    Private Sub mnuCreateInvoice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCreateInvoice.Click
        'Try to create a new invoice
        frmInvoice.LoadForm(False, Nothing)
    End Sub

    Private Sub mnuSetupCustomer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetupCustomer.Click
        'display the customer setup list
        frmProductList.LoadForm(False, Nothing)
    End Sub

    Private Sub mnuCreateSalesOrder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCreateSalesOrder.Click
        'create a new Sales Order
        frmSalesOrder.LoadForm(False, Nothing)
    End Sub

    Private Sub mnuCreateSalesReceipt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCreateSalesReceipt.Click
        'create a new Sales Receipt
        frmSalesReceipt.LoadForm(False, Nothing)
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        'Close the application

        Application.Exit()
    End Sub

    ''' <summary>
    ''' The dialog is modal and owned by this form, so the handler waits until it closes.
    ''' </summary>
    Private Sub mnuConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuConfig.Click
        'display the configuration dialog box
        Dim hConfig As New frmConfig
        hConfig.ShowDialog(Me)
    End Sub


    ''' <summary>
    ''' Only top-level items are touched. The Auto-Detection sub-items keep their state but cannot
    ''' be reached while their parent is disabled.
    ''' </summary>
    Public Sub DisableMenus()
        Dim oMenuItem As MenuItem

        For Each oMenuItem In Me.ContextMenu1.MenuItems
            If Not Object.ReferenceEquals(Me.mnuExit, oMenuItem) And _
               Not Object.ReferenceEquals(Me.mnuRefresh, oMenuItem) And _
               Not Object.ReferenceEquals(Me.mnuConfig, oMenuItem) And _
               Not Object.ReferenceEquals(Me.mnuAbout, oMenuItem) Then

                'disable all menus except mnuExit, mnuRefresh, mnuConfig, and mnuAbout
                oMenuItem.Enabled = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' This undoes both DisableMenus and the sales-order hiding below, so the version check has to
    ''' run after the loop.
    ''' </summary>
    Public Sub EnableMenus()
        Dim oMenuItem As MenuItem

        For Each oMenuItem In Me.ContextMenu1.MenuItems
            'enable all menus
            oMenuItem.Enabled = True
            ' Resetting Visible lets the sales-order item reappear if a later refresh reports a
            ' version of 2.1 or above.
            oMenuItem.Visible = True
        Next

        'if the app is running quickbooks 2002, then disable sales orders
        If Globals.QBVersionSupported < 2.1 Then
            ' For a reported version below 2.1, such as 2.0, the item is hidden rather than
            ' disabled.
            mnuCreateSalesOrder.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Ending the session here and then clearing the session manager leaves no live connection once
    ''' the tray form closes.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        QBUtil.EndSessionCloseConnection()
        QBUtil.qbSessionManager = Nothing

    End Sub

    ''' <summary>
    ''' Menus stay disabled while the lists are rebuilt. If the rebuild fails, they remain disabled
    ''' except for Exit, Re-Connect, Configuration and About, so a failed refresh can be retried.
    ''' </summary>
    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        'purge the lists, and create new ones
        DisableMenus()

        Try
            Globals.RefreshLists()
            EnableMenus()

        Catch ex As System.Exception
            ' The error text comes from Util.HandleError and is shown as a critical message box.
            ' Menus are not re-enabled.
            MsgBox(Util.HandleError(ex), MsgBoxStyle.Critical, "Brilatec PowerPack")

        End Try
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        'Display the about form.
        Dim oAbout As New frmAbout
        oAbout.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' All three checks are cleared first, so at most one stays set. A setting that matches none of
    ''' the cases leaves every item unchecked.
    ''' </summary>
    Private Sub SetPricingDetectionMenus()
        'clear all Checked properties
        mnuAutomatic.Checked = False
        mnuOff.Checked = False
        mnuPrompt.Checked = False


        'set the correct checked property
        Select Case CustomerPricing.Configuration.PricingDetection
            Case CustomerPricing.Configuration.DetectionOption.Automatic
                mnuAutomatic.Checked = True
                Exit Sub

            Case CustomerPricing.Configuration.DetectionOption.Prompt
                mnuPrompt.Checked = True
                Exit Sub

            Case CustomerPricing.Configuration.DetectionOption.Off
                mnuOff.Checked = True
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' The click only changes the setting. The check mark moves the next time the menu opens.
    ''' </summary>
    Private Sub mnuAutomatic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutomatic.Click
        CustomerPricing.Configuration.PricingDetection = CustomerPricing.Configuration.DetectionOption.Automatic
    End Sub

    Private Sub mnuPrompt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrompt.Click
        CustomerPricing.Configuration.PricingDetection = CustomerPricing.Configuration.DetectionOption.Prompt
    End Sub

    Private Sub mnuOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOff.Click
        CustomerPricing.Configuration.PricingDetection = CustomerPricing.Configuration.DetectionOption.Off
    End Sub

    ''' <summary>
    ''' Rebuilding the checks on every popup keeps them in line with changes made elsewhere, such as
    ''' in the configuration dialog.
    ''' </summary>
    Private Sub ContextMenu1_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenu1.Popup
        SetPricingDetectionMenus()
    End Sub
End Class
