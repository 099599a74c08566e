' Report class for the PurchaseOrderReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchaseOrderReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchaseOrderReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchaseOrderReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
