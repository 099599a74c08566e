' Report class for the CheckVoucherv2.rpt layout, after the pattern of incomingpayment.vb.
Public Class CheckVoucherv2
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CheckVoucherv2.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CheckVoucherv2.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
