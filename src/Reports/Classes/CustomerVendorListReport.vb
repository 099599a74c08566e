' Report class for the CustomerVendorListReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class CustomerVendorListReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CustomerVendorListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CustomerVendorListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
