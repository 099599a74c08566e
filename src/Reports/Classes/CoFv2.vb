' Report class for the CoFv2.rpt layout, after the pattern of incomingpayment.vb.
Public Class CoFv2
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CoFv2.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CoFv2.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
