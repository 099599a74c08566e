Imports QCore.QAccess

''' <summary>
''' Module ids as some pages name them when they read their print layouts (rptlout.moduleID) and
''' build print links: the same menu ids as UserAccess.QObjModules.
''' </summary>
Public Enum Modules
    SalesOrder = UserAccess.QObjModules.SalesOrder
    ARInvoice = UserAccess.QObjModules.ARInvoice
    Layaway = UserAccess.QObjModules.SALES_LAYAWAY
End Enum

Public Enum REPORT_MODULES
    INVENTORY_TRANSFEROUT = UserAccess.QObjModules.InventoryTransferOut
End Enum

Public Class AccessModule
    Public Enum AccessModuleID
        ARDownpaymentInvoice = UserAccess.QObjModules.ARDownpaymentInvoice
    End Enum
End Class
