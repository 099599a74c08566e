' Report class for the CRPurchaseOrderReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class CRPurchaseOrderReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CRPurchaseOrderReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CRPurchaseOrderReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
