' Report class for the SampleReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class SampleReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "SampleReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.SampleReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
