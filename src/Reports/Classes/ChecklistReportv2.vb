' Report class for the ChecklistReportv2.rpt layout, after the pattern of incomingpayment.vb.
Public Class ChecklistReportv2
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ChecklistReportv2.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ChecklistReportv2.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
