' Report class for the Inv_tbl.rpt layout, after the pattern of incomingpayment.vb.
Public Class Inv_tbl
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "Inv_tbl.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.Inv_tbl.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
