' Report class for the SalesOrdersReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class SalesOrdersReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "SalesOrdersReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.SalesOrdersReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
