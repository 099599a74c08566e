' Report class for the PPMPReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class PPMPReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PPMPReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PPMPReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
