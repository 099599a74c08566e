' Report class for the DeliverySlipReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class DeliverySlipReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "DeliverySlipReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.DeliverySlipReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
