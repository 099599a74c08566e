' Report class for the CancelledRefundVoidedReportItems.rpt layout, after the pattern of incomingpayment.vb.
Public Class CancelledRefundVoidedReportItems
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CancelledRefundVoidedReportItems.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CancelledRefundVoidedReportItems.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
