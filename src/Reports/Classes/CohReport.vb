' Report class for the CohReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class CohReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CohReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CohReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
