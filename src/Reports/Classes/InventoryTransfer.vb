' Report class for the InventoryTransfer.rpt layout, after the pattern of incomingpayment.vb.
Public Class InventoryTransfer
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "InventoryTransfer.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.InventoryTransfer.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
