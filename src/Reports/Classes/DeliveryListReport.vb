' Report class for the DeliveryListReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class DeliveryListReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "DeliveryListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.DeliveryListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
