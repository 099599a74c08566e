' Report class for the ReceivingSlipBatchReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ReceivingSlipBatchReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReceivingSlipBatchReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ReceivingSlipBatchReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
