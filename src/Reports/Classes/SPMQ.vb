' Report class for the SPMQ.rpt layout, after the pattern of incomingpayment.vb.
Public Class SPMQ
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "SPMQ.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.SPMQ.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
