' Report class for the ARCreditMemoReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ARCreditMemoReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ARCreditMemoReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ARCreditMemoReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
