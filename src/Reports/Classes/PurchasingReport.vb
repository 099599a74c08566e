' Report class for the PurchasingReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchasingReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchasingReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchasingReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
