' Report class for the CRPurchaseReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class CRPurchaseReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CRPurchaseReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CRPurchaseReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
