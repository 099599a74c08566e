' Report class for the PurchaseRequestReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchaseRequestReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchaseRequestReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchaseRequestReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
