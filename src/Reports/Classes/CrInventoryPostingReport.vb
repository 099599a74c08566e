' Report class for the CrInventoryPostingReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class CrInventoryPostingReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CrInventoryPostingReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CrInventoryPostingReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
