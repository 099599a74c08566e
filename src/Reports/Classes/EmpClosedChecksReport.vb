' Report class for the EmpClosedChecksReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class EmpClosedChecksReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "EmpClosedChecksReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.EmpClosedChecksReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
