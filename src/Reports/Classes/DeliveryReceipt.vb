' Report class for the DeliveryReceipt.rpt layout, after the pattern of incomingpayment.vb.
Public Class DeliveryReceipt
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "DeliveryReceipt.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.DeliveryReceipt.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
