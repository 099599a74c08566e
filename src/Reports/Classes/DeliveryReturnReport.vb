' Report class for the DeliveryReturnReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class DeliveryReturnReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "DeliveryReturnReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.DeliveryReturnReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
