' Report class for the ReturnSlipReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ReturnSlipReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ReturnSlipReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ReturnSlipReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
