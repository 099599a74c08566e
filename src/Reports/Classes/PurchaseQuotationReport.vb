' Report class for the PurchaseQuotationReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchaseQuotationReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchaseQuotationReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchaseQuotationReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
