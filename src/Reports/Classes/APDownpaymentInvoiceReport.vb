' Report class for the APDownpaymentInvoiceReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class APDownpaymentInvoiceReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "APDownpaymentInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.APDownpaymentInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
