' Report class for the ChecklistReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ChecklistReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ChecklistReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ChecklistReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
