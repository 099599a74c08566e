' Report class for the DailySummaryReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class DailySummaryReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "DailySummaryReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.DailySummaryReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
