' Report class for the ARReserveInvoiceReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class ARReserveInvoiceReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "ARReserveInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.ARReserveInvoiceReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
