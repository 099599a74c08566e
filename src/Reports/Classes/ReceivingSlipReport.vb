' Report class for the ReceivingSlipReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ReceivingSlipReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReceivingSlipReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ReceivingSlipReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
