' Report class for the APPReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class APPReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "APPReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.APPReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
