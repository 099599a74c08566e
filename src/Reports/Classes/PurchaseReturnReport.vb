' Report class for the PurchaseReturnReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchaseReturnReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchaseReturnReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchaseReturnReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
