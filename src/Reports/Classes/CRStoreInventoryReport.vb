' Report class for the CRStoreInventoryReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class CRStoreInventoryReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CRStoreInventoryReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CRStoreInventoryReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
