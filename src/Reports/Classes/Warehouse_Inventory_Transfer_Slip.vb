' Report class for the Warehouse_Inventory_Transfer_Slip.rpt layout, after the pattern of incomingpayment.vb.
Public Class Warehouse_Inventory_Transfer_Slip
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "Warehouse_Inventory_Transfer_Slip.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.Warehouse_Inventory_Transfer_Slip.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
