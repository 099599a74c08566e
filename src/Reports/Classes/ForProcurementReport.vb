' Report class for the ForProcurementReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ForProcurementReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ForProcurementReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ForProcurementReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
