' Stands in for the enums of the QuickBooks SDK (QBFC4Lib), with only the members the program uses.
' The numbers the program tests are the values: rtCustomerQueryRs 1015, otCustomerRetList 429,
' orrRate 0 and orrRatePercent 1, ctLocalQBDLaunchUI 2 and omMultiUser 1. Answer types are named
' "rt" & kind & "QueryRs" / "AddRs" and "ot" & kind & "RetList" / "Ret" (see MsgSetRequest.vb).

Public Enum ENConnectionType
    ctLocalQBDLaunchUI = 2
End Enum

Public Enum ENOpenMode
    omMultiUser = 1
End Enum

Public Enum ENRqOnError
    roeRollback
End Enum

Public Enum ENActiveStatus
    asActiveOnly
End Enum

Public Enum ENAccountType
    atBank
End Enum

Public Enum ENORRate
    orrRate = 0
    orrRatePercent = 1
End Enum

''' <summary>
''' The transaction a display request shows. The program names it differently for invoices,
''' sales orders and sales receipts; any of them shows the transaction the TxnID names.
''' </summary>
Public Enum ENTxnDisplayModType
    tdmtForceUpdateTxn
    tdmtSalesOrder
    tdtSalesReceipt
End Enum

Public Enum ENResponseType
    rtCustomerQueryRs = 1015
    rtItemNonInventoryQueryRs
    rtItemInventoryQueryRs
    rtItemServiceQueryRs
    rtItemOtherChargeQueryRs
    rtItemSubtotalQueryRs
    rtShipMethodQueryRs
    rtSalesRepQueryRs
    rtPaymentMethodQueryRs
    rtStandardTermsQueryRs
    rtTemplateQueryRs
    rtAccountQueryRs
    rtInvoiceQueryRs
    rtSalesOrderQueryRs
    rtSalesReceiptQueryRs
    rtInvoiceAddRs
    rtSalesOrderAddRs
    rtSalesReceiptAddRs
    rtTxnDisplayModRs
End Enum

Public Enum ENObjectType
    otCustomerRetList = 429
    otItemNonInventoryRetList
    otItemInventoryRetList
    otItemServiceRetList
    otItemOtherChargeRetList
    otItemSubtotalRetList
    otShipMethodRetList
    otSalesRepRetList
    otPaymentMethodRetList
    otStandardTermsRetList
    otTemplateRetList
    otAccountRetList
    otInvoiceRetList
    otSalesOrderRetList
    otSalesReceiptRetList
    otInvoiceRet
    otSalesOrderRet
    otSalesReceiptRet
End Enum
