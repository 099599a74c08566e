' Report class for the ARDownpaymentInvoiceReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ARDownpaymentInvoiceReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ARDownpaymentInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ARDownpaymentInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
