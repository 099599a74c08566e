' Report class for the ARInvoiceReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ARInvoiceReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ARInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ARInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
